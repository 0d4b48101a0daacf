Option Strict Off
Option Explicit On
Imports System
Imports OpenNETCF
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.IO


Namespace UsDcCfv1_5
''' <summary>
''' Module members are shared across the whole program, so every form reads and writes this one
''' copy.
''' </summary>
Module Globals
#Region "Globals"

#Region "     " 'Public variables
    Public Structure SpectraStruct
        Dim FileName As String
        Dim NumPoints As Short
        Dim IntegrationTime As Single
        Dim gain As Short
        Dim MinX As Single
        Dim MaxX As Single
        Dim MinY As Single
        Dim MaxY As Single
        Dim XScaleFactor As Single
        Dim YScaleFactor As Single
        Dim GridMinY As Single
        Dim GridMaxY As Single
        Dim UpperGridPos As Short
        Dim LowerGridPos As Short
        Dim LeftGridPos As Short
        Dim RightGridPos As Short
        Dim DatPoint As Short
        Dim OldDatPoint As Short
        Dim MarkerActive As Short
        Dim ReflectanceOff As Short
        Dim SpectraType As Short
        Dim m_SPA As Short
        Dim m_Date As String
    End Structure
    Public Structure ColorOfType
        Dim Curve As System.Drawing.Color
        Dim Text As System.Drawing.Color
        Dim ChartLines As System.Drawing.Color
    End Structure
    Public Structure FormSizeType
        Dim Top As Short
        Dim Left_Renamed As Short
        Dim Width As Short
        Dim Height As Short
        Dim WindowState As Integer
        Dim ViewTrue As Integer 'bool stored as integer
    End Structure
    Public Structure IndexType
        Dim NumBands As Short
        Dim RatioNumerator As Short
        Dim RatioDenominator As Short
        Dim NormDiffX As Short
        Dim NormDiffY As Short
        Dim Band1 As Short
        Dim Band2 As Short
        Dim Band3 As Short
        Dim Band4 As Short
        Dim Op1 As Short
        Dim Op2 As Short
        Dim Op3 As Short
        Dim Derivative As Short
        Dim Integral As Short
        Dim Average As Short
        Dim RatioResult As Single
        Dim NDResult As Single
        Dim ExperResult As Single
        Dim DerivResult As Single
        Dim IntegralResult As Single
        Dim AverageResult As Single
        Dim Diagnostics As Single
        Dim MaxY As Single
        Dim MinY As Single
    End Structure

    ' globals for the application
    Public gMainForm As MainForm

    Public gScanData As ScansData
    Public gKineticsData As KineticsData
    Public gRefreshIndices As Boolean
    Public gCurrentRcfID As Short 'need to globalize for CF
    Public gIntensity As Short
    Public gReqIntens As Integer
    Public gIntegTime As Integer
    Public gReqIntTime As Integer
    Public gNumToAverage As Short
    Public gReqNumtoa As Integer
    Public gEventHandle As System.IntPtr

    Public gMaxComPort As Short
    Public gSerialStatus As ESerialRspStatus
    Public gEndElement As Short
    Public gStartElement As Short
    Public gLeftGridPosMinusOffset As Single
    Public gPixPerElement As Single
    ''' <summary>
    ''' 2097152 / 8192 is 256; the / operator gives a Double, which is exact here, so it fits the
    ''' Short constant.
    ''' </summary>
    Public Const gkMAXELEMENTS As Short = 2097152 / 8192
    Public Const gstrVersionNumber As String = "1.5"  ' update this with every release
    Public Const gstrCopyrightYear As String = "2007"
    Public gChAWaves() As Single
    Public gChBWaves() As Single
    Public ValY() As Short
    Public RefArray(,) As Single
    Public DataArray(,) As Single
    Public WaveArray(,) As Single
    Public gRatioArray() As Single
    Public gNormDifArray() As Single
    Public gExperArray() As Single
    Public gDerivKinArray() As Single
    Public gIntegralArray() As Single
    Public gAverageArray() As Single
    Public gScanMaxYArray() As Single
    Public gScanMinYArray() As Single
    Public Enum EUniSpecMath
        eAdd = 1
        eSubtract = 2
        eMultiply = 3
        eDevide = 4
        eTransform = 5
        eDeriv = 6
        eAverage = 7
    End Enum

    Public gVoltage As Single
    Public gCoeffA As Double '3rd order regression coeffs
    Public gCoeffB As Double
    Public gCoeffC As Double
    Public gCoeffD As Double
    Public gCoeffE As Double 'Gain and offset coeffs
    Public gCoeffF As Double
    Public gBeepOn As Short '0 = no audio feedback when file saved

    ' State of serial comms
    Public gnBadConnection As Short
    Public gswDebugLog As StreamWriter
    Public gstrDefaultDataPath As String
    Public gstrDefaultDataFilename As String
    Public gstrAppPath As String
    'holds the name of the loaded file as it is entered
    Public gstrFileName As String ' name of data only
    Public gReferenceFileOn As Short
    Public gstrReferenceFileName As String
    Public gBandStartArray() As Single
    Public gBandEndArray() As Single
    Public Spectra() As SpectraStruct
    Public ColorOf As ColorOfType
    Public gIndexVal As IndexType
    Public gnSPCNum As Short
    Public gDarkCorrectionOn As Short
    Public gViewReflectanceOn As Short
    Public gViewAbsorbanceOn As Short
    Public gViewCh1 As Boolean
    Public gShowStdError As Short
    Public gDlgShowStdError As Short
    Public gMarkerToView As Short
    Public NumOverlays As Short
    Public gStartSPCNum As Short
    ''' <summary>
    ''' The fixed slot numbers run 8 to 20, one above gkMaxNumOverlays; each must stay unique.
    ''' </summary>
    Public Const gkMaxNumOverlays As Short = 7
    Public Const gkDarkSPCNum As Short = 8
    Public Const gkRefDarkSPCNum As Short = 9
    Public Const gkRefSPCNum As Short = 10
    Public Const gkRatioSPCNum As Short = 11
    Public Const gkNormDiffSPCNum As Short = 12
    Public Const gkExperimentalSPCNum As Short = 13
    Public Const gkDerivativeSPCNum As Short = 14
    Public Const gkIntegralSPCNum As Short = 15
    Public Const gkAverageSPCNum As Short = 16
    Public Const gkDiagnosticsSPCNum As Short = 17
    Public Const gkMaxIndexSPCNum As Short = 18
    Public Const gkMinIndexSPCNum As Short = 19
    Public Const gkTempSPCNum As Short = 20
    Public gMaxNumSpectra As Short

    ''' <summary>
    ''' gkMouseCalled and gkEraseMarker share the value -1, so code comparing against one also
    ''' matches the other.
    ''' </summary>
    Public Const gkMouseCalled As Short = -1
    Public Const gkEraseMarker As Short = -1
    Public Const gkRedrawMarker As Short = -2
    Public Const gkReflectanceSpectra As Short = 1
    Public Const gkRawSpectra As Short = 2
    Public Const gkReferenceSpectra As Short = 3

    'These are globals for graphing
    Public gGridWidth As Short
    Public gGridHeight As Short
    ''' <summary>
    ''' GraphDlg keeps this at -1 (gkEraseMarker) while the marker is shown and at 0 once it is
    ''' removed; any nonzero value tests as True.
    ''' </summary>
    Public gMarkerActive As Short
    Public gLowerEle As Short
    Public gUpperEle As Short
    Public zoomon As Short
    Public donotzoom As Short
    Public gHighWavelength As Single

    Public gLowWavelength As Single
    Public gSimulation As Short

    Public gnValidSpectra As Short
    Public gAutoScaleOnArray() As Short
    Public gManScaleMinYArray() As Single
    Public gManScaleMaxYArray() As Single

    Public gGrfx As Drawing.Graphics

    ' Used for diagnostic Logging---
    Public Enum ETrace
        eNone = 0
        eBreif = 1
        eVerbose = 2
    End Enum


    Public Enum ESerialRspStatus
        ePending = 0
        eError = 1
        eDone = 2
    End Enum


    ''' <summary>
    ''' Declared As Object, so arithmetic on this counter is late bound under Option Strict Off.
    ''' </summary>
    Public gSerialErrors As Object = 0
    ' Number of errors on the serial bus
    Public gDebugLogLevel As ETrace = ETrace.eBreif
    Public gnDebugLogOverwrite As Integer = 1

    Public processing As Short
    Public gDerivnumber As Short 'add this so we can number our derivatives in a repeatable way
    Public gStampTime As Short
    Public overl As Short  'for overlay of results


    ' the state of what has been scanned
    Public gCurrentScanBufferID As Short = 0

    ''' <summary>
    ''' Created at module start, so it is never Nothing before first use.
    ''' </summary>
    Public gGraphedBuffersArrayList As New ArrayList

    'Add state variable to toggle what is displayed if overlay is on 
    ' if we display one scan
    ' can overwrite the prior scan
    ' or if we display two scans
    '  can overlay then. 

    Public gDoNotOverlay As Boolean = True

    ' This is the current mode of erasing scans for reference scans 
    '   buffers for all scans are not necessary


    Public Enum EEraseBuffersMode
        eAll = 0
        eVerify = 1
        eAuto = 2
        eOne = 3

    End Enum

    Public gEraseBuffersMode As EEraseBuffersMode = EEraseBuffersMode.eOne 'by default just set to one buffer

    ' The Scan button can either toggle Auto scanning 
    '  or buffer the scan.

    Public gScanButtonTogglesAuto As Boolean = False
    Public gAutoScanningOn As Boolean = False
    Public gDoITOnScan As Boolean = False 'do integration time adjustment once before scanning
    Public gBufferScan As Boolean = True

    ' The visualize scan mode puts the scan to the screen as soon as it is done.
    Public gVisualizeScan As Boolean = True

    ' Should the scan be transmitted over the serial line '
    Public gTransmitScan As Boolean = False

    ' Selector of integration time levels
    Public gITLevel As Short = 1

    Public Enum EOutTrigger
        eNone = 0
        eHighLevelAuto = 1 ' Dac level out
        eLowLevelAuto = 2 ' Dac level out
        eHighPulseScan = 3 ' DigOutHigh Pulse
        eLowPulseScan = 4 ' DigOutLow Pulse
    End Enum
    Public gOutTriggerMode As EOutTrigger = EOutTrigger.eNone
    Public gOutTriggerLevel As Integer = 0

    ''' <summary>
    ''' 10000 ms is a 10 second scan timeout.
    ''' </summary>
    Public gScanTimeoutMs As Integer = 10000
    ''' <summary>
    ''' 10 ms pulse width by default.
    ''' </summary>
    Public gOutTriggerPulseWidthMs As Integer = 10

    ''' <summary>
    ''' Created once, when the module is first used, with a fixed path to the Asterisk sound file.
    ''' </summary>
    Public gSoundPlayer As New OpenNETCF.Windows.Forms.SoundPlayer("\Windows\Asterisk.wav")

    Public gPathArrayList As New ArrayList

    ''' <summary>
    ''' Environment.TickCount counts milliseconds since system start and wraps to negative after
    ''' about 24.9 days; this reads it when the module is first used.
    ''' </summary>
    Public gStartTickCount As Integer = System.Environment.TickCount   'Remember when process starts
    Public gScanAttempted As Boolean = False
    Public gDetectorInited As Boolean = False
    Public gIniFound As Boolean = False


    Public gSerialOpPending As EUniSpecCommands ' it should be used by processing routines.


    Public gnPort As Short = 2
    Public gShowSpectra As Boolean = False
    Public gDefaultUserMsg As String = "Welcome to UniSpec...ready for DataScan"
    ''' <summary>
    ''' Field initializers run in declaration order, so gDefaultUserMsg must stay above this line or
    ''' this starts as Nothing.
    ''' </summary>
    Public gstrUserMsg As String = gDefaultUserMsg
    ''' <summary>
    ''' -1 is what True converts to as a Short.
    ''' </summary>
    Public gBinInterpolate As Short = -1
    ''' <summary>
    ''' Upper bound 1 gives two names, indices 0 and 1.
    ''' </summary>
    Public gBiMathNameArray(1) As String
    Public gAutoSaveOn As Short = 1
    Public gAutoSaveIndex As Short = 9998
    ''' <summary>
    ''' GraphDlg paints this slot and moves its marker, so set it before showing that dialog.
    ''' </summary>
    Public gnMainViewSpectraNumber As Integer = 0 ' used to be mnMathSPCNum trying to consolodate to this variable.
    ''' <summary>
    ''' Passed with gnMainViewSpectraNumber on every GraphDlg repaint; starts empty.
    ''' </summary>
    Public gstrMainViewXLabel As String = ""

    ''' <summary>
    ''' These are distinct codes, not bit flags: eRequestNext (5) equals eSetScanParams Or
    ''' eSourceOff, so combining values with Or would be ambiguous.
    ''' </summary>
    Public Enum EUniSpecCommands
        eListen = 0 'setup listening After Acknowledge
        eSetScanParams = 1 ' set scan parameters such as averages or integration time  
        eRequestScan = 2    'Need to wait for Acknowledge ' scan S
        eSourceOff = 4 ' set the source off
        eSourceOn = 8 ' set the source on
        eCloseShutter = 16
        eOpenShutter = 32
        eRequestNext = 5    'after data has been successfully read
        eFWAttention = 128 'list basic firmware commands
        eFWLoad = 129
        eFWJump = 130
        eFWStart = 131
        eFWBaud9600 = 132
        eFWBaud19200 = 133


    End Enum
    ''' <summary>
    ''' These hold the same numbers, 1 to 7, as EUniSpecMath; change both together.
    ''' </summary>
    Public Const DoAdd As Short = 1
    Public Const DoSubtract As Short = 2
    Public Const DoMultiply As Short = 3
    Public Const DoDivide As Short = 4
    Public Const DoTransform As Short = 5
    Public Const Doderivative As Short = 6
    Public Const Doaverage As Short = 7

    Public gAverageIDArray() As Short ' Short
    ' holds spectra buffer IDs of files to be averaged
    Public gAverageNameArray() As String
    Public gFilesToAverage As Short

    Public gDerivArray() As Single '  holds derivative spc
    ' now, store numbering of files to average.
    Public gUseAverageArray() As Short

    ''' <summary>
    ''' VB bounds are inclusive: this is 18 by 258 values.
    ''' </summary>
    Public gTempdata(17, 257) As Single
    ' Temporary storage. These are the different spc # of files to average
    Public gswRatio As StreamWriter ' For debug tracking
    Public gswNormDif As StreamWriter ' For debug tracking
    Public gswExper As StreamWriter ' For debug tracking
    Public gswDeriv As StreamWriter ' For debug tracking
    Public gswInteg As StreamWriter ' For debug tracking
    Public gswAve As StreamWriter ' For debug tracking
    Public gswDiag As StreamWriter ' For debug tracking
    Public gLowBatCount As Short 'base 0

    Public gAutoScanDelay As Single

    Public gUserSuppliedName As Short 'need to handle user supplied name
    Public gAutoSaveNamePrefix As String ' used to auto extend the user supplied name when auto saving
    Public gAutoSaveFilePath As String ' now just a folder name
    Public gstrNameOnly As String 'no folder just name

    ''' <summary>
    ''' Keys.Enter (13) and Keys.Escape (27) match typed character codes, but others collide:
    ''' Keys.Left is 37, the code of '%', and Keys.F1 is 112, the code of 'p'. Compare those with a
    ''' key code, not with Asc of a KeyPress character.
    ''' </summary>
    Public Const KEY_ENTER As Short = Keys.Enter
    Public Const KEY_ESCAPE As Short = Keys.Escape
    Public Const KEY_PAGEUP As Short = Keys.PageUp
    Public Const KEY_PAGEDOWN As Short = Keys.PageDown
    Public Const KEY_END As Short = Keys.End
    Public Const KEY_HOME As Short = Keys.Home
    Public Const KEY_LEFT As Short = Keys.Left
    Public Const KEY_UP As Short = Keys.Up
    Public Const KEY_RIGHT As Short = Keys.Right
    Public Const KEY_DOWN As Short = Keys.Down
    Public Const KEY_F1 As Short = Keys.F1
    Public Const KEY_F2 As Short = Keys.F2
    Public Const KEY_F3 As Short = Keys.F3
    Public Const KEY_F4 As Short = Keys.F4
    Public Const KEY_F5 As Short = Keys.F5
    Public Const KEY_F6 As Short = Keys.F6
    Public Const KEY_F7 As Short = Keys.F7
    Public Const KEY_F8 As Short = Keys.F8
    Public Const KEY_F9 As Short = Keys.F9
    Public Const key_f10 As Short = Keys.F10
    Public Const KEY_TAB As Short = Keys.Tab

    Public gFormSPCArray() As Short
    Public gnOnFormX As Short
    Public Const gkOnmdiform1 As Short = 0
    Public Const gkOnRatioForm As Short = 1
    Public Const gkOnNormDiffForm As Short = 2
    Public Const gkOnDerivativeForm As Short = 3
    Public Const gkOnIntegralForm As Short = 4
    Public Const gkOnAverageForm As Short = 5
    Public Const gkOnExperimentalForm As Short = 6
    Public Const gkOnDiagnosticsForm As Short = 7
    Public Const gkRatioIndex As Short = 0
    Public Const gkNormDiffIndex As Short = 1
    Public Const gkExperimentalIndex As Short = 2

    ' For Serial Communications

    Public compbuf(256 * 4) As Byte

    ''' <summary>
    ''' Upper bounds are inclusive: this has 258 entries, and compbuf above holds 1025 bytes (256 *
    ''' 4 + 1).
    ''' </summary>
    Public temparray(0 To 257) As Integer
    ''' <summary>
    ''' 4 * 256 + 6 is 1030, giving 1031 bytes, indices 0 to 1030.
    ''' </summary>
    Public gPackedByteArray(0 To 4 * 256 + 6) As Byte
    Public gNexBin As Integer = 0
    Public gNexByte As Integer = 0

    ''' <summary>
    ''' Declared As Object, so arithmetic on these counters is late bound under Option Strict Off.
    ''' </summary>
    Public gSerialBytesReceived As Object = 0
    Public gScanBytesReceived As Object = 0

    Public gMathOp As Short

    Public Const gstrAppName As String = "UniSpec Dual Channel NETCF"

#End Region
#End Region


    ' Process data globals
    Public ProgramInit As Short ' value to indicate that UniSpec was initialized
    Public gTransFormA As Single
    Public gTransFormB As Single
    Public gTransFormC As Single

    Public IndexOption As Short
    Public BandNumber As Short

End Module
End Namespace
