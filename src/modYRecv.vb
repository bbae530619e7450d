Imports System.IO
Imports System.IO.Ports
Imports System.Text

'******************************************************************************
'*　処理概要   :　ハンディーターミナルからの受信 (YMODEM バッチの受信側, CRC-16)
'*　備考       :　受信したファイルは Handy\ に送られた名前で書く
'******************************************************************************
Public Module modYRecv

    '=== 受信情報 構造体 ====
    Public Structure RcvInfo
        Dim strFileName As String               '==== 受信ファイル名 ====
        Dim intSize As Integer                  '==== ファイルサイズ ====
        ''' <summary>
        ''' YRecv sets this only while it is Nothing and never clears it, so across a batch it keeps
        ''' the start time of the first file.
        ''' </summary>
        Dim dtmStart As Date?                   '==== 受信開始日時 (開始前は Nothing) ====
        ''' <summary>
        ''' This is set at each EOT that closes an open file, so after a batch it holds the end time
        ''' of the last file.
        ''' </summary>
        Dim dtmEnd As Date?                     '==== 受信終了日時 ====
        Dim strStatus As String                 '==== 受信結果 ====
    End Structure

    ''' <summary>
    ''' fncPortOpen creates and opens this port. YRecv, fncRead and subSend use it with no null
    ''' check, so the port must be opened first.
    ''' </summary>
    Public gobjSerialPort As SerialPort             '==== 通信ポート ====
    Public gudtRcvInfo As RcvInfo                   '==== 受信情報 ====

    '=== YRecv の戻り値 0～7 のメッセージ ====
    Public gstrErrMsg() As String = { _
        "受信が正常に終了しました", _
        "ハンディーターミナルからの応答がありません", _
        "受信を中止しました", _
        "ハンディーターミナル側で受信が中止されました", _
        "再送の回数が上限を超えました", _
        "ブロックの順番が不正です", _
        "受信ファイルに書込めません", _
        "受信データがありません"}

    Private Const SOH As Byte = &H1                 '==== 128バイト ブロック ====
    Private Const STX As Byte = &H2                 '==== 1024バイト ブロック ====
    Private Const EOT As Byte = &H4                 '==== ファイル終了 ====
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15
    Private Const CAN As Byte = &H18                '==== 中止 ====
    Private Const CRC As Byte = &H43                '==== "C" CRCモードの要求 ====
    ''' <summary>
    ''' This one limit bounds two counters: consecutive timeouts after the terminal has answered,
    ''' and consecutive bad blocks. Each counter resets on a good byte or a good block.
    ''' </summary>
    Private Const MAX_RETRY As Integer = 10         '==== 再送要求の上限 ====
    ''' <summary>
    ''' This is the wait for the first byte of each packet. The rest of a packet gets a fixed 1000
    ''' ms in YRecv.
    ''' </summary>
    Private Const WAIT_MS As Integer = 3000         '==== 応答待ち時間 ====

    ''' <summary>
    ''' fncCrc16 only looks values up here, so Set_Crctab16 must run before any YRecv.
    ''' </summary>
    Private mintCrcTab(255) As Integer              '==== CRC-16 (多項式 &H1021) 表 ====

    '******************************************************************************
    '*　処理概要   :　通信ポートを開く
    '*　戻り値     :　Nothing - 正常 / エラーメッセージ
    '******************************************************************************
    Public Function fncPortOpen(ByVal strPort As String, ByVal intBaud As Integer) As String

        Try
            ' The port is opened as 8 data bits, no parity, one stop bit. Success returns Nothing
            ' and failure returns a message with the exception text, so callers test the result
            ' for Nothing.
            gobjSerialPort = New SerialPort(strPort, intBaud, Parity.None, 8, StopBits.One)
            gobjSerialPort.Open()
        Catch ex As Exception
            Return "通信ポート " & strPort & " を開けません。" & vbCrLf & ex.Message
        End Try
        Return Nothing

    End Function

    '******************************************************************************
    '*　処理概要   :　通信ポートを閉じる
    '******************************************************************************
    Public Sub fncPortClose()

        ' The port is closed only when it exists and is open, so this can run after a failed open
        ' or twice in a row.
        If gobjSerialPort IsNot Nothing AndAlso gobjSerialPort.IsOpen Then
            gobjSerialPort.Close()
        End If

    End Sub

    '******************************************************************************
    '*　処理概要   :　CRC-16 表の作成
    '******************************************************************************
    Public Sub Set_Crctab16()

        Dim intCrc As Integer

        ' Each byte value is shifted into the high byte and divided bit by bit, most significant
        ' bit first, by &H1021, masking to 16 bits at every step. Example: entry 1 starts at &H100
        ' and reaches &H8000 after seven shifts. The eighth step shifts and XORs: (&H10000 Xor
        ' &H1021) And &HFFFF = &H1021.
        For intPos As Integer = 0 To 255
            intCrc = intPos << 8
            For intBit As Integer = 1 To 8
                If (intCrc And &H8000) <> 0 Then
                    intCrc = ((intCrc << 1) Xor &H1021) And &HFFFF
                Else
                    intCrc = (intCrc << 1) And &HFFFF
                End If
            Next
            mintCrcTab(intPos) = intCrc
        Next

    End Sub

    Private Function fncCrc16(ByVal bytData() As Byte, ByVal intStart As Integer, ByVal intLength As Integer) As Integer

        Dim intCrc As Integer = 0

        ' The CRC starts at 0. For each byte, the high byte of the CRC XOR the data byte picks a
        ' table entry, and the CRC shifted left 8 bits is XORed with it. Example: one byte &H01
        ' from 0 gives tab(1) = &H1021. YRecv passes start 2 so the block number and its
        ' complement are left out.
        For intPos As Integer = intStart To intStart + intLength - 1
            intCrc = ((intCrc << 8) And &HFFFF) Xor mintCrcTab(((intCrc >> 8) Xor bytData(intPos)) And &HFF)
        Next
        Return intCrc

    End Function

    '******************************************************************************
    '*　処理概要   :　指定バイト数の受信 (画面の操作を受け付けながら待つ)
    '*　戻り値     :　1 - 受信 / 0 - 時間切れ / -1 - 中止要求
    '******************************************************************************
    Private Function fncRead(ByVal bytData() As Byte, ByVal intStart As Integer, ByVal intLength As Integer, ByVal intWait As Integer) As Integer

        ' The deadline is set once for the whole read, not per byte, so a packet that trickles in
        ' still times out after intWait in total.
        Dim dtmLimit As Date = Now.AddMilliseconds(intWait)

        Do While intLength > 0
            ' DoEvents lets the screen handle key presses that can set gblnFlgCancel. The flag is
            ' checked on every pass, so a cancel returns -1 even in the middle of a packet.
            Application.DoEvents()
            If gblnFlgCancel Then
                Return -1
            End If
            If gobjSerialPort.BytesToRead > 0 Then
                ' The read takes no more than what is buffered and what is still needed, so Read
                ' never blocks and never overruns. Partial reads build up by moving intStart
                ' forward.
                Dim intCnt As Integer = gobjSerialPort.Read(bytData, intStart, Math.Min(intLength, gobjSerialPort.BytesToRead))
                intStart += intCnt
                intLength -= intCnt
            ElseIf Now > dtmLimit Then
                Return 0
            Else
                System.Threading.Thread.Sleep(1)
            End If
        Loop
        ' The result is 1 only when every requested byte has arrived. A length of 0 returns 1 at
        ' once.
        Return 1

    End Function

    '******************************************************************************
    '*　処理概要   :　受信の打切り　ターミナルへ中止 (CAN CAN) を送る
    '*　戻り値     :　intCode (gstrErrMsg の 1, 2, 4～6)
    '*　備考       :　待機中に 終了 で画面が閉じた時、Mono の DoEvents はメッセージループの終了要求を
    '*　　　　　　　　読み捨て、閉じた画面には再び送れないので、画面なしで終了を要求する
    '******************************************************************************
    Private Function fncAbort(ByVal intCode As Integer) As Integer

        ' Two CANs ask the terminal to stop. They are sent for every abort code, and only code 2
        ' can also end the application.
        subSend(CAN, CAN)
        If intCode = 2 AndAlso Application.OpenForms.Count = 0 Then
            My.Application.ApplicationContext.MainForm = Nothing
            Application.ExitThread()
        End If
        Return intCode

    End Function

    ''' <summary>
    ''' ParamArray accepts both single bytes and a ready array such as bytAnswer. An empty array
    ''' writes nothing, which YRecv uses to stay silent for one pass.
    ''' </summary>
    Private Sub subSend(ParamArray bytData() As Byte)
        gobjSerialPort.Write(bytData, 0, bytData.Length)
    End Sub

    '******************************************************************************
    '*　処理概要   :　YMODEM バッチ受信
    '*　戻り値     :　0 - 正常 / 1～7 - gstrErrMsg のエラー
    '*　備考       :　ブロック0 でファイル名とサイズ、空のブロック0 でバッチ終了
    '******************************************************************************
    Public Function YRecv() As Integer

        ' The largest packet after its start byte is 2 + 1024 + 2 = 1028 bytes. It is read from
        ' index 0, over the start byte.
        Dim bytBlock(1028) As Byte                  '==== 番号, 番号の補数, データ, CRC ====
        ' Each pass first sends this answer and then waits for one byte, so every reply goes out
        ' just before the next read. Starting with "C" asks the sender for CRC mode.
        Dim bytAnswer() As Byte = {CRC}             '==== 次に送る応答 ====
        Dim intNext As Integer = 0                  '==== 次のブロック番号 (0:ファイル情報) ====
        Dim blnHeader As Boolean = True             '==== ファイル情報(ブロック0)待ち ====
        Dim blnAnswered As Boolean = False          '==== ターミナルの応答あり ====
        Dim intRetry As Integer = 0
        Dim intTimeout As Integer = 0
        Dim intFiles As Integer = 0
        Dim lngRest As Long = 0                     '==== ファイルの残りサイズ ====
        Dim objFile As FileStream = Nothing
        Dim intRet As Integer

        gudtRcvInfo.strStatus = "異常"
        ' Stale bytes from before the call are dropped so the first byte read belongs to this
        ' batch.
        gobjSerialPort.DiscardInBuffer()
        Try
            Do
                subSend(bytAnswer)
                intRet = fncRead(bytBlock, 0, 1, WAIT_MS)
                If intRet < 0 Then
                    Return fncAbort(2)              '=== ２：中止 ===
                End If

                ' Before the terminal's first byte, timeouts are not counted: "C" is resent every
                ' WAIT_MS until a cancel. After that, at most MAX_RETRY timeouts in a row are
                ' allowed. "C" is resent while waiting for block 0 or block 1, and NAK otherwise.
                If intRet = 0 Then
                    '=== 応答なし: 受信前は "C" を送り続ける ===
                    If blnAnswered Then
                        intTimeout += 1
                        If intTimeout > MAX_RETRY Then
                            Return fncAbort(1)                '=== １：応答なし ===
                        End If
                        bytAnswer = If(blnHeader OrElse intNext = 1, New Byte() {CRC}, New Byte() {NAK})
                    End If
                    Continue Do
                End If

                blnAnswered = True
                intTimeout = 0
                Select Case bytBlock(0)
                    Case CAN
                        ' A lone CAN not followed by a second one within 1 s is ignored. The empty
                        ' answer sends nothing, and the wait resumes.
                        If fncRead(bytBlock, 0, 1, 1000) = 1 AndAlso bytBlock(0) = CAN Then
                            Return 3                '=== ３：ターミナル側で中止 ===
                        End If
                        bytAnswer = New Byte() {}

                    Case EOT
                        '=== ファイルの終了 ===
                        If objFile IsNot Nothing Then
                            objFile.Close()
                            objFile = Nothing
                            gudtRcvInfo.dtmEnd = Now
                        End If
                        ' After EOT the receiver goes back to waiting for block 0 of the next
                        ' file. It sends ACK then "C" to ask for that header.
                        blnHeader = True
                        intNext = 0
                        bytAnswer = New Byte() {ACK, CRC}

                    Case SOH, STX
                        Dim intLength As Integer = If(bytBlock(0) = SOH, 128, 1024)
                        Dim intBlock As Integer

                        ' This reads the block number, its complement, the data and two CRC bytes.
                        ' Example: for a 128-byte block the CRC is at indices 130 (high byte) and
                        ' 131 (low byte).
                        intRet = fncRead(bytBlock, 0, intLength + 4, 1000)
                        If intRet < 0 Then
                            Return fncAbort(2)      '=== ２：中止 ===
                        End If
                        If intRet = 0 _
                            OrElse (bytBlock(0) Xor bytBlock(1)) <> &HFF _
                            OrElse fncCrc16(bytBlock, 2, intLength) <> (CInt(bytBlock(intLength + 2)) << 8 Or bytBlock(intLength + 3)) Then
                            '=== 不正なブロック: 再送要求 ===
                            intRetry += 1
                            If intRetry > MAX_RETRY Then
                                Return fncAbort(4)            '=== ４：再送回数オーバー ===
                            End If
                            ' The short pause and the discard drop the rest of the corrupt packet
                            ' before asking again. A header is asked for again with "C", a data
                            ' block with NAK.
                            System.Threading.Thread.Sleep(100)
                            gobjSerialPort.DiscardInBuffer()
                            bytAnswer = If(blnHeader, New Byte() {CRC}, New Byte() {NAK})
                            Continue Do
                        End If
                        ' The retry count resets only on a good block, so MAX_RETRY counts
                        ' consecutive failures.
                        intRetry = 0
                        intBlock = bytBlock(0)

                        ' A repeat of the previous block means the sender missed the ACK, so it is
                        ' acknowledged again without writing. Numbers wrap at 8 bits: with intNext
                        ' 256 the expected number is 0 and a repeat of 255 still matches.
                        If Not blnHeader AndAlso intBlock = ((intNext - 1) And &HFF) Then
                            bytAnswer = If(intBlock = 0, New Byte() {ACK, CRC}, New Byte() {ACK})   '=== 同じブロックの再送 ===
                        ElseIf intBlock <> (intNext And &HFF) Then
                            Return fncAbort(5)                            '=== ５：ブロック番号不正 ===
                        ElseIf blnHeader Then
                            '=== ファイル情報: ファイル名 NUL サイズ ... ===
                            Dim strInfo() As String = Encoding.ASCII.GetString(bytBlock, 2, intLength).Split(Chr(0))
                            ' An empty name ends the batch. The result is 0, or 7 when no file
                            ' came in this batch. Only the normal end sets the status to "正常".
                            If strInfo(0) = "" Then
                                subSend(ACK)
                                If intFiles = 0 Then
                                    Return 7                    '=== ７：データなし ===
                                End If
                                gudtRcvInfo.strStatus = "正常"
                                Return 0
                            End If
                            gudtRcvInfo.strFileName = strInfo(0)
                            ' The size is the first space-separated token after the NUL, read with
                            ' Val. Example: "1500 ..." gives 1500.
                            strInfo = (strInfo(1) & " ").Split(" "c)
                            gudtRcvInfo.intSize = CInt(Val(strInfo(0)))
                            ' With no size, every data byte, padding included, is written. With a
                            ' size, writing stops there.
                            lngRest = If(strInfo(0) = "", Long.MaxValue, gudtRcvInfo.intSize)
                            If gudtRcvInfo.dtmStart Is Nothing Then
                                gudtRcvInfo.dtmStart = Now
                            End If
                            Try
                                ' FileMode.Create replaces any file of the same name in Handy\.
                                objFile = New FileStream(gstrAPL_PATH & "\Handy\" & gudtRcvInfo.strFileName, FileMode.Create)
                            Catch ex As Exception
                                Return fncAbort(6)                        '=== ６：書込み不可 ===
                            End Try
                            intFiles += 1
                            ' Max(1, ...) keeps the bar's maximum positive for a size of 0.
                            frmMT0601.ProgressBar1.Maximum = Math.Max(1, gudtRcvInfo.intSize)
                            frmMT0601.ProgressBar1.Value = 0
                            blnHeader = False
                            intNext = 1
                            bytAnswer = New Byte() {ACK, CRC}
                        Else
                            '=== データ: ファイルのサイズまで書く ===
                            Dim intWrite As Integer = CInt(Math.Min(intLength, lngRest))
                            objFile.Write(bytBlock, 2, intWrite)
                            lngRest -= intWrite
                            ' The value is clamped because the file can grow past Maximum when no
                            ' size was given.
                            frmMT0601.ProgressBar1.Value = CInt(Math.Min(frmMT0601.ProgressBar1.Maximum, objFile.Length))
                            intNext += 1
                            bytAnswer = New Byte() {ACK}
                        End If

                    Case Else
                        ' Stray bytes are dropped. The empty answer keeps the next pass silent.
                        bytAnswer = New Byte() {}           '=== ブロック以外は読み捨て ===
                End Select
            Loop

        Finally
            ' This closes the file on every return, aborts included, so a partial file is left
            ' closed.
            If objFile IsNot Nothing Then
                objFile.Close()
            End If
        End Try

    End Function

End Module
