' Opens a serial GPS receiver through the toolkit owned by gMainForm, then shows position,
' altitude, fix status and fix time, and draws a sky plot with one signal bar and label per
' satellite. Load fills the port and option lists, builds twelve bar and label slots over pnlSat,
' and attaches four toolkit event handlers. After the open button starts the toolkit,
' PositionUpdate and SatelliteUpdate events drive the display. The formatted latitude, longitude,
' altitude and fix time are also copied into shared globals, which the close button resets to
' "Ukn". SatelliteUpdate invalidates the picture, and its Paint handler draws the range rings and
' then the satellites.
#Region "Imports blocks"
Option Explicit On 

Imports SciCom.GPSToolKit
Imports SciCom.GPSToolKit.Collections
#End Region


Namespace UsDcCfv1_6
Public Class Gps_PT_Frm
    Inherits System.Windows.Forms.Form

    Private myPassThruEnabled As Boolean = False
    ''' <summary>
    ''' One vertical bar per satellite slot. DrawSatellites fills slot i from satellite i and clears
    ''' any slots beyond the current satellite count.
    ''' </summary>
    Private SNRBarArray As VertBarArray
    ''' <summary>
    ''' Labels for the satellite numbers, indexed in step with SNRBarArray. The clearing loop in
    ''' DrawSatellites indexes both arrays by SNRBarArray.Count, so both are built with the same
    ''' size.
    ''' </summary>
    Private SatPRNArray As LabelArray

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub Gps_PT_Frm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strX As String
        Try
            'List available serial ports.
            ComboPort.Items.Clear()
            Try
                ' The port names come from the toolkit. If that call throws, the catch below
                ' replaces the list with the fixed names COM1 to COM8.
                For Each strX In gMainForm.GpsToolKit1.GetSystemPorts()
                    ComboPort.Items.Add(strX)
                Next
            Catch ex As Exception
                'case occurs when Vista is not run in XP mode, or local security policy is set wrong
                ComboPort.Items.Clear()
                ComboPort.Items.Add("COM1")
                ComboPort.Items.Add("COM2")
                ComboPort.Items.Add("COM3")
                ComboPort.Items.Add("COM4")
                ComboPort.Items.Add("COM5")
                ComboPort.Items.Add("COM6")
                ComboPort.Items.Add("COM7")
                ComboPort.Items.Add("COM8")
            End Try

            ' If GetSystemPorts returns no ports, the port list is left without a selection and
            ' the bar charts and event handlers below are still set up.
            If ComboPort.SelectedIndex = -1 AndAlso ComboPort.Items.Count > 0 Then
                ComboPort.SelectedIndex = 0
            End If

            ' Index 0 of the baud list has a special meaning in cmdOpen_Click: it opens the port
            ' without an explicit baud rate or protocol.
            If ComboBaud.SelectedIndex = -1 Then
                ComboBaud.SelectedIndex = 0
            End If

            ' The index order matters to Gps_PositionUpdate: 0 is degrees and minutes, 1 is
            ' decimal degrees, 2 is degrees, minutes and seconds.
            If ComboLatLonFormat.SelectedIndex = -1 Then
                ComboLatLonFormat.SelectedIndex = 0
            End If

            ' In Gps_PositionUpdate, index 0 shows meters and index 1 shows feet.
            If ComboAltUnits.SelectedIndex = -1 Then
                ComboAltUnits.SelectedIndex = 0
            End If

            'create the satellite signal bar chart
            SNRBarArray = New VertBarArray(pnlSat, 12)
            ' Twelve slots, so the bar chart shows at most twelve satellites. DrawSatellites
            ' ignores any satellites beyond that.
            SatPRNArray = New LabelArray(pnlSat, 12)

            ' The handlers attach to the shared toolkit on gMainForm, so these updates reflect
            ' whatever port that toolkit has open.
            AddHandler gMainForm.GpsToolKit1.PositionUpdate, AddressOf Gps_PositionUpdate
            AddHandler gMainForm.GpsToolKit1.RawDataReceived, AddressOf Gps_RawDataRx
            AddHandler gMainForm.GpsToolKit1.GPSDisconnected, AddressOf Gps_Disconnected
            AddHandler gMainForm.GpsToolKit1.SatelliteUpdate, AddressOf Gps_SatUpdate

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    'open gps port
    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        Try
            tbxFixStatus.Text = "Waiting for data..."
            ' The first baud entry calls Open with only the port name. Any other entry is parsed
            ' as an integer baud rate and opened with NMEA. If the text is not numeric,
            ' Convert.ToInt32 throws, and the catch below shows the error.
            If ComboBaud.SelectedIndex = 0 Then
                gMainForm.GpsToolKit1.Open(ComboPort.Text)
            Else
                gMainForm.GpsToolKit1.Open(ComboPort.Text, Convert.ToInt32(ComboBaud.Text), Protocol.NMEA)
            End If
            ' These controls are disabled only after Open returns without throwing. On failure,
            ' they stay enabled and the status text is cleared.
            cmdOpen.Enabled = False
            ComboPort.Enabled = False
            ' The main form's timer runs while the port is open. cmdClose_Click turns it off
            ' again.
            gMainForm.TimerAltSerial.Enabled = True

        Catch ex As Exception
            tbxFixStatus.Text = ""
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    'display nav data handler (gps event)
    Private Sub Gps_PositionUpdate(ByVal sender As Object, ByVal e As PositionUpdateEventArgs)
        Dim gpsAlt As Altitude, gpsLat As Latitude, gpsLon As Longitude
        Try
            ' For an invalid position, both boxes show "Ukn". The globals below copy the box text,
            ' so they receive either the formatted value or "Ukn".
            If (e.Position.IsValid) Then
                gpsLat = e.Position.Latitude
                gpsLon = e.Position.Longitude
                ' If no format index from 0 to 2 is selected, the boxes keep their previous text,
                ' and the globals copy that text.
                Select Case ComboLatLonFormat.SelectedIndex
                    Case 0
                        tbxLat.Text = gpsLat.ToDegreesMinutesString("N", "S")
                        tbxLon.Text = gpsLon.ToDegreesMinutesString("W", "E")
                    Case 1
                        tbxLat.Text = gpsLat.ToDecimalDegreesString("N", "S")
                        tbxLon.Text = gpsLon.ToDecimalDegreesString("W", "E")
                    Case 2
                        tbxLat.Text = gpsLat.ToDegreesMinutesSecondsString("N", "S")
                        tbxLon.Text = gpsLon.ToDegreesMinutesSecondsString("W", "E")
                End Select
            Else
                tbxLat.Text = "Ukn"
                tbxLon.Text = "Ukn"
            End If
            gstrLat = tbxLat.Text
            gstrLon = tbxLon.Text
            gpsAlt = e.Position.Altitude
            ' Altitude validity is checked separately from position validity, so an altitude can
            ' appear while latitude and longitude show "Ukn". For example, 1620 feet is shown as
            ' "1620.0 ft".
            If gpsAlt.IsValid Then
                Select Case ComboAltUnits.SelectedIndex
                    Case 0
                        tbxAlt.Text = gpsAlt.ValueInMeters.ToString("0.0") & " m"
                    Case 1
                        tbxAlt.Text = gpsAlt.ValueInFeet.ToString("0.0") & " ft"
                End Select
            Else
                tbxAlt.Text = "Ukn"
            End If
            gstrAlt = tbxAlt.Text

            ' A fix mode not listed here leaves the previous status text in place.
            Select Case e.ExtendedFixData.FixMode
                Case ExtendedFixData.FixModeValue.Valid2D
                    tbxFixStatus.Text = "Valid 2D"
                Case ExtendedFixData.FixModeValue.Valid2DDiff
                    tbxFixStatus.Text = "Valid 2D diff"
                Case ExtendedFixData.FixModeValue.Valid3D
                    tbxFixStatus.Text = "Valid 3D"
                Case ExtendedFixData.FixModeValue.Valid3DDiff
                    tbxFixStatus.Text = "Valid 3D diff"
                Case ExtendedFixData.FixModeValue.Estimated
                    tbxFixStatus.Text = "Estimated"
                Case ExtendedFixData.FixModeValue.Invalid
                    tbxFixStatus.Text = "Invalid"
                Case ExtendedFixData.FixModeValue.Unusable
                    tbxFixStatus.Text = "Unusable"
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    'RawDataRecieved handler (gps event)
    Private Sub Gps_RawDataRx(ByVal sender As Object, ByVal e As RawDataReceivedEventArgs)
        '$PGRMZ,1620,f,3*1B
        '$HCHDG,185.6,,,007.7,W*66
        '$PGRMZ,xxxx,f,n*CS
        'xxxx=altitude in feet, n=3         
        Dim vstrWords As String()
        Try
            If ckbxLogGps.Checked Then
                FILEUTIL.DebugLogWriteLine(e.RawDataString, ETrace.eNone)
            End If
            ' The first comma field is the sentence id. For example, "$PGRMZ,1620,f,3*1B" splits
            ' into "$PGRMZ", "1620", "f" and "3*1B".
            vstrWords = e.RawDataString.Split(","c)
            ' A "$PGRMZ" sentence with no comma yields a one-element array. Reading field 1 then
            ' throws, and the catch shows the message.
            Select Case vstrWords(0)
                Case "$PGRMZ"
                    If vstrWords(1).Length = 0 Then
                        'do nothing
                    End If
                Case "$HCHDG"
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    'GpsDisconnected handler (gps event)
    Private Sub Gps_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only the status text changes here. The port state and buttons are untouched, so Close is
        ' still needed to re-enable Open.
        tbxFixStatus.Text = "GPS stopped sending..."
    End Sub

    Private Sub Gps_SatUpdate(ByVal sender As Object, ByVal e As SatelliteUpdateEventArgs)
        Dim dtLocal As DateTime
        Try
            ' The time comes from the toolkit's last position update, not from the event
            ' arguments, and it is converted to local time before being shown and stored.
            dtLocal = gMainForm.GpsToolKit1.LastPositionUpdateTime.ToLocalTime
            tbxFixTime.Text = dtLocal.ToString
            gstrGpsDT = dtLocal.ToString
            ' Invalidating the picture raises SatPicture_Paint, which redraws the rings and calls
            ' DrawSatellites.
            SatPicture.Invalidate()

            If ckbxSync.Checked Then
                Dim tsDiff As TimeSpan = New TimeSpan()
                Dim dtNow As DateTime = DateAndTime.Now
                ' The difference is positive when the device clock is ahead of GPS time. For
                ' example, 12:05 against 12:00 gives 5 minutes, so the clock is set. A 30-second
                ' or 20-minute gap leaves the clock alone.
                tsDiff = dtNow - dtLocal
                ' TotalMinutes is the whole span in minutes. The clock is set only when the span
                ' is more than 1 and less than 15 minutes in either direction. The date is
                ' compared along with the time of day.
                If Math.Abs(tsDiff.TotalMinutes) < 15 AndAlso Math.Abs(tsDiff.TotalMinutes) > 1 Then
                    ' Setting DateAndTime.Today and TimeOfDay changes the device clock to the GPS
                    ' time already converted to local.
                    DateAndTime.Today = dtLocal.Date
                    DateAndTime.TimeOfDay = dtLocal
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub DrawSatellites(ByVal outerY As Integer)
        Dim outerRadius As Integer
        Dim radius As Integer
        Dim x As Integer
        Dim y As Integer
        Dim p As System.Drawing.SolidBrush
        Dim prnBrush As System.Drawing.SolidBrush
        Dim satG As System.Drawing.Graphics
        Dim vintSat As Integer
        Dim sat As Satellite
        Dim satellites As SatelliteCollection
        Dim sgAzimuth As Double
        Dim sgElevation As Double
        Dim siSNR As Short

        Try
            ' Drawing uses a new Graphics object from CreateGraphics, not the Paint event's
            ' Graphics object. It is disposed in the Finally block.
            satG = SatPicture.CreateGraphics
            p = New System.Drawing.SolidBrush(System.Drawing.Color.White)
            prnBrush = New System.Drawing.SolidBrush(System.Drawing.Color.White)
            satellites = gMainForm.GpsToolKit1.Satellites
            For vintSat = 0 To satellites.Count - 1
                If (vintSat > (SNRBarArray.Count - 1)) Then
                    Exit For
                End If

                sat = satellites.Item(vintSat)
                sgAzimuth = sat.Azimuth.ValueInDegrees
                sgElevation = sat.Elevation.ValueInDegrees
                siSNR = sat.SNR
                ' Satellites used in the fix are drawn lime green on the plot, the bar and the
                ' label. All other satellites are dim gray.
                If sat.UsedInFix Then
                    p.Color = System.Drawing.Color.LimeGreen
                    SNRBarArray(vintSat).ForeColor = System.Drawing.Color.LimeGreen
                    SatPRNArray(vintSat).BackColor = System.Drawing.Color.LimeGreen
                Else
                    p.Color = System.Drawing.Color.DimGray
                    SNRBarArray(vintSat).ForeColor = System.Drawing.Color.DimGray
                    SatPRNArray(vintSat).BackColor = System.Drawing.Color.DimGray
                End If
                ' The radius is based on the picture height. For example, a height of 200 with
                ' outerY 5 gives 100 - 10 = 90.
                outerRadius = CInt((SatPicture.ClientRectangle.Height / 2) - (outerY * 2)) 'don't want it to draw into label area
                ' An elevation of 90 degrees maps to the center and 0 degrees maps to outerRadius.
                ' For example, 30 degrees with outerRadius 90 gives (60 / 90) * 90 = 60.
                radius = CInt(((90 - sat.Elevation.ValueInDegrees) / 90) * outerRadius) 'convert elevation (0 to 90 deg) int radius (outer at edge of pic to inner at center)
                ' An azimuth of 90 degrees gives sin = 1, which places the satellite to the right
                ' of center under the "E" label.
                x = CInt(Math.Sin((sat.Azimuth.ValueInDegrees) * Math.PI / 180) * radius + SatPicture.ClientRectangle.Width / 2)
                ' cos(az - 180) equals -cos(az), so azimuth 0 gives y = center - radius, at the
                ' top under "N". For example, height 200 and radius 60 give y = 40.
                y = CInt(Math.Cos(((sat.Azimuth.ValueInDegrees) - 180) * Math.PI / 180) * radius + SatPicture.ClientRectangle.Height / 2)
                ' A 14 by 13 square is filled just behind the two-digit satellite number, which is
                ' drawn 6 pixels up and left of the point.
                satG.FillRectangle(p, x - 5, y - 5, 14, 13)
                satG.DrawString(sat.PRN.ToString("00"), Me.Font, prnBrush, x - 6, y - 6)
                If Not SNRBarArray.Item(vintSat).Value = siSNR Then
                    SNRBarArray.Item(vintSat).Value = siSNR
                End If
                If Not SatPRNArray.Item(vintSat).Text = sat.PRN.ToString("00") Then
                    SatPRNArray.Item(vintSat).Text = sat.PRN.ToString("00")
                End If

            Next vintSat
            'erase all remanents if collection count has dropped
            For vintSat = satellites.Count To SNRBarArray.Count - 1
                ' Slots from the current satellite count up to the last slot are cleared. For
                ' example, with 8 satellites, slots 8 to 11 are reset. With 12 or more satellites,
                ' this loop does not run.
                SNRBarArray.Item(vintSat).Value = 0
                SatPRNArray.Item(vintSat).Text = ""
                SatPRNArray.Item(vintSat).BackColor = Me.BackColor
            Next vintSat

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' If CreateGraphics or brush creation throws, the variables are still Nothing, and the
            ' checks skip disposal.
            If prnBrush IsNot Nothing Then prnBrush.Dispose()
            If p IsNot Nothing Then p.Dispose()
            If satG IsNot Nothing Then satG.Dispose()
        End Try
    End Sub

 
    Private Sub SatPicture_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles SatPicture.Paint
        Try
            Dim x As Integer, y As Integer, rect As Rectangle, tx, ty As Single
            ' The whole picture is cleared to the form's back color before the rings are drawn.
            Dim satG As System.Drawing.Graphics = SatPicture.CreateGraphics
            Dim ctrRight, ctrBottom, ellipseLeft, ellipseTop As Integer, WestX As Integer, WestY As Integer
            Dim ellipseWidth, ellipseHeight As Integer, ctrWidth, ctrHeight As Integer
            Dim smallWidth, smallHeight As Integer
            Dim inGray As Pen = New Pen(Color.Gray)
            Dim inBlack As SolidBrush = New SolidBrush(Color.Black)
            satG.Clear(Me.BackColor)
            rect = SatPicture.ClientRectangle
            ' x and y are the center of the picture's client area.
            x = CInt((rect.Right - rect.Left) / 2)
            y = CInt((rect.Bottom - rect.Top) / 2)
            ellipseLeft = rect.X + 5
            ellipseTop = rect.Y + 5
            ctrWidth = rect.Width - 10
            ctrHeight = rect.Height - 10
            ctrRight = x - 4 'left of small circle
            ctrBottom = y - 4 'top of small circle
            smallWidth = 8
            smallHeight = 8 'small circle
            ' The medium circle's left edge lies midway between the large circle's left edge and
            ' the small circle's left edge. For example, a 200 by 200 picture gives CInt(50.5) =
            ' 50 with banker's rounding, so the medium circle spans from 50 to 150.
            WestX = CInt(((ctrRight - ellipseLeft) / 2) + ellipseLeft)
            WestY = CInt(((ctrBottom - ellipseTop) / 2) + ellipseTop)
            ellipseWidth = (x - WestX) * 2
            ellipseHeight = (y - WestY) * 2
            satG.DrawEllipse(inGray, ellipseLeft, ellipseTop, ctrWidth, ctrHeight) 'large circle
            satG.DrawEllipse(inGray, WestX, WestY, ellipseWidth, ellipseHeight) 'medium circle    
            satG.DrawEllipse(inGray, ctrRight, ctrBottom, smallWidth, smallHeight) 'small circle

            ' The compass letters use fixed pixel offsets from the edges, based on the font's
            ' approximate size.
            tx = CInt((rect.Width - 12) / 2)
            ty = 2
            satG.DrawString("N", Me.Font, inBlack, tx, ty)
            ty = rect.Height - 12 - 6
            satG.DrawString("S", Me.Font, inBlack, tx, ty)
            tx = 6
            ty = CInt((rect.Height - 14) / 2)
            satG.DrawString("W", Me.Font, inBlack, tx, ty)
            tx = rect.Width - 14
            satG.DrawString("E", Me.Font, inBlack, tx, ty)

            ' Satellites are drawn after the rings so they appear on top. ellipseTop becomes
            ' outerY, the margin that DrawSatellites subtracts twice from the half-height.
            DrawSatellites(ellipseTop)
            inBlack.Dispose()
            inGray.Dispose()
            satG.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    'stop calling gps events
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Try
            ' The toolkit is closed first, so the controls are re-enabled only if Close succeeds.
            ' Refresh repaints the status box immediately.
            gMainForm.GpsToolKit1.Close()
            tbxFixStatus.Text = "port closed"
            tbxFixStatus.Refresh()
            ComboPort.Enabled = True
            cmdOpen.Enabled = True
            gMainForm.TimerAltSerial.Enabled = False
            gMainForm.sbMain.Text = "GPS disabled"
            ' The globals return to the same "Ukn" value used for an invalid position, so they no
            ' longer hold the last shown fix.
            gstrLat = "Ukn"
            gstrLon = "Ukn"
            gstrAlt = "Ukn"
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
End Namespace
