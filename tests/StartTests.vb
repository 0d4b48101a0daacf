''' <summary>
''' Runs a start without keepIni: a plain form is answered with OK and the system parameters dialog
''' is cancelled, both registered before StartProgram because they appear during startup. The test
''' checks for the coefficient prompt, four tabs led by Scan Buffers, and the five top menus, and it
''' checks that exit creates Unispec.ini.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FirstStartTakesDefaultsShowsTabsAndExitWritesIni()
        Answer(Of Form)(Sub(f) f.DialogResult = DialogResult.OK)
        Answer(Of SysParamDlg)(Sub(d) Click(d.btnSysParamCancel))
        StartProgram()
        Try
            Assert.Contains("detector coefficients", SeenText())
            Assert.Contains("SysParamDlg", SeenText())
            Dim tabs As String() = Run(Function() gMainForm.tcMain.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray())
            Assert.Equal(4, tabs.Length)
            Assert.StartsWith("Scan Buffers", tabs(0))
            Dim menus As String() = Run(Function() gMainForm.menuMain.MenuItems.Cast(Of MenuItem)().Select(Function(m) m.Text).ToArray())
            Assert.Equal({"File", "Scanning", "View", "Setup", "Help"}, menus)
        Finally
            StopProgram()
        End Try
        Assert.True(File.Exists(Path.Combine(AppDir, "Unispec.ini")))
    End Sub
End Class
