Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'******************************************************************************
'*　処理概要   :　テストの実行環境
'*　備考       :　frmMT0601 は実行ファイルのフォルダ (Application.StartupPath) を読むので、各テストは
'*　　　　　　　　プログラムのフォルダの写しで mono DALDEVIA.Tests.exe <クラス> <メソッド> として動き、
'*　　　　　　　　プログラムを その入口 (My.Application) から起動して 画面をキーとボタンで操作する
'******************************************************************************
Public Module modProgram

    Public gstrDir As String                        '==== プログラムのフォルダ ====
    Public frmMain As DALDEVIA.frmMT0601
    Private mthrUI As Thread
    Private mintBusy As Integer                     '==== 実行中の操作の数 ====
    Private mblnStarted As Boolean
    Private Const TIMEOUT_MS As Integer = 60000

    Private mobjPort As Process                     '==== 通信ポートの代役 (socat) ====

    '=== テストプロセスの入口 ===
    Public Sub Main(ByVal args() As String)
        Dim objType As Type = Type.GetType(args(0))
        Dim intExit As Integer = 0
        Try
            objType.GetMethod(args(1)).Invoke(Activator.CreateInstance(objType), Nothing)
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException.ToString)
            intExit = 1
        End Try
        If mobjPort IsNot Nothing Then
            mobjPort.Kill()
        End If
        _exit(intExit)
    End Sub

    '=== 動いているプログラムの後始末を待たずに終了 (Mono の終了処理は 画面のスレッドのファイナライザで止まる) ===
    <Runtime.InteropServices.DllImport("libc")> Private Sub _exit(ByVal intCode As Integer)
    End Sub

    '******************************************************************************
    '*　処理概要   :　xunit 側では 写しのフォルダで同じテストを実行し True を返す (プログラム側は False)
    '******************************************************************************
    Public Function fncInProgram(ByVal objTest As Object, <CallerMemberName> Optional ByVal strMethod As String = "") As Boolean

        If Assembly.GetEntryAssembly() Is GetType(modProgram).Assembly Then
            gstrDir = Application.StartupPath
            Return False
        End If

        Dim strBase As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "daldevia-" & strMethod & "-" & Guid.NewGuid.ToString("N"))

        FileIO.FileSystem.CopyDirectory(strBase, strDir)
        gstrDir = strDir
        subSetIni("初期設定.xml", "XmlDBName", "daldevia_test")

        Dim objInfo As New ProcessStartInfo("mono", "--debug DALDEVIA.Tests.exe " & objTest.GetType.FullName & " " & strMethod)
        objInfo.WorkingDirectory = strDir
        objInfo.UseShellExecute = False
        objInfo.RedirectStandardOutput = True
        objInfo.RedirectStandardError = True
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        objInfo.EnvironmentVariables("DALDEVIA_ROOT") = Path.GetFullPath(Path.Combine(strBase, "../../../../.."))
        objInfo.EnvironmentVariables("LD_PRELOAD") = objInfo.EnvironmentVariables("DALDEVIA_ROOT") & "/stubs/handy/ptymodem.so"
        Using objProc As Process = Process.Start(objInfo)
            Dim objOut = objProc.StandardOutput.ReadToEndAsync()
            Dim objErr = objProc.StandardError.ReadToEndAsync()
            If Not objProc.WaitForExit(300000) Then
                objProc.Kill()
            End If
            objProc.WaitForExit()
            Assert.True(objProc.ExitCode = 0, strDir & vbLf & objErr.Result & objOut.Result)
        End Using
        Directory.Delete(strDir, True)
        Return True

    End Function

    '******************************************************************************
    '*　処理概要   :　プログラムの起動 (My.Application の入口) と 起動処理の完了待ち
    '******************************************************************************
    Public Sub subStart(Optional ByVal blnWait As Boolean = True)

        mthrUI = New Thread(Sub() GetType(DALDEVIA.frmMT0601).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        mthrUI.SetApartmentState(ApartmentState.STA)
        mthrUI.IsBackground = True
        mthrUI.Start()
        subWaitUntil(Function() fncOpenForm(Of DALDEVIA.frmMT0601)() IsNot Nothing)
        frmMain = fncOpenForm(Of DALDEVIA.frmMT0601)()
        If blnWait Then
            subIdle()
        End If

    End Sub

    '=== プログラムの終了待ち ===
    Public Sub subWaitEnd()
        Assert.True(mthrUI.Join(TIMEOUT_MS), "プログラムが終了しない")
    End Sub

    '=== キー操作 (画面の KeyDown / KeyUp) ===
    Public Sub subKey(ByVal objKey As Keys, Optional ByVal blnUp As Boolean = False)
        Dim objMethod As MethodInfo = GetType(Control).GetMethod(If(blnUp, "OnKeyUp", "OnKeyDown"), BindingFlags.NonPublic Or BindingFlags.Instance)
        subAsync(Sub() objMethod.Invoke(frmMain, New Object() {New KeyEventArgs(objKey)}))
    End Sub

    '=== 画面のスレッドで非同期に実行 (ダイアログが開いても待たない) ===
    Public Sub subAsync(ByVal objAction As Action)
        Interlocked.Increment(mintBusy)
        frmMain.BeginInvoke(Sub()
                                Try
                                    objAction()
                                Finally
                                    Interlocked.Decrement(mintBusy)
                                End Try
                            End Sub)
    End Sub

    '=== 画面のスレッドで実行し 結果を返す ===
    Public Function fncUI(Of T)(ByVal objFunc As Func(Of T)) As T
        Return CType(frmMain.Invoke(objFunc), T)
    End Function

    '=== 開いているフォーム ===
    Public Function fncOpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().LastOrDefault()
    End Function

    '=== 指定のフォームが開くまで待つ ===
    Public Function fncWaitForm(Of T As Form)() As T
        subWaitUntil(Function() fncOpenForm(Of T)() IsNot Nothing AndAlso fncOpenForm(Of T)().Visible)
        Return fncOpenForm(Of T)()
    End Function

    '******************************************************************************
    '*　処理概要   :　メッセージボックスが開くまで待ち、その文を返して ボタン(objResult)で閉じる
    '******************************************************************************
    Public Function fncMsg(Optional ByVal objResult As DialogResult = DialogResult.OK) As String

        Dim frmBox As Form = Nothing
        subWaitUntil(Function()
                         frmBox = fncMsgBox()
                         Return frmBox IsNot Nothing
                     End Function)
        Dim strText As String = CStr(frmBox.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmBox))
        frmBox.Invoke(Sub() frmBox.DialogResult = objResult)
        subWaitUntil(Function() fncMsgBox() IsNot frmBox)
        Return strText

    End Function

    Private Function fncMsgBox() As Form
        Return Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.GetType.Name = "MessageBoxForm" AndAlso f.Visible)
    End Function

    '******************************************************************************
    '*　処理概要   :　操作の終了を待つ　メッセージボックスが開いた時は その文で失敗
    '******************************************************************************
    Public Sub subIdle()

        subWaitUntil(Function()
                         If fncMsgBox() IsNot Nothing Then
                             Return True
                         End If
                         If Not mblnStarted Then
                             mblnStarted = fncUI(Function() frmMain.lblStatus.Text = "" AndAlso frmMain.btn01.Visible)
                         End If
                         Return mblnStarted AndAlso mintBusy = 0
                     End Function)
        If fncMsgBox() IsNot Nothing Then
            Assert.True(False, "メッセージ: " & fncMsg())
        End If

    End Sub

    Public Sub subWaitUntil(ByVal objCond As Func(Of Boolean))
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        Do
            Try
                If objCond() Then
                    Return
                End If
            Catch ex As InvalidOperationException       '=== 画面のスレッドがフォームの一覧を変えている間 ===
            End Try
            Assert.True(objWatch.ElapsedMilliseconds < TIMEOUT_MS, "時間切れ " & New StackTrace().ToString)
            Thread.Sleep(50)
        Loop
    End Sub

    '=== プログラムのフォルダのファイル ===
    Public Function fncPath(ByVal strName As String) As String
        Return Path.Combine(gstrDir, strName.Replace("\", "/"))
    End Function

    '=== ハンディーターミナルの代役 (stubs/handy/handy.sh): 通信ポートの用意と ファイルの送信 ===
    Public Sub subPort()
        mobjPort = Process.Start("bash", fncHandy("port"))
        subWaitUntil(Function() File.Exists(fncPath("COM1")))
    End Sub

    Public Sub subTerminal(ParamArray strFiles() As String)
        fncShell(fncHandy("send") & " " & String.Join(" ", strFiles) & " 2>/dev/null")
    End Sub

    Public Function fncHandy(ByVal strMode As String) As String
        Return Environment.GetEnvironmentVariable("DALDEVIA_ROOT") & "/stubs/handy/handy.sh " & strMode & " " & gstrDir
    End Function

    Public Function fncShell(ByVal strCommand As String) As Integer
        Dim objInfo As New ProcessStartInfo("bash", "-c """ & strCommand.Replace("""", "\""") & """")
        objInfo.WorkingDirectory = gstrDir
        objInfo.UseShellExecute = False
        Using objProc As Process = Process.Start(objInfo)
            Assert.True(objProc.WaitForExit(TIMEOUT_MS), strCommand)
            Return objProc.ExitCode
        End Using
    End Function

    '=== プログラムのフォルダにファイルを作成 (行ごと) ===
    Public Sub subWrite(ByVal strName As String, ParamArray strLines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(fncPath(strName)))
        File.WriteAllText(fncPath(strName), String.Join(vbCrLf, strLines) & vbCrLf)
    End Sub

    '=== INI\ の設定ファイルの 項目の書換え ===
    Public Sub subSetIni(ByVal strFile As String, ByVal strItem As String, ByVal strValue As String)
        Dim objEnc As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim strPath As String = fncPath("INI/" & strFile)
        File.WriteAllText(strPath, Text.RegularExpressions.Regex.Replace(File.ReadAllText(strPath, objEnc), _
            "<" & strItem & ">[^<]*</" & strItem & ">|<" & strItem & " />", "<" & strItem & ">" & strValue & "</" & strItem & ">"), objEnc)
    End Sub

    '=== テスト用データベース (daldevia_test) ===
    Public Function fncSQL(ByVal strSQL As String, ParamArray objValues() As Object) As Object
        Using cnnTest As New NpgsqlConnection("Host=localhost;Database=daldevia_test;Username=daldevia;Password=daldevia")
            cnnTest.Open()
            Using objCmd As New NpgsqlCommand(strSQL, cnnTest)
                For intPos As Integer = 0 To objValues.Length - 1
                    objCmd.Parameters.AddWithValue("p" & intPos, objValues(intPos))
                Next
                Return objCmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
