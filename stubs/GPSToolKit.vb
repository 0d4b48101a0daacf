' Stand-in for the SciCom GPS toolkit component: reads NMEA 0183 sentences (RMC, GGA, GSA, GSV)
' from a port of the serial Port stand-in (so the same COMn setting gives its host:port) and
' turns them into the position, fix and satellite events that the program handles. Events are
' posted to the thread that called Open (the UI thread), so handlers may touch controls.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports SciCom.GPSToolKit.Collections

Namespace SciCom.GPSToolKit

    ''' <summary>
    ''' Reads NMEA RMC, GGA, GSA and GSV sentences from a serial Port, split into lines at CR or LF,
    ''' and drops any line whose checksum fails. It turns the rest into position, fix-mode and
    ''' satellite events, posted through the SynchronizationContext captured by Open. A valid RMC
    ''' sets coordinates and UTC time, and GGA sets altitude and, with the latest GSA mode, the fix
    ''' mode. GSV pages collect until the last one, which takes UsedInFix from the latest GSA list,
    ''' and RaisePosition hands out the current objects and keeps working on copies. A one-second
    ''' timer raises GPSDisconnected after more than five seconds without a valid sentence, and not
    ''' again until one arrives.
    ''' </summary>
    Public Enum Protocol
        NMEA
    End Enum

    Public Class Angle
        Public ReadOnly ValueInDegrees As Double
        Public Sub New(ByVal degrees As Double)
            ValueInDegrees = degrees
        End Sub

        ''' <summary>Formats the angle with the label of its sign, as "N 40°26.767'" and the like.</summary>
        Protected Function Format(ByVal style As Integer, ByVal posLabel As String, ByVal negLabel As String) As String
            Dim label As String = If(ValueInDegrees < 0, negLabel, posLabel)
            Dim value As Double = Math.Abs(ValueInDegrees)
            Dim degrees As Integer = CInt(Math.Floor(value))
            Dim minutes As Double = (value - degrees) * 60
            Select Case style
                Case 0
                    Return String.Format(CultureInfo.InvariantCulture, "{0} {1}°{2:00.000}'", label, degrees, minutes)
                Case 1
                    Return String.Format(CultureInfo.InvariantCulture, "{0} {1:0.000000}°", label, value)
                Case Else
                    Dim wholeMinutes As Integer = CInt(Math.Floor(minutes))
                    Return String.Format(CultureInfo.InvariantCulture, "{0} {1}°{2:00}'{3:00.00}""", label, degrees, wholeMinutes, (minutes - wholeMinutes) * 60)
            End Select
        End Function
    End Class

    ''' <summary>Degrees north are positive.</summary>
    Public Class Latitude
        Inherits Angle
        Public Sub New(ByVal degrees As Double)
            MyBase.New(degrees)
        End Sub
        Public Function ToDegreesMinutesString(ByVal north As String, ByVal south As String) As String
            Return Format(0, north, south)
        End Function
        Public Function ToDecimalDegreesString(ByVal north As String, ByVal south As String) As String
            Return Format(1, north, south)
        End Function
        Public Function ToDegreesMinutesSecondsString(ByVal north As String, ByVal south As String) As String
            Return Format(2, north, south)
        End Function
    End Class

    ''' <summary>Degrees east are positive; the labels are given west first.</summary>
    Public Class Longitude
        Inherits Angle
        Public Sub New(ByVal degrees As Double)
            MyBase.New(degrees)
        End Sub
        Public Function ToDegreesMinutesString(ByVal west As String, ByVal east As String) As String
            Return Format(0, east, west)
        End Function
        Public Function ToDecimalDegreesString(ByVal west As String, ByVal east As String) As String
            Return Format(1, east, west)
        End Function
        Public Function ToDegreesMinutesSecondsString(ByVal west As String, ByVal east As String) As String
            Return Format(2, east, west)
        End Function
    End Class

    Public Class Altitude
        Public ReadOnly IsValid As Boolean
        Public ReadOnly ValueInMeters As Double
        Public Sub New(ByVal valid As Boolean, ByVal meters As Double)
            IsValid = valid
            ValueInMeters = meters
        End Sub
        Public ReadOnly Property ValueInFeet() As Double
            Get
                Return ValueInMeters / 0.3048
            End Get
        End Property
    End Class

    Public Class Position
        Public IsValid As Boolean
        Public Latitude As New Latitude(0)
        Public Longitude As New Longitude(0)
        Public Altitude As New Altitude(False, 0)
    End Class

    Public Class ExtendedFixData
        Public Enum FixModeValue
            Invalid
            Valid2D
            Valid2DDiff
            Valid3D
            Valid3DDiff
            Estimated
            Unusable
        End Enum
        Public FixMode As FixModeValue = FixModeValue.Invalid
    End Class

    Public Class Satellite
        Public PRN As Integer
        Public Azimuth As New Angle(0)
        Public Elevation As New Angle(0)
        Public SNR As Short
        Public UsedInFix As Boolean
    End Class

    Public Class PositionUpdateEventArgs
        Inherits EventArgs
        Public ReadOnly Position As Position
        Public ReadOnly ExtendedFixData As ExtendedFixData
        Public Sub New(ByVal aPosition As Position, ByVal aFix As ExtendedFixData)
            Position = aPosition
            ExtendedFixData = aFix
        End Sub
    End Class

    Public Class RawDataReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly RawDataString As String
        Public Sub New(ByVal sentence As String)
            RawDataString = sentence
        End Sub
    End Class

    Public Class SatelliteUpdateEventArgs
        Inherits EventArgs
        Public ReadOnly Satellites As SatelliteCollection
        Public Sub New(ByVal aSatellites As SatelliteCollection)
            Satellites = aSatellites
        End Sub
    End Class

    Public Class GPSToolKit
        Inherits Component

        Public Event PositionUpdate(ByVal sender As Object, ByVal e As PositionUpdateEventArgs)
        Public Event RawDataReceived(ByVal sender As Object, ByVal e As RawDataReceivedEventArgs)
        Public Event SatelliteUpdate(ByVal sender As Object, ByVal e As SatelliteUpdateEventArgs)
        Public Event GPSDisconnected(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>Seconds without a sentence after which GPSDisconnected is raised.</summary>
        Private Const DisconnectSeconds As Integer = 5

        Private myPort As OpenNETCF.IO.Serial.Port
        Private myContext As SynchronizationContext
        Private myWatch As Timer
        Private ReadOnly myLine As New System.Text.StringBuilder
        Private myLastData As DateTime
        Private myDisconnected As Boolean
        Private myPosition As New Position
        Private myFix As New ExtendedFixData
        Private myGgaQuality As Integer
        Private myUsed As New List(Of Integer)
        Private myInView As New List(Of Satellite)
        Private mySatellites As New SatelliteCollection

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>The ports that have a setting (COM1, COM2, ...).</summary>
        Public Function GetSystemPorts() As String()
            Dim names As New List(Of String)
            For Each key As String In Environment.GetEnvironmentVariables().Keys
                If System.Text.RegularExpressions.Regex.IsMatch(key, "^COM\d+$") Then names.Add(key)
            Next
            names.Sort()
            Return names.ToArray()
        End Function

        Private myLastPositionUpdateTime As DateTime
        Public ReadOnly Property LastPositionUpdateTime() As DateTime
            Get
                Return myLastPositionUpdateTime
            End Get
        End Property

        Public ReadOnly Property Satellites() As SatelliteCollection
            Get
                Return mySatellites
            End Get
        End Property

        Public Sub Open(ByVal portName As String)
            Open(portName, 4800, Protocol.NMEA)
        End Sub

        Public Sub Open(ByVal portName As String, ByVal baudRate As Integer, ByVal aProtocol As Protocol)
            Close()
            myContext = If(SynchronizationContext.Current, New SynchronizationContext)
            Dim port As New OpenNETCF.IO.Serial.Port(portName)
            port.Settings.BaudRate = CType(baudRate, OpenNETCF.IO.Serial.BaudRates)
            AddHandler port.DataReceived, Sub() OnData(port)
            AddHandler port.OnError, Sub(message) Disconnected()
            port.Open()
            If Not port.Connected Then
                port.Close()
                Throw New IO.IOException("No GPS receiver answers on " & portName)
            End If
            myPort = port
            myLastData = DateTime.Now
            myDisconnected = False
            myWatch = New Timer(Sub(state) If (DateTime.Now - myLastData).TotalSeconds > DisconnectSeconds Then Disconnected(), Nothing, 1000, 1000)
        End Sub

        Public Sub Close()
            If myWatch IsNot Nothing Then myWatch.Dispose()
            myWatch = Nothing
            If myPort IsNot Nothing Then myPort.Close()
            myPort = Nothing
        End Sub

        Private Sub Disconnected()
            If myDisconnected OrElse myPort Is Nothing Then Return
            myDisconnected = True
            Post(Sub() RaiseEvent GPSDisconnected(Me, EventArgs.Empty))
        End Sub

        Private Sub Post(ByVal action As Action)
            myContext.Post(Sub(state) action(), Nothing)
        End Sub

        Private Sub OnData(ByVal port As OpenNETCF.IO.Serial.Port)
            Dim bytes() As Byte = port.Input
            If bytes Is Nothing Then Return
            For Each b As Byte In bytes
                If b = 10 OrElse b = 13 Then
                    If myLine.Length > 0 Then Sentence(myLine.ToString())
                    myLine.Length = 0
                Else
                    myLine.Append(ChrW(b))
                End If
            Next
        End Sub

        ''' <summary>True when the sentence is "$...*hh" and hh is the XOR of the characters between.</summary>
        Private Shared Function ChecksumOk(ByVal sentence As String) As Boolean
            Dim star As Integer = sentence.LastIndexOf("*"c)
            If Not sentence.StartsWith("$") OrElse star < 0 OrElse star + 3 > sentence.Length Then Return False
            Dim sum As Integer = 0
            For i As Integer = 1 To star - 1
                sum = sum Xor AscW(sentence(i))
            Next
            Return String.Equals(sum.ToString("X2"), sentence.Substring(star + 1, 2), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub Sentence(ByVal text As String)
            If Not ChecksumOk(text) Then Return
            myLastData = DateTime.Now
            myDisconnected = False
            Post(Sub() RaiseEvent RawDataReceived(Me, New RawDataReceivedEventArgs(text)))
            Dim f() As String = text.Substring(0, text.LastIndexOf("*"c)).Split(","c)
            Select Case f(0).Substring(Math.Max(0, f(0).Length - 3))
                Case "RMC"
                    myPosition.IsValid = (f(2) = "A")
                    If myPosition.IsValid Then
                        myPosition.Latitude = New Latitude(Coordinate(f(3), f(4), "S"))
                        myPosition.Longitude = New Longitude(Coordinate(f(5), f(6), "W"))
                        Dim stamp As DateTime
                        If DateTime.TryParseExact(f(9) & f(1).Split("."c)(0), "ddMMyyHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, stamp) Then
                            myLastPositionUpdateTime = DateTime.SpecifyKind(stamp, DateTimeKind.Utc)
                        End If
                    End If
                    RaisePosition()
                Case "GGA"
                    myGgaQuality = ToInt(f(6))
                    myPosition.Altitude = New Altitude(myGgaQuality > 0 AndAlso f(9) <> "", ToDouble(f(9)))
                    UpdateFixMode(-1)
                    RaisePosition()
                Case "GSA"
                    myUsed = New List(Of Integer)
                    For i As Integer = 3 To 14
                        If f(i) <> "" Then myUsed.Add(ToInt(f(i)))
                    Next
                    UpdateFixMode(ToInt(f(2)))
                Case "GSV"
                    If f(2) = "1" Then myInView = New List(Of Satellite)
                    For i As Integer = 4 To f.Length - 4 Step 4
                        Dim sat As New Satellite
                        sat.PRN = ToInt(f(i))
                        sat.Elevation = New Angle(ToDouble(f(i + 1)))
                        sat.Azimuth = New Angle(ToDouble(f(i + 2)))
                        sat.SNR = CShort(ToInt(f(i + 3)))
                        myInView.Add(sat)
                    Next
                    If f(1) = f(2) Then
                        Dim collection As New SatelliteCollection
                        For Each sat As Satellite In myInView
                            sat.UsedInFix = myUsed.Contains(sat.PRN)
                            collection.Add(sat)
                        Next
                        mySatellites = collection
                        Post(Sub() RaiseEvent SatelliteUpdate(Me, New SatelliteUpdateEventArgs(collection)))
                    End If
            End Select
        End Sub

        Private myGsaType As Integer = 1
        Private Sub UpdateFixMode(ByVal gsaType As Integer)
            If gsaType >= 0 Then myGsaType = gsaType
            Dim diff As Boolean = (myGgaQuality = 2)
            Select Case True
                Case myGgaQuality = 6
                    myFix.FixMode = ExtendedFixData.FixModeValue.Estimated
                Case myGgaQuality = 0 OrElse myGsaType < 2
                    myFix.FixMode = ExtendedFixData.FixModeValue.Invalid
                Case myGsaType = 2
                    myFix.FixMode = If(diff, ExtendedFixData.FixModeValue.Valid2DDiff, ExtendedFixData.FixModeValue.Valid2D)
                Case Else
                    myFix.FixMode = If(diff, ExtendedFixData.FixModeValue.Valid3DDiff, ExtendedFixData.FixModeValue.Valid3D)
            End Select
        End Sub

        Private Sub RaisePosition()
            Dim args As New PositionUpdateEventArgs(myPosition, myFix)
            myPosition = New Position With {.IsValid = args.Position.IsValid, .Latitude = args.Position.Latitude, .Longitude = args.Position.Longitude, .Altitude = args.Position.Altitude}
            myFix = New ExtendedFixData With {.FixMode = args.ExtendedFixData.FixMode}
            Post(Sub() RaiseEvent PositionUpdate(Me, args))
        End Sub

        ''' <summary>NMEA ddmm.mmmm (or dddmm.mmmm) and its hemisphere to signed degrees.</summary>
        Private Shared Function Coordinate(ByVal value As String, ByVal hemisphere As String, ByVal negative As String) As Double
            Dim raw As Double = ToDouble(value)
            Dim degrees As Double = Math.Floor(raw / 100)
            Dim result As Double = degrees + (raw - degrees * 100) / 60
            Return If(hemisphere = negative, -result, result)
        End Function

        Private Shared Function ToDouble(ByVal text As String) As Double
            Dim value As Double
            Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
            Return value
        End Function

        Private Shared Function ToInt(ByVal text As String) As Integer
            Return CInt(Math.Round(ToDouble(text)))
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace

Namespace SciCom.GPSToolKit.Collections
    Public Class SatelliteCollection
        Inherits List(Of Satellite)
    End Class
End Namespace
