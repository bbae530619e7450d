Imports Npgsql

Namespace cls共通

    '******************************************************************************
    '*　処理概要   :　マスタ名称の取得 (店舗・仕入先・部門 共通)
    '*　備考       :　該当なしは Nothing
    '******************************************************************************
    Public Class clsMaster

        ''' <summary>
        ''' The connection belongs to the caller. This class never opens or closes it, so it must
        ''' already be open (fncInitDB) before any lookup runs.
        ''' </summary>
        Protected mcnnMate As NpgsqlConnection

        Public Sub New(ByVal cnnMate As NpgsqlConnection)
            mcnnMate = cnnMate
        End Sub

        Protected Function fncGetName(ByVal strSQL As String, ByVal intKaisya As Integer, ByVal lngCd As Long) As String

            Using objCmd As New NpgsqlCommand(strSQL, mcnnMate)
                objCmd.Parameters.AddWithValue("KAISYA", intKaisya)
                objCmd.Parameters.AddWithValue("CD", lngCd)
                Return CType(objCmd.ExecuteScalar(), String)
            End Using

        End Function

    End Class

    '=== 店舗マスタ ===
    Public Class clsTENPO
        Inherits clsMaster

        ''' <summary>
        ''' Set these keys before calling fncTENPO_Check.
        ''' </summary>
        Public mintKAISYA As Integer
        Public mintCD As Integer
        Public mstrTENPO_Name As String = ""

        Public Sub New(ByVal cnnMate As NpgsqlConnection)
            MyBase.New(cnnMate)
        End Sub

        ''' <summary>
        ''' When the store exists, returns True and leaves its name in mstrTENPO_Name. When it does
        ''' not, the field is set to Nothing rather than "", so callers should not read it without
        ''' checking the result.
        ''' </summary>
        Public Function fncTENPO_Check() As Boolean
            mstrTENPO_Name = fncGetName("SELECT NM FROM TENPO WHERE KAISYA = @KAISYA AND CD = @CD", mintKAISYA, mintCD)
            Return mstrTENPO_Name IsNot Nothing
        End Function

    End Class

    '=== 仕入先マスタ ===
    Public Class clsSIIRE
        Inherits clsMaster

        ''' <summary>
        ''' Set these keys before calling fncSIIRE_Check.
        ''' </summary>
        Public mintKAISYA As Integer
        Public mintCD As Integer
        Public mstrSIIRE_Name As String = ""

        Public Sub New(ByVal cnnMate As NpgsqlConnection)
            MyBase.New(cnnMate)
        End Sub

        ''' <summary>
        ''' Same contract as the store lookup: True with the name filled in, or False with
        ''' mstrSIIRE_Name set to Nothing.
        ''' </summary>
        Public Function fncSIIRE_Check() As Boolean
            mstrSIIRE_Name = fncGetName("SELECT NM FROM SIIRE WHERE KAISYA = @KAISYA AND CD = @CD", mintKAISYA, mintCD)
            Return mstrSIIRE_Name IsNot Nothing
        End Function

    End Class

    '=== 部門マスタ ===
    Public Class clsBUMON
        Inherits clsMaster

        ''' <summary>
        ''' Set these keys before calling fncBumon_Check.
        ''' </summary>
        Public mintKaisya As Integer
        Public mintCd As Integer
        Public mstrBumon_Name As String = ""

        Public Sub New(ByVal cnnMate As NpgsqlConnection)
            MyBase.New(cnnMate)
        End Sub

        ''' <summary>
        ''' Same contract as the store lookup: True with the name filled in, or False with
        ''' mstrBumon_Name set to Nothing.
        ''' </summary>
        Public Function fncBumon_Check() As Boolean
            mstrBumon_Name = fncGetName("SELECT NM FROM BUMON WHERE KAISYA = @KAISYA AND CD = @CD", mintKaisya, mintCd)
            Return mstrBumon_Name IsNot Nothing
        End Function

    End Class

    '=== 商品マスタ ===
    Public Class clsSYOHN
        Inherits clsMaster

        ''' <summary>
        ''' One product master row. mintDELDATE is 0 for an active product and nonzero once deleted.
        ''' </summary>
        Public Structure SYOHN
            Dim mintKAISYA As Integer
            Dim mintTENPO As Integer
            Dim mlngCD As Long
            Dim mintDELDATE As Integer              '==== 削除日 (0:有効) ====
            Dim mstrNM As String
            Dim mstrHINBAN As String
            Dim mstrCOLOR As String
            Dim mintCOLONO As Integer
            Dim mstrSSIZE As String
            Dim mintSIZENO As Integer
        End Structure

        ''' <summary>
        ''' These three keys are used only by fncSyohn_Check_NoDelete. fnc商品_get reads its keys from
        ''' mudtSYOHN(0) instead.
        ''' </summary>
        Public mintKaisya As Integer
        Public mintTenpo As Integer
        Public mlngCd As Long
        Public mstrSyohn_Name As String = ""
        ''' <summary>
        ''' A one-element array. Index 0 holds both the lookup keys and the fields returned by
        ''' fnc商品_get.
        ''' </summary>
        Public mudtSYOHN(0) As SYOHN

        Public Sub New(ByVal cnnMate As NpgsqlConnection)
            MyBase.New(cnnMate)
        End Sub

        '=== 削除されていない商品の名称 ===
        Public Function fncSyohn_Check_NoDelete() As Boolean

            ' The DELDATE = 0 filter means a deleted product returns False even though its code
            ' exists. In that case mstrSyohn_Name is set to Nothing.
            Using objCmd As New NpgsqlCommand("SELECT NM FROM SYOHN WHERE KAISYA = @KAISYA AND TENPO = @TENPO AND CD = @CD AND DELDATE = 0", mcnnMate)
                objCmd.Parameters.AddWithValue("KAISYA", mintKaisya)
                objCmd.Parameters.AddWithValue("TENPO", mintTenpo)
                objCmd.Parameters.AddWithValue("CD", mlngCd)
                mstrSyohn_Name = CType(objCmd.ExecuteScalar(), String)
            End Using
            Return mstrSyohn_Name IsNot Nothing

        End Function

        ''' <summary>
        ''' Resets every field of the record, keys included, to 0 or Nothing. The keys must be set
        ''' again before calling fnc商品_get.
        ''' </summary>
        Public Sub sub商品_Clear_All()
            mudtSYOHN(0) = New SYOHN
        End Sub

        '=== mudtSYOHN(0) の キーで読込 (削除済みも含む) ===
        Public Function fnc商品_get() As Boolean

            ' There is no DELDATE filter here, so deleted products are returned too. Callers must
            ' check mintDELDATE themselves.
            Using objCmd As New NpgsqlCommand("SELECT DELDATE, NM, HINBAN, COLOR, COLONO, SSIZE, SIZENO FROM SYOHN " & _
                                              "WHERE KAISYA = @KAISYA AND TENPO = @TENPO AND CD = @CD", mcnnMate)
                objCmd.Parameters.AddWithValue("KAISYA", mudtSYOHN(0).mintKAISYA)
                objCmd.Parameters.AddWithValue("TENPO", mudtSYOHN(0).mintTENPO)
                objCmd.Parameters.AddWithValue("CD", mudtSYOHN(0).mlngCD)
                Using objReader As NpgsqlDataReader = objCmd.ExecuteReader()
                    ' With no matching row, the function returns False and leaves the record
                    ' exactly as it was.
                    If Not objReader.Read() Then
                        Return False
                    End If
                    ' Only the first row is used. The typed getters throw if a column is NULL.
                    With mudtSYOHN(0)
                        .mintDELDATE = objReader.GetInt32(0)
                        .mstrNM = objReader.GetString(1)
                        .mstrHINBAN = objReader.GetString(2)
                        .mstrCOLOR = objReader.GetString(3)
                        .mintCOLONO = objReader.GetInt32(4)
                        .mstrSSIZE = objReader.GetString(5)
                        .mintSIZENO = objReader.GetInt32(6)
                    End With
                End Using
            End Using
            Return True

        End Function

    End Class

End Namespace
