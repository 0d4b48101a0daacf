' Stand-in for a GPS receiver (a device that can't be had here). It listens on a TCP port of
' this machine, where the serial Port stand-in connects for the GPS's COMn port, and sends the
' NMEA 0183 sentences RMC, GGA, GSA and GSV, each with its XOR checksum, about once a second for
' the position, altitude and number of satellites it was given.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Threading

Namespace Devices
    Public Class GpsReceiver
        Inherits TcpDevice

        Public Latitude As Double
        Public Longitude As Double
        Public AltitudeMeters As Double
        Public SatelliteCount As Integer
        Public IntervalMs As Integer = 1000

        Public Sub New(ByVal port As Integer, ByVal aLatitude As Double, ByVal aLongitude As Double, ByVal aAltitude As Double, ByVal aSatellites As Integer)
            MyBase.New(port)
            Latitude = aLatitude
            Longitude = aLongitude
            AltitudeMeters = aAltitude
            SatelliteCount = Math.Max(0, Math.Min(12, aSatellites))
        End Sub

        Protected Overrides Sub Serve(ByVal client As TcpClient)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(String.Join("", Sentences(DateTime.UtcNow)))
                    stream.Write(bytes, 0, bytes.Length)
                    Thread.Sleep(IntervalMs)
                Loop
            Catch ex As IO.IOException
            Catch ex As ObjectDisposedException
            Finally
                client.Close()
            End Try
        End Sub

        ''' <summary>"$body*hh" and CR LF, hh the XOR of the body's characters.</summary>
        Public Shared Function Sentence(ByVal body As String) As String
            Dim sum As Integer = 0
            For Each c As Char In body
                sum = sum Xor AscW(c)
            Next
            Return "$" & body & "*" & sum.ToString("X2") & vbCrLf
        End Function

        Private Shared Function Coordinate(ByVal value As Double, ByVal degreeDigits As Integer, ByVal positive As String, ByVal negative As String) As String
            Dim a As Double = Math.Abs(value)
            Dim degrees As Integer = CInt(Math.Floor(a))
            Dim minutes As Double = (a - degrees) * 60
            Return degrees.ToString(New String("0"c, degreeDigits)) & minutes.ToString("00.0000", CultureInfo.InvariantCulture) & "," & If(value < 0, negative, positive)
        End Function

        Public Function Sentences(ByVal utc As DateTime) As List(Of String)
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim time As String = utc.ToString("HHmmss.00", inv)
            Dim lat As String = Coordinate(Latitude, 2, "N", "S")
            Dim lon As String = Coordinate(Longitude, 3, "E", "W")
            Dim fix As Boolean = SatelliteCount >= 3
            Dim result As New List(Of String)
            result.Add(Sentence(String.Format(inv, "GPRMC,{0},{1},{2},{3},0.0,0.0,{4},,", time, If(fix, "A", "V"), lat, lon, utc.ToString("ddMMyy", inv))))
            result.Add(Sentence(String.Format(inv, "GPGGA,{0},{1},{2},{3},{4:00},1.0,{5:0.0},M,0.0,M,,", time, lat, lon, If(fix, 1, 0), SatelliteCount, AltitudeMeters)))
            Dim used As New List(Of String)
            For prn As Integer = 1 To 12
                used.Add(If(prn <= SatelliteCount, prn.ToString("00"), ""))
            Next
            result.Add(Sentence(String.Format(inv, "GPGSA,A,{0},{1},2.0,1.0,1.7", If(SatelliteCount >= 4, 3, If(fix, 2, 1)), String.Join(",", used))))
            Dim messages As Integer = Math.Max(1, (SatelliteCount + 3) \ 4)
            For m As Integer = 1 To messages
                Dim body As String = String.Format(inv, "GPGSV,{0},{1},{2:00}", messages, m, SatelliteCount)
                For prn As Integer = (m - 1) * 4 + 1 To Math.Min(m * 4, SatelliteCount)
                    ' Satellites spread round the sky: elevation 15-85 degrees, azimuth in 30-degree steps.
                    body &= String.Format(inv, ",{0:00},{1:00},{2:000},{3:00}", prn, 15 + (prn * 23) Mod 70, (prn * 30) Mod 360, 30 + (prn * 7) Mod 20)
                Next
                result.Add(Sentence(body))
            Next
            Return result
        End Function
    End Class
End Namespace
