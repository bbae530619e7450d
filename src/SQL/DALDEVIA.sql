-- DALDEVIA ハンディー受信処理 (MT0601) のデータベース定義
-- 何度流しても良いように IF NOT EXISTS で作成する

-- 店舗マスタ
CREATE TABLE IF NOT EXISTS TENPO (
    KAISYA  integer     NOT NULL,
    CD      integer     NOT NULL,
    NM      varchar(40) NOT NULL DEFAULT '',
    PRIMARY KEY (KAISYA, CD)
);

-- 仕入先マスタ
CREATE TABLE IF NOT EXISTS SIIRE (
    KAISYA  integer     NOT NULL,
    CD      integer     NOT NULL,
    NM      varchar(40) NOT NULL DEFAULT '',
    PRIMARY KEY (KAISYA, CD)
);

-- 部門マスタ
CREATE TABLE IF NOT EXISTS BUMON (
    KAISYA  integer     NOT NULL,
    CD      integer     NOT NULL,
    NM      varchar(40) NOT NULL DEFAULT '',
    PRIMARY KEY (KAISYA, CD)
);

-- 商品マスタ (DELDATE 0 以外は削除済み)
CREATE TABLE IF NOT EXISTS SYOHN (
    KAISYA  integer     NOT NULL,
    TENPO   integer     NOT NULL,
    CD      bigint      NOT NULL,
    NM      varchar(40) NOT NULL DEFAULT '',
    HINBAN  varchar(20) NOT NULL DEFAULT '',
    COLOR   varchar(20) NOT NULL DEFAULT '',
    COLONO  integer     NOT NULL DEFAULT 0,
    SSIZE   varchar(20) NOT NULL DEFAULT '',
    SIZENO  integer     NOT NULL DEFAULT 0,
    DELDATE integer     NOT NULL DEFAULT 0,
    PRIMARY KEY (KAISYA, TENPO, CD)
);

-- その他名マスタ (IDX 8:カラー 6:サイズ 3:季節)
CREATE TABLE IF NOT EXISTS SONOTA (
    KAISYA  integer     NOT NULL,
    IDX     integer     NOT NULL,
    CD      integer     NOT NULL,
    NM      varchar(40) NOT NULL DEFAULT '',
    PRIMARY KEY (KAISYA, IDX, CD)
);

-- 本部 受信データ (F7 本部送信): 1 件ごとに Handy_B.xml の桁数で 14 項目に分けて格納
CREATE TABLE IF NOT EXISTS HONBU_RECV (
    ID        serial      PRIMARY KEY,
    DATA_KBN  char(1)     NOT NULL,         -- H: ハンディー受信データ(HtALL.dat) U: 売上データ(UriALL.dat)
    KAISYA    integer     NOT NULL,         -- 会社 (初期設定)
    TANMATU   integer     NOT NULL,         -- 端末 (初期設定)
    KUBN      varchar(20) NOT NULL,
    TENPO     varchar(20) NOT NULL,
    HT_NUM    varchar(20) NOT NULL,
    HANYOU    varchar(20) NOT NULL,
    JAN       varchar(20) NOT NULL,
    KOSU      varchar(20) NOT NULL,
    YYMMDD    varchar(20) NOT NULL,
    HHMMSS    varchar(20) NOT NULL,
    TANTO     varchar(20) NOT NULL,
    SIIRE     varchar(20) NOT NULL,
    CYOUAI    varchar(20) NOT NULL,
    GENKA     varchar(20) NOT NULL,
    BAIKA     varchar(20) NOT NULL,
    BUMON_FLG varchar(20) NOT NULL,
    SEND_DATE timestamp   NOT NULL          -- 送信日時
);
