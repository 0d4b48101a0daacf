' Holds the program-wide shared state for a two-channel spectral scanning application. It has
' named constants for spectrum slots, keys, forms and index types; enums for serial command codes
' and scan options; value structures describing spectra and index settings; and public variables
' that other code reads and writes directly. There are no methods. The field initializers run
' once, in declaration order, before the module's fields are first used, and that is when the
' sound player is built and the start tick count is taken. Arrays and objects without initializers
' stay Nothing until other code allocates them.
Option Strict On
Option Explicit On
Imports System
Imports System.Collections
Imports System.IO
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Windows.Forms
Imports System.Threading
Imports System.Drawing.Graphics

Namespace UsDcCfv1_6
''' <summary>
''' Members of a VB Module are shared and can be used without qualification within the namespace, so
''' changing a type or default here affects every user of that name.
''' </summary>
Module Globals
#Region "Constants"
    'UniSpec constants
    Public Const gstrAppName As String = "UniSpec Dual Channel NETCF"
    Public Const gstrVersionNumber As String = "1.6"
    Public Const gstrCopyrightYear As String = "2009"

    Public Const gkMAXELEMENTS As Short = 256

    'Spectra Array constants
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

    ''' <summary>
    ''' gkMouseCalled and gkEraseMarker share the value -1, so code receiving one of them cannot
    ''' tell from the number alone which was meant; gkRedrawMarker is -2.
    ''' </summary>
    Public Const gkMouseCalled As Short = -1
    Public Const gkEraseMarker As Short = -1
    Public Const gkRedrawMarker As Short = -2

    Public Const gkReflectanceSpectra As Short = 1
    Public Const gkRawSpectra As Short = 2
    Public Const gkReferenceSpectra As Short = 3

    Public Const gkMaxNumOverlays As Short = 7

    ''' <summary>
    ''' These equal the standard Windows virtual-key codes, for example 13 for Enter and 112 for F1,
    ''' so they compare directly with the numeric key code of a key event.
    ''' </summary>
    Public Const KEY_ENTER As Short = 13
    Public Const KEY_ESCAPE As Short = 27
    Public Const KEY_PAGEUP As Short = 33
    Public Const KEY_PAGEDOWN As Short = 34
    Public Const KEY_END As Short = 35
    Public Const KEY_HOME As Short = 36
    Public Const KEY_LEFT As Short = 37
    Public Const KEY_UP As Short = 38
    Public Const KEY_RIGHT As Short = 39
    Public Const KEY_DOWN As Short = 40

    Public Const KEY_F1 As Short = 112
    Public Const KEY_F2 As Short = 113
    Public Const KEY_F3 As Short = 114
    Public Const KEY_F4 As Short = 115
    Public Const KEY_F5 As Short = 116
    Public Const KEY_F6 As Short = 117
    Public Const KEY_F7 As Short = 118
    Public Const KEY_F8 As Short = 119
    Public Const KEY_F9 As Short = 120
    Public Const key_f10 As Short = 121

    Public Const KEY_TAB As Short = 9


    'the defined numbers below are specific constants used in reference
    'to data forms in the menus
    Public Const gkOnmdiform1 As Short = 0
    Public Const gkOnRatioForm As Short = 1
    Public Const gkOnNormDiffForm As Short = 2
    Public Const gkOnDerivativeForm As Short = 3
    Public Const gkOnIntegralForm As Short = 4
    Public Const gkOnAverageForm As Short = 5
    Public Const gkOnExperimentalForm As Short = 6
    Public Const gkOnDiagnosticsForm As Short = 7

    ''' <summary>
    ''' These index numbers start at 0, while the matching form numbers above start at 1: ratio is 0
    ''' here but gkOnRatioForm is 1, and experimental is 2 here but 6 there, so the two sets cannot
    ''' be used in place of each other.
    ''' </summary>
    Public Const gkRatioIndex As Short = 0
    Public Const gkNormDiffIndex As Short = 1
    Public Const gkExperimentalIndex As Short = 2

#End Region


#Region "Global enums"
    ''' <summary>
    ''' Members without a value count on from the one before, so eError is 1 and eDone is 2.
    ''' </summary>
    Public Enum ESerialRspStatus
        ePending = 0
        eError
        eDone
    End Enum

    ''' <summary>
    ''' The codes are not separate bit flags: eRequestNext (5) equals eSourceOff Or eSetScanParams.
    ''' Compare values for equality rather than by masking. The members after eFWAttention take 129
    ''' through 133 in order, so inserting a member among them shifts every later code.
    ''' </summary>
    Public Enum EUniSpecCommands
        eListen = &H0
        eSetScanParams = &H1
        eRequestScan = &H2
        eSourceOff = &H4
        eSourceOn = &H8
        eCloseShutter = &H10
        eOpenShutter = &H20
        eRequestNext = &H5
        eFWAttention = &H80
        eFWLoad
        eFWJump
        eFWStart
        eFWBaud9600
        eFWBaud19200
    End Enum
    ' Tab indexes of tcMain, in the order MainForm.Designer.vb adds the pages.
    Public Enum eTabs
        eMainTab = 0
        eGraph1 = 1
        eKin = 2
        eGraph2 = 3
    End Enum
    ''' <summary>
    ''' Values 1 through 7 match the DoAdd through Doaverage Short constants further down, so a
    ''' gMathOp value can be compared against either set once converted with CShort or CType.
    ''' </summary>
    Public Enum EUniSpecMath
        eAdd = 1
        eSubtract = 2
        eMultiply = 3
        eDevide = 4
        eTransform = 5
        eDeriv = 6
        eAverage = 7
    End Enum
    Public Enum EEraseBuffersMode
        eAll = 0
        eVerify = 1
        eAuto = 2
        eOne = 3
    End Enum
    Public Enum EOutTrigger
        eNone = 0
        eHighLevelAuto = 1
        eLowLevelAuto = 2
        eHighPulseScan = 3
        eLowPulseScan = 4
    End Enum
    Public Enum ETrace
        eNone = 0
        eBreif = 1
        eVerbose = 2
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Because this is a structure, copying an element of Spectra() into a local gives a separate
    ''' copy. Changes must be written back, or made through Spectra(i).Field, to reach the array.
    ''' </summary>
    Public Structure SpectraStruct
        Dim FileName As String
        Dim NumPoints As Short
        Dim IntegrationTime As Single
        Dim gain As Short
        ''' <summary>
        ''' In VB.NET the As clause applies to every name in the list, so all four bounds are
        ''' Single.
        ''' </summary>
        Dim MinX, MaxX, MinY, MaxY As Single
        Dim XScaleFactor As Single
        Dim YScaleFactor As Single
        Dim GridMinY, GridMaxY As Single
        Dim UpperGridPos, LowerGridPos As Short
        Dim LeftGridPos, RightGridPos As Short
        Dim DatPoint, OldDatPoint As Short

        Dim MarkerActive As Short
        Dim ReflectanceOff As Short
        Dim SpectraType As Short
        Dim m_SPA As Short 'scans per average

        Dim m_Date As String
    End Structure

    Public Structure IndexType
        ''' <summary>
        ''' Each name in these lists takes the type of the As clause ending its line, so the band
        ''' and operator fields are Short and the result fields are Single.
        ''' </summary>
        Dim NumBands, RatioNumerator, RatioDenominator, NormDiffX, NormDiffY As Short
        Dim Band1, Band2, Band3, Band4 As Short
        Dim Op1, Op2, Op3 As Short


        Dim Derivative, Integral, Average As Short
        Dim RatioResult, NDResult, ExperResult, DerivResult As Single
        Dim IntegralResult, AverageResult, Diagnostics As Single
        Dim MaxY, MinY As Single

    End Structure

    Public Structure FormSizeType
        Dim Top As Short
        Dim Left_Renamed As Short 'not sure is Left is reserved word.
        Dim Width As Short
        Dim Height As Short
        Dim WindowState As Integer
        Dim ViewTrue As Integer
    End Structure

    Public Structure ColorOfType '   colortype is a combination of curvecolor
        Dim Curve As Color ' and textcolor
        Dim Text As Color
        Dim ChartLines As Color
    End Structure

#End Region

#Region "Globals"
    ''' <summary>
    ''' Object references start as Nothing and must be assigned before any member is used.
    ''' </summary>
    Public gScanData As ScansData
    Public gKineticsData As KineticsData
    Public gMainForm As MainForm

    Public gRefreshIndices As Boolean = False 'when equal to false indices and averages do not show inthe main view
    Public gGpsFrm As Gps_PT_Frm

    ' UniSpec Specific Globals...these values from a UniSpec iniFile

    Public gCurrentRcfID As Short
    Public gIntensity As Short
    Public gReqIntens As Integer
    Public gIntegTime As Integer
    Public gReqIntTime As Integer
    Public gNumToAverage As Short
    Public gReqNumtoa As Integer

    Public gEventHandle As IntPtr 'was handle to the serial event thread

    Public gMaxComPort As Short
    ''' <summary>
    ''' Enum fields start at their zero value, so this reads ePending until assigned.
    ''' </summary>
    Public gSerialStatus As ESerialRspStatus
    Public gEndElement, gStartElement As Short
    Public gLeftGridPosMinusOffset As Single
    Public gPixPerElement As Single
#Region "New SpectraData blocks"
    ''' <summary>
    ''' These arrays have no bounds and are Nothing until a ReDim or an assignment gives them
    ''' storage. RefArray, DataArray and WaveArray are two-dimensional; the rest are
    ''' one-dimensional.
    ''' </summary>
    Public gChAWaves() As Single
    Public gChBWaves() As Single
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

#End Region
    Public ValY() As Short

    Public gVoltage As Single

    ''' <summary>
    ''' Starts as eListen, the zero member of EUniSpecCommands, until other code sets a pending
    ''' operation.
    ''' </summary>
    Public gSerialOpPending As EUniSpecCommands

    Public gCoeffA, gCoeffB, gCoeffC, gCoeffD As Double
    Public gCoeffE, gCoeffF As Double

    Public gBeepOn As Short
    Public gnBadConnection As Short

    Public gswDebugLog As StreamWriter 'For Debugging with UniSpec

    Public gstrDefaultDataPath As String
    Public gstrDefaultDataFilename As String

    'Start Workspace Globals

    Public gstrAppPath As String

    'Start Workspace Globals
    Public gstrFileName As String 'last rcf filename;
    Public gReferenceFileOn As Short
    Public gstrReferenceFileName As String 'last reference rcf filename;

    'Start Global constants, variables and structures
    'Spectra Array constants

    Public gBandStartArray() As Single
    Public gBandEndArray() As Single

    Public Spectra() As SpectraStruct
    Public ColorOf As ColorOfType

    Public gIndexVal As IndexType 'holds indices.ba1- 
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

    Public gMaxNumSpectra As Short

    Public gGridWidth As Short
    Public gGridHeight As Short

    Public gMarkerActive As Short
    Public gLowerEle As Short
    Public gUpperEle As Short
    Public zoomon As Short
    Public donotzoom As Short

    Public gHighWavelength As Single
    Public gLowWavelength As Single

    'End Workspace Globals


    'GLOBALS FOR DATA MANIPULATION, SCAN AND SAVING
    Public gSimulation As Short
    Public gnValidSpectra As Short

    Public processing As Short
    Public gDerivnumber As Short
    Public gStampTime As Short
    Public overl As Short


    Public gMathOp As Short
    ''' <summary>
    ''' These carry the same numbers as EUniSpecMath but are Short, so they compare with gMathOp
    ''' under Option Strict without a conversion.
    ''' </summary>
    Public Const DoAdd As Short = 1
    Public Const DoSubtract As Short = 2
    Public Const DoMultiply As Short = 3
    Public Const DoDivide As Short = 4
    Public Const DoTransform As Short = 5
    Public Const Doderivative As Short = 6
    Public Const Doaverage As Short = 7
    Public gAverageIDArray() As Short
    Public gAverageNameArray() As String
    Public gFilesToAverage As Short
    Public gDerivArray() As Single
    Public gUseAverageArray() As Short
    Public gAutoScaleOnArray() As Short
    Public gManScaleMinYArray() As Single
    Public gManScaleMaxYArray() As Single
    Public gAutoScanDelay As Single

    Public gUserSuppliedName As Short
    Public gAutoSaveNamePrefix As String
    Public gAutoSaveFilePath As String
    Public gstrNameOnly As String  'put in stat bar, no longer used.
    Public gGrfx As Drawing.Graphics  'new drawing object

    '-------LIBRARY GLOBALS---------
    Public gFormSPCArray() As Short 'an array that holds  the Spc ate for all forms. 
    Public gnOnFormX As Short 'global variable that selects which form is active.  
    Public gTransFormA, gTransFormB, gTransFormC As Single 'hold the numbers from the transform function

#End Region

    'start library from Module "PlanGraph"
    ''CONFRM.FRM VARIABLES 
    Public IndexOption As Short
    Public BandNumber As Short
    Public ProgramInit As Short

    Public gswRatio As StreamWriter
    Public gswNormDif As StreamWriter
    Public gswExper As StreamWriter
    Public gswDeriv As StreamWriter
    Public gswInteg As StreamWriter
    Public gswAve As StreamWriter
    Public gswDiag As StreamWriter

    ''' <summary>
    ''' Created once during module initialization with a fixed path on the device, and shared by all
    ''' callers.
    ''' </summary>
    Public gSoundPlayer As OpenNETCF.Windows.Forms.SoundPlayer = New OpenNETCF.Windows.Forms.SoundPlayer("\Windows\Asterisk.wav")

    ''' <summary>
    ''' All position strings start as "Ukn" and keep that text until other code assigns them.
    ''' </summary>
    Public gstrLat As String = "Ukn"
    Public gstrLon As String = "Ukn"
    Public gstrAlt As String = "Ukn"
    Public gstrBrg As String = "Ukn"
    Public gstrGpsDT As String = "Ukn"
    Public gLowBatCount As Short

'================================================

    Public gPathArrayList As ArrayList = New ArrayList
    ''' <summary>
    ''' Environment.TickCount is a signed millisecond count that wraps to negative after about 24.9
    ''' days. Elapsed time is TickCount minus this value; for example, 65000 - 5000 gives 60000 ms.
    ''' </summary>
    Public gStartTickCount As Integer = System.Environment.TickCount
    Public gCurrentScanBufferID As Short = 0

    Public gScanAttempted As Boolean = False
    Public gGraphedBuffersArrayList As ArrayList = New ArrayList
    Public gDoNotOverlay As Boolean = True
    ''' <summary>
    ''' Stored as Integer although its values come from EEraseBuffersMode. The default eOne is 3,
    ''' and turning it back into the enum needs CType under Option Strict.
    ''' </summary>
    Public gEraseBuffersMode As Integer = EEraseBuffersMode.eOne
    Public gScanButtonTogglesAuto As Boolean = False
    Public gAutoScanningOn As Boolean = False
    Public gDoITOnScan As Boolean = False
    Public gBufferScan As Boolean = True
    Public gVisualizeScan As Boolean = True
    Public gTransmitScan As Boolean = False
    Public gITLevel As Short = 1
    Public gOutTriggerMode As EOutTrigger = EOutTrigger.eNone
    Public gOutTriggerLevel As Integer = 0
    Public gScanTimeoutMs As Integer = 10000                      ' 10 sec time-out was added
    Public gOutTriggerPulseWidthMs As Integer = 10
    Public gDetectorInited As Boolean = False
    Public gIniFound As Boolean = False

    ''' <summary>
    ''' ETrace values rise with detail (0 none, 1 brief, 2 verbose), so a check such as
    ''' gDebugLogLevel &gt;= ETrace.eBreif also passes at verbose.
    ''' </summary>
    Public gDebugLogLevel As ETrace = ETrace.eBreif ' Brief Trace level is default
    Public gnDebugLogOverwrite As Integer = 1 'default will overwrite existing log on startup, 0 will append

    Public gSerialErrors As Integer = 0
    ''' <summary>
    ''' VB array declarations give the upper bound, not the length: compbuf holds 1025 bytes,
    ''' temparray 258 entries, gTempdata 18 by 258 values, and gPackedByteArray 1031 bytes.
    ''' </summary>
    Public compbuf(1024) As Byte
    Public temparray(257) As Integer   'variables moved from compress in serialrxdata
    Public gTempdata(17, 257) As Single
    Public gPackedByteArray(1030) As Byte

    ''' <summary>
    ''' These counters are module-level, so they keep their values between calls; nothing in this
    ''' module resets them.
    ''' </summary>
    Public gNexBin As Integer = 0
    Public gNexByte As Integer = 0
    Public gSerialBytesReceived As Integer = 0
    Public gScanBytesReceived As Integer = 0

    Public gnPort As Short = 2
    Public gShowSpectra As Boolean = False
    Public gDefaultUserMsg As String = "Welcome to UniSpec...ready for DataScan"
    ''' <summary>
    ''' This works because initializers run in declaration order and gDefaultUserMsg is set on the
    ''' line above. Placing this line first would leave gstrUserMsg as Nothing.
    ''' </summary>
    Public gstrUserMsg As String = gDefaultUserMsg
    Public gBinInterpolate As Short = -1
    ''' <summary>
    ''' The upper bound is 1, so the array holds two names, at indices 0 and 1.
    ''' </summary>
    Public gBiMathNameArray(1) As String
    Public gAutoSaveOn As Short = 1
    Public gAutoSaveIndex As Short = 9998
    Public gnMainViewSpectraNumber As Integer = 0
    Public gstrMainViewXLabel As String = ""

End Module
End Namespace
