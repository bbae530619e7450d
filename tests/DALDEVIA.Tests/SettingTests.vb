'******************************************************************************
'*　処理概要   :　設定(Shift+F4) と エラーデータ表示(F5)
'******************************************************************************
Public Class SettingTests

    '=== Shift を押して F4、パスワードを入れて OK ===
    Private Sub subPassWord(ByVal strPassWord As String)
        ' Shift goes down first, then F4 carrying the Shift modifier, as a user holding Shift
        ' would send them.
        subKey(Keys.ShiftKey)
        subKey(Keys.F4 Or Keys.Shift)
        Dim frmPass As DALDEVIA.cls共通.mFrmPassWord = fncWaitForm(Of DALDEVIA.cls共通.mFrmPassWord)()
        ' Fills in the password and clicks OK on the UI thread.
        frmPass.Invoke(Sub()
                           frmPass.txtPassWord.Text = strPassWord
                           frmPass.btnOK.PerformClick()
                       End Sub)
    End Sub

    '=== 空のパスワードは 中止 で戻る、正しいパスワードで設定、保存した速度を次の起動で読む ===
    <Fact> Public Sub 設定()
        If fncInProgram(Me) Then Return
        subStart()
        ' An empty password is rejected with a message.
        subPassWord("")
        Assert.Equal("パスワードが違います。処理を終了します。", fncMsg())
        subIdle()
        ' After a rejected password the settings bar stays up even once Shift is released;
        ' clicking btn03 brings back the normal bar.
        subKey(Keys.ShiftKey, True)
        subIdle()
        Assert.Equal("True True False", fncUI(Function() frmMain.btn03.Visible & " " & frmMain.btn04.Visible & " " & frmMain.btn02.Visible))
        subAsync(AddressOf frmMain.btn03.PerformClick)
        subIdle()
        Assert.Equal("False True", fncUI(Function() frmMain.btn04.Visible & " " & frmMain.btn02.Visible))   ' 履歴消去 も戻る

        subPassWord("1234")
        Dim frmSet As DALDEVIA.frmSetting = fncWaitForm(Of DALDEVIA.frmSetting)()
        subAsync(Sub()
                     ' Finds the grid row named XmlBaudRate and edits its value cell; First throws
                     ' if that row is missing.
                     frmSet.dgvSetting.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "XmlBaudRate").Cells(1).Value = "9600"
                     frmSet.btnSave.PerformClick()
                 End Sub)
        Assert.Contains("保存", fncMsg())
        subIdle()
        subKey(Keys.ShiftKey, True)
        subIdle()
        ' Reads the saved file with the program's own HandyIni type: 9600 was stored, and the
        ' untouched Xml桁数_汎用 still reads 10.
        Using objReader As New StreamReader(fncPath("INI/Handy_B.xml"), Text.Encoding.GetEncoding("Shift_JIS"))
            Dim udtIni As DALDEVIA.frmMT0601.HandyIni = CType(New Xml.Serialization.XmlSerializer(GetType(DALDEVIA.frmMT0601.HandyIni)).Deserialize(objReader), DALDEVIA.frmMT0601.HandyIni)
            Assert.Equal("9600 10", udtIni.XmlBaudRate & " " & udtIni.Xml桁数_汎用)
        End Using
    End Sub

    '=== F5: HtErr.dat が無い時はメッセージ、有る時は MT0602 を起動し 終わるまで画面の操作を止める ===
    <Fact> Public Sub エラーデータ表示()
        If fncInProgram(Me) Then Return
        subStart()
        subKey(Keys.F5)
        Assert.Equal("エラーのデータはありません", fncMsg())
        subIdle()

        ' With HtErr.dat present, F5 starts MT0602 as a separate process.
        subWrite("Handy/HtErr.dat", "1000001")
        subKey(Keys.F5)
        Dim intPid As Integer = 0
        ' Scans /proc for a command line holding the program folder and \MT0602.exe; an
        ' IOException from a process that exits mid-read is skipped.
        subWaitUntil(Function()
                         For Each strProc As String In Directory.GetDirectories("/proc").Where(Function(d) IsNumeric(Path.GetFileName(d)))
                             Try
                                 If File.ReadAllText(strProc & "/cmdline").Contains(gstrDir.TrimEnd("/"c) & "\MT0602.exe") Then
                                     intPid = CInt(Path.GetFileName(strProc))
                                 End If
                             Catch ex As IOException
                             End Try
                         Next
                         Return intPid <> 0
                     End Function)
        ' The panel is disabled while MT0602 runs and is enabled again once that process is
        ' killed.
        Assert.False(frmMain.cntPanel1.Enabled)
        Diagnostics.Process.GetProcessById(intPid).Kill()
        subIdle()
        Assert.True(fncUI(Function() frmMain.cntPanel1.Enabled))
    End Sub

End Class
