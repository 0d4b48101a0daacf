' Starts the device stand-ins (see Spectrometer.vb and GpsReceiver.vb):
'   Devices.exe --spectrometer 5002 --gps 5001 --lat 40.4461 --lon -79.9822 --alt 250 --sats 8
' Lines typed while it runs: "cover" / "uncover" the spectrometer's sensor, "quit".
Imports System.Globalization

Namespace Devices
    ''' <summary>
    ''' Parses --name value pairs, where a flag with no value gets an empty string, and starts the
    ''' devices it names. It then reads console commands until "quit", and sleeps forever once input
    ''' ends.
    ''' </summary>
    Public Module Program
        Public Sub Main(ByVal args As String())
            Dim options As New Dictionary(Of String, String)
            For i As Integer = 0 To args.Length - 1
                If args(i).StartsWith("--") Then
                    options(args(i).Substring(2)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--"), args(i + 1), "")
                End If
            Next
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim spectrometer As Spectrometer = Nothing
            If options.ContainsKey("spectrometer") Then
                spectrometer = New Spectrometer(CInt(options("spectrometer")))
                spectrometer.Covered = options.ContainsKey("covered")
                Console.WriteLine("spectrometer stand-in on port " & spectrometer.Port)
            End If
            If options.ContainsKey("gps") Then
                Dim gps As New GpsReceiver(CInt(options("gps")),
                    Double.Parse(If(options.ContainsKey("lat"), options("lat"), "0"), inv),
                    Double.Parse(If(options.ContainsKey("lon"), options("lon"), "0"), inv),
                    Double.Parse(If(options.ContainsKey("alt"), options("alt"), "0"), inv),
                    CInt(If(options.ContainsKey("sats"), options("sats"), "8")))
                Console.WriteLine("GPS receiver stand-in on port " & gps.Port)
            End If
            Do
                Dim line As String = Console.ReadLine()
                If line Is Nothing Then
                    Threading.Thread.Sleep(Threading.Timeout.Infinite)
                ElseIf line.Trim() = "quit" Then
                    Exit Do
                ElseIf spectrometer IsNot Nothing AndAlso (line.Trim() = "cover" OrElse line.Trim() = "uncover") Then
                    spectrometer.Covered = (line.Trim() = "cover")
                    Console.WriteLine("spectrometer sensor " & line.Trim() & "ed")
                End If
            Loop
        End Sub
    End Module
End Namespace
