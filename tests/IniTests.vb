''' <summary>
''' Starts the program over a prepared Unispec.ini and checks that its acquisition settings, data
''' folder, first calibration coefficient and serial port reach the program's globals and status
''' bar, with no prompt for detector coefficients. The ini is written before StartProgram with
''' keepIni:=True, so startup reads these values. After StopProgram the same file is read back to
''' confirm that exit rewrote the keys, and the debug log records the shutdown.
''' </summary>
Public Class IniTests
    <Fact>
    Public Sub StartUsesIniValuesAndExitWritesThemBack()
        Dim ini As String = Path.Combine(AppDir, "Unispec.ini")
        Dim data As String = Path.Combine(AppDir, "INIDATA")
        Directory.CreateDirectory(data)
        File.WriteAllLines(ini, {"[Acquisition]", "Integration Time=1234", "Number to Average=3", "Default Path=" & data,
                                 "Cal Coeff A=310.5", "Cal Coeff B=3.25", "Cal Coeff C=-.0003", "Cal Coeff D=309", "Cal Coeff E=3.3", "Cal Coeff F=-.0002",
                                 "Serialport=3", "DebugLog Level=2", "Auto Save On=0"})
        StartProgram(keepIni:=True)
        Try
            Assert.Equal(1234, Run(Function() gIntegTime))
            Assert.Equal(3S, Run(Function() gNumToAverage))
            Assert.Equal(3S, Run(Function() gnPort))
            Assert.Equal(0S, Run(Function() gAutoSaveOn))
            Assert.Equal(data, Run(Function() gstrDefaultDataPath))
            Assert.Equal(310.5, Run(Function() gCoeffA), 3)
            Assert.StartsWith("COM3: selected", Run(Function() gMainForm.sbMain.Text))
            Assert.DoesNotContain("detector coefficients", SeenText())
        Finally
            StopProgram()
        End Try
        ' Read only after StopProgram, because exit is what writes the ini back.
        Dim written As String = File.ReadAllText(ini)
        Assert.Contains("Integration Time=1234", written)
        Assert.Contains("Serialport=3", written)
        Assert.Contains("Auto Save On=0", written)
        Assert.Contains("Default Path=" & data, written)
        Assert.Contains("Cal Coeff A=310.5", written)
        Assert.Contains("closing UniSpec", File.ReadAllText(Path.Combine(AppDir, "debuglog.txt")))
    End Sub
End Class
