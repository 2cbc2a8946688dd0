''' <summary>
''' Checks what FrmMain shows on load: the version label, the disabled maximize and minimize boxes,
''' and which edition radio button it preselects. Each case writes empty program files into the
''' startup folder, opens the form and compares the single checked button's text. When both the Ver6
''' and the Ver5 program files are present, Ver6 is expected to win, and with no file at all the
''' form still picks Ver6.
''' </summary>
Public Class FrmMainTests

    ' Main_Load looks for the program files as Application.StartupPath & "\<name>".
    <Theory>
    <InlineData("", "Ver6")>
    <InlineData("prjSchoolPRO_sql.exe", "Ver5SQL版")>
    <InlineData("prjSchoolPRO.exe", "Ver5通常版")>
    <InlineData("prjSchoolPRO6.exe,prjSchoolPRO.exe", "Ver6")>
    Public Sub Load_ShowsVersionAndPreselectsEditionFromProgramFile(ByVal files As String, ByVal expected As String)
        ' With RemoveEmptyEntries the empty case gives no paths at all, so that case runs with no
        ' program file present.
        Dim paths = files.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) Application.StartupPath & "\" & f).ToList()
        Try
            paths.ForEach(Sub(p) IO.File.WriteAllText(p, ""))
            Using frm As New FrmMain
                frm.Show()
                ' The label carries the program's plain version, with no "+<git hash>".
                Dim version = GetType(FrmMain).Assembly.GetName().Version
                Assert.Equal("Ver." & version.ToString(3), frm.VersionLbl.Text)
                Assert.False(frm.MaximizeBox)
                Assert.False(frm.MinimizeBox)
                Dim chosen = frm.GroupBox1.Controls.OfType(Of RadioButton)().Single(Function(r) r.Checked)
                Assert.Equal(expected, chosen.Text)
            End Using
        Finally
            ' The files are deleted even when an assert fails, so the next case starts from a
            ' clean folder.
            paths.ForEach(Sub(p) IO.File.Delete(p))
        End Try
    End Sub

End Class
