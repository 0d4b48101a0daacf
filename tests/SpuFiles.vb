Imports System.Globalization

''' <summary>Writes .spu files in the layout that FILEUTIL.WriteHeader and SaveFile give and ReadFile reads.</summary>
Public Module SpuFiles
    Public Function Wave(ByVal i As Integer) As Double
        Return 307 + 3.3 * i
    End Function

    Public Function WriteSpu(ByVal name As String, ByVal chB As Func(Of Integer, Double), ByVal chA As Func(Of Integer, Double)) As String
        Dim filePath As String = Path.Combine(AppDir, name)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Using w As New StreamWriter(filePath, False, Text.Encoding.GetEncoding(1252))
            w.WriteLine("""File:       " & filePath & """")
            w.WriteLine("""Remarks:    SW=UnispecDCcf Version=1.6 Comment=test""")
            w.WriteLine("""Time:       12/15/2026 10:00:00""")
            w.WriteLine("""Limits:     " & Wave(0).ToString(inv) & " - " & Wave(255).ToString(inv) & """")
            w.WriteLine("""Environment:   DegreesC=24.9 BattV=7.4 A1=0 A2=0 A3=0 A4=0""")
            w.WriteLine("""Minimum:    307.0nm  0""")
            w.WriteLine("""Maximum:    1148.5nm  0""")
            w.WriteLine("""Integration:  200 ms""")
            w.WriteLine("""Number Scans: 1""")
            w.WriteLine("""GPS: " & vbTab & "LAT= Ukn " & vbTab & "LON=Ukn " & vbTab & "ALT=Ukn " & vbTab & "Updated=Ukn""")
            For i As Integer = 0 To 255
                w.WriteLine(Wave(i).ToString("0.0", inv) & " " & vbTab & chB(i).ToString(inv) & " " & vbTab & chA(i).ToString(inv))
            Next
        End Using
        Return filePath
    End Function

    ''' <summary>File > Read Data... with the file chosen in its dialog; returns the buffer it went to.</summary>
    Public Function ReadData(ByVal filePath As String) As Integer
        AnswerFile(filePath)
        Run(Sub() gMainForm.miFileRead.PerformClick())
        Return Run(Function() Enumerable.Range(0, gScanData.GetScansAL().Count).Last(Function(r) gMainForm.dgScanBuffers(r, 4).ToString() = Path.GetFileName(filePath)))
    End Function

    ''' <summary>A tap on a control at (x, y), as the pen gives it.</summary>
    Public Sub Tap(ByVal target As Control, ByVal x As Integer, ByVal y As Integer)
        Raise(target, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>A click on a control, as the pen gives it (PerformClick skips a control that Mono
    ''' does not count as selectable).</summary>
    Public Sub Click(ByVal target As Control)
        Raise(target, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>A key typed on the form, as its OnKeyPress receives it.</summary>
    Public Sub Key(ByVal target As Control, ByVal c As Char)
        Raise(target, "OnKeyPress", New KeyPressEventArgs(c))
    End Sub

    ''' <summary>Calls the control's protected On... method, as the window's own input would.</summary>
    Private Sub Raise(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {e})
    End Sub
End Module
