Option Strict On
Option Explicit On 

Imports System.Threading

Namespace UsDcCfv1_5
''' <summary>
''' Shared state for the spectrometer link, scan buffers, auto-save and display. Most members are
''' read and written directly by ACQUIRE and the forms, so changing a type or meaning here affects
''' every user.
''' </summary>
Module Globals
    Friend gStampTime As Int32
    Friend gScanData As ScansData
    ''' <summary>
    ''' Callers compare only against -1 and 0. ReadBytes clears it at the start of each attempt, so
    ''' it reflects only the most recent attempt. InitSpectrometer also clears gDetectorInited when
    ''' it ends at -1.
    ''' </summary>
    Friend gnBadConnection As Int32 'UNISPEC: -1 if bad connection
    Friend gBatLo As Int32 'UNISPEC: -1 if low line is low
    Friend gECInterfaceOn As Int32 'UNISPEC: -1 if interface present
#If WINDOWS_CE Then
    Friend gCommPort As ACQCTL.TCommSource  'Port used for spectrometer
#End If
    ' Helper types for screen objects
    Friend gMainForm As FrmMain

    'objects to preserve state of Pref dialog
    Friend gPrefDialog As frmPrefs

    ' Flag that tells whether to show the ACQUAL spectra
    Friend gShowSpectra As Boolean
    ''' <summary>
    ''' ReadBytes sets this to True on every call, whether or not the scan then succeeds.
    ''' </summary>
    Friend gScanAttempted As Boolean
    Friend gUSB_Detector_Value As Integer
    Friend gUSB_Get_Failure_Count As Integer

    'These are the main routines that get called from application timers
    Friend gDoProfileFlag As Boolean

    ''' <summary>
    ''' The upper bound of 2112 gives 2113 bytes. ScanByteRx treats reaching Length as a fatal
    ''' overrun and stops filling.
    ''' </summary>
    Friend gPackedByteArray(2112) As Byte
    Friend gByteReadCount As Int32
    ''' <summary>
    ''' Held as Object but used as an integer count. ReadBytes resets it to 0 before each scan
    ''' request, and ScanByteRx increments it once per stored byte.
    ''' </summary>
    Friend gScanBytesReceived As Object
    ''' <summary>
    ''' Counts port error events raised through SerialPort_OnErrorHdler. The scan routines reset it
    ''' to 0 and treat any nonzero value as a failed block.
    ''' </summary>
    Friend gSerialErrors As Object
    ''' <summary>
    ''' One status value is shared by CAL_WaitFor, CAL_WaitForAny and ScanByteRx, and each wait
    ''' overwrites it on entry. Read it right after the call whose result is wanted.
    ''' </summary>
    Friend gSerialStatus As ESerialRspStatus


    ' Available Serial Ports
    ' Note that availports is just an array of strings.
    ' There's no way to enumerate these so we populate this 
    ' using the SystemSettings object's CommPorts collection
    Friend gCommPorts() As String

    Friend gGainHasBeenSet As Boolean
    ''' <summary>
    ''' Clamped to 40..32767 by SetRequestedScanParams and to 40..10000 by the automatic routines.
    ''' SendScanParameters sends it as a Short, so it must stay at or below 32767.
    ''' </summary>
    Friend gIntegTime As Int32
    ''' <summary>
    ''' The product gNumToAverage * gIntegTime is capped at 40000. For example, 500 ms limits
    ''' averaging to 80 scans.
    ''' </summary>
    Friend gNumToAverage As Int16
    ' Current intensity level setting
    Friend gIntensity As Int16

    'VbBadTrigger as result of problems with code activating msgbox twice in serial port comm event routine
    Friend VbBadTrigger As Boolean

    'When a serial receive failure occurs ...tweek to these globals prior to send next trigger
    Friend gReset4KitMEPro As Boolean

    ' Set true if initialization was successful
    Friend gDetectorInited As Boolean
    Friend gSerialPortOpen As Boolean
    Friend gClosePortOnFocusLost As Boolean
    Friend gResumeSerialChDataRequest As Boolean

    ' Flag used to close the serial port in main form on deactivate
    ' Flag used to resume serial ActiveChart update events

    ' Flag used to track whether or not the pocketbar was
    ' hidden when screen changed
    Friend gPBHidden As Boolean

    Friend gWaitCursor As Boolean
    Friend gIPCP As Boolean
    Friend gUCP As Boolean
    Friend gSelectedScan As Int32 '-1 to indicate no selection.

    Friend gstrBufEdit As String

    Friend gCurrentPathDocuments As String
    Friend gstrCurrentFileFilterDocs As String
    'these vars are global because the dev has 
    'to scan for different integration times before they decide
    'on which one of these params to use
    Friend gReqIntTime As Int32
    ''' <summary>
    ''' This is the raw user request. SetRequestedScanParams clamps it to at least 1 and caps the
    ''' product with gIntegTime at 40000.
    ''' </summary>
    Friend gReqNumtoa As Int16
    ''' <summary>
    ''' Requests below 70 become 0 and requests above 1023 become 1023 when copied into gIntensity.
    ''' </summary>
    Friend gReqIntens As Int16
    Friend gReboot_UniSpec_On_Terminate As Integer
    Friend gReboot_Time As Date


    'keep settings
    Friend gIniKeep_BaudRateIndexChannelD As Int32

    Friend gIniKeep_ReflectTransmitIO As Int16
    Friend gIniKeep_XAxisMatches As Object
    Friend gIniKeep_XAxisSpacing As Object

    Friend gIniKeep_XAxisMatchesZoom As Object
    Friend gIniKeep_XAxisSpacingZoom As Object

    'Should application perform automatic datasaves without user input?
    Friend gAutoSaveOn As Int32
    'Should application perform automatic datasaves without user input?
    Friend gAutoSaveStamp As Int32
    'Keep saved path, filename, extension, numlength from the PrefsDialog
    Friend gAutoSavePath As String    'on PocketPC there's only one logical drive so we move the path to the prefs save/restore RegistryFuncitons
    Friend gAutoSaveFilename As String    'root file directory name
    Friend gAutosaveFileNumLength As Int32  'length of file number portion minus one which is automatically first position.
    'This value should be one less than the number of placeholder zeros in the filename string in the prefsdialog.text...like "ch-D00"
    Friend gAutoSaveFileCmplTmplate As String  'complete filename template in Prefsdialog.text. like "ch-D00.jdx"
    Friend gOriginalAutoSaveFilePathName As String  'for restoring original stuff if autosave error occurrs.
    ''' <summary>
    ''' Copied into the scan object's file name after a successful auto-save in DarkScan and
    ''' DoScanProfile.
    ''' </summary>
    Friend gAutoSaveFilePath As String 'with leading back slash
    ''' <summary>
    ''' Shown in column 4 of the scan buffer grid after an auto-save.
    ''' </summary>
    Friend gstrNameOnly As String
    Friend gstrExtensionOnly As String

    ''' <summary>
    ''' Incremented only after a save that succeeded. A failed save leaves it unchanged.
    ''' </summary>
    Friend gAutoSaveIndex As Int16
    Friend gAutoSaveFileFilter As String
    'end save settings

    '--------------------- SCAN PROFILE STUFF ------------------------------
    Friend gScanButtonTogglesAuto As Boolean
    ''' <summary>
    ''' Set only by AutoScanOn and AutoScanOff. Many failure paths call AutoScanOff, so this also
    ''' tells whether the last run was stopped by an error.
    ''' </summary>
    Friend gAutoScanningOn As Boolean
    ''' <summary>
    ''' Index into gScanData's list. DoScanProfile increments it before each scan and steps it back
    ''' when it reaches the list count. DarkScan always uses buffer 0.
    ''' </summary>
    Friend gCurrentScanBufferID As Int16

    Friend gBackLiteOn As Boolean
    Friend gButtonFlag As Boolean
    Friend gSamplingRateSetFlag As Boolean
    Friend gTransmitScan As Boolean
    Friend gVisualizeScan As Boolean
    Friend gDoNotOverlay As Boolean

    ''' <summary>
    ''' Set by ParseDataReceived to (high byte * 256 + low byte) * 0.00975 volts. For example, bytes
    ''' 2 and 128 give 640 * 0.00975 = 6.24 V.
    ''' </summary>
    Friend gVoltage As Single
    ''' <summary>
    ''' Limits the low battery message box to two showings, and only when not autoscanning.
    ''' </summary>
    Friend gLowBatCount As Int16

    Friend gProcessColor As Int32
    Friend gCommandSetting As ESerialChannelCommand
    Friend gLogFileName As String
    Friend gAppPath As String
    Friend gCommandFileName As String

    Friend gPrintPath As String

    Friend gRefreshIndices As Boolean
    'OutputTrigger settings
    Friend gOutTriggerMode As EOutTrigger
    ''' <summary>
    ''' 1 means high and 0 means low. SetOutputTrigger is the only writer. PulseOutputTrigger reads
    ''' it to decide the pulse direction and does not change it.
    ''' </summary>
    Friend gOutTriggerLevel As Int16
    ''' <summary>
    ''' Passed straight to Thread.Sleep, so the scan sequence blocks for this many milliseconds on
    ''' each pulse.
    ''' </summary>
    Friend gOutTriggerPulseWidthMs As Int16
    Friend gLPFilterType As Int16
    Friend gLinearitySearch As Int16

    ' Declare global for logging data for debugging
    Friend gswDebugLog As System.IO.StreamWriter
    Friend gstrAppPath As String

    Friend gFileNum As Int32

    ' Declare global for bitmap file writing
    Friend gbwWriter As System.IO.BinaryWriter

    ' Used to store current Miscellaneous/5 Parameter values
    Friend gUniversal_ArrayYCounts As Double

    'Used to store temporary dark scan for dark-correction
    Friend gDarkCorrectionOn As Int32
    ''' <summary>
    ''' Upper bound 1023 gives 1024 encoders.
    ''' </summary>
    Friend gDarkScanArray As UsDcCfv1_5.WaveArray
    Friend gDarkSpectraObject As UsDcCfv1_5.Spectrum

    'Apply pseudo Beer's law absorbance
    Friend gBeerLaw As Boolean

    'Enable or disable subtract line of best fit
    Friend gSubtractLinOn As Boolean


    ' Fast fourier transform
    Friend gFFTFlag As Boolean

    Friend gArrayOfEncoders(1023) As EncoderOfNumRange
    'Uni-manager calculates group concentration(which is in uni-response) but doesn't work on horiba Xenon lamp intensity which is UniResponse.ans
    Friend gHORIBA_DIVIDE_FACTOR As Double  'Divides the modified Seqeration point spectra when using RCG

    'I want to remember the last spectra which was background corrected
    'Uni-manager needs this and uses some of it's routines to have it be PolyTemp dependend while PC version isn't
    'Sets the pointer for the Miscellaneous/5 and Spectrum/13 parameters
    Friend gMiscParObjForDCspctr As Spectrum
    Friend gLastSpctrBKGcorrected As UsDcCfv1_5.Spectrum
    Friend gLastSpctrBkg As UsDcCfv1_5.Spectrum

    Friend gCurrentPathData As String
    Friend gCurrentPathCommandFile As String
    Friend gCurrentPathGSP As String
    Friend gCurrentPathMSP_DAC As String

    'for new serial port detector comm
    Friend gSerialDataPort As DaPort

    Friend gCurrentPathEncoder As String


    ''' <summary>
    ''' Set from Environment.TickCount at the start of SerialAcquisition.
    ''' </summary>
    Friend gStartTickCount As Object
    Friend gTickCount As Object
    Friend gByteCount As Object
    Friend gSPCFilter As String

    Friend gSPCNum As Object
    Friend gBackupLastFFLine As String
    Friend gLastFFLine As String
    Friend gSubEnd As Object

    Friend gFirmwareXferFromDETECTOR As Boolean
    Friend gFirmwareXferLocal As Boolean
    Friend gPMUChangingPassword As Boolean
    Friend gFirmwareDownloadEnd As Boolean
    Friend gStrLoadFirmwareReboot As String


    ''' <summary>
    ''' Int32 tested as a Boolean. Any nonzero value plays the beep.
    ''' </summary>
    Friend gBeepOn As Int32

    'Position of main unispec application
    Friend gMain_FormTop As Object
    Friend gMain_FormLeft As Object
    Friend gMain_FormHeight As Object
    Friend gMain_FormWidth As Object

    Friend gbytBufferBrightness As Byte

    Friend ViewMgr As ViewManager
    Friend ParamMgr As ParamManager
    Friend Groups As GroupCollection
    Friend VMLoadNeeded As Boolean

    '---------------------------  UniSpec/UniMan Scripting  -----------------------------
    Friend gOLEControllerClient As IUnispecOLEClient  'Unispec scripting via Ole

    ' Indicates whether the Range is pinned to UniResponse(0) or Milivolts(1)
    Friend gChannelAUniResponse1_Milivolt0 As Int32  'Unispec scripting via Ole
    Friend gChannelAUniResponse1_Milivolt0_Globalcopy As Int32  'unispec scripting via Ole


    'Previous variable moved to save-restore routines in registry funciton in Preference dialogue box
    Friend gCurrentPrefIntMode As Int32 'Unispec scripting via Ole

    ''' <summary>
    ''' Declared without bounds. It must be allocated before CopySpectraType or
    ''' DoAutoIntegrationTime index it, or they throw.
    ''' </summary>
    Friend DataArray(,) As Single
    Friend gDoneInitComPort As Boolean

    Friend SpcObjects() As ClsSpectrum
    ''' <summary>
    ''' Upper bound 5 gives six spectrum slots, 0 to 5.
    ''' </summary>
    Friend Spectra(5) As Spectrum
    ''' <summary>
    ''' Six rows of 2048 points. CopySpectraTypeExcludeData copies NumPoints entries, so NumPoints
    ''' must not exceed 2048.
    ''' </summary>
    Friend WaveArray(5, 2047) As Single

    'For use with the FormAddNotes form
    Friend gEditNotes As Int32
    Friend gEditNotesStartDate As Date
    Friend gEditNotesEndDate As Date
    Friend gEditNotesDirectory As String
    Friend gEditNotesOwner As String
    Friend gEditNotesExpID As String
    Friend gEditNotesSampDesc As String


    Friend gSpctrmDescLine As String
    Friend gSpecifyIntTime As Int32
    Friend gSpecifyNumToAvg As Int16

    'For use with the frmBuffNotes form
    Friend gstrBufDetails As String

    'Use for lamp lifetime
    Friend gWavelengthLampOn As Int64
    Friend gMillishextTR As Double

    'KeelsAnalysis
    Friend gAnalSequence As Int32

    'Needed to share spectrum amongst forms
    Friend g_SPCIntoAnlys As Int32
    Friend gSpectrumtoprocess As Spectrum
    Friend gWaveArraytoprocess(2047) As Single

    ''' <summary>
    ''' DoAutoIntegrationTime turns this percentage into a target count of 65535 * gITLevel / 100.
    ''' For example, 80 gives 52428.
    ''' </summary>
    Friend gITLevel As Double    '65534 at this set to 100 percent.  This number tells the autoIT algorithm what percentage to go to when choosing integration time.

    Friend gIntensityAlgorithmOn As Integer
    Friend gDoITOnScan As Boolean
    Friend gPrefsEnabled As Boolean

    Friend gInit4DCModeOn As Boolean


    Friend gShowButtonBar As Object
    'Indicates if ECcard , Unispec option is present
    Friend gECmodulePresent As Boolean

    Friend gsngStartMilivolts As Object
    Friend gCurrentRawA As Int32

    Friend gIntegrationUpOnLinearityCheck As Int32
    Friend gIntegrationDownOnLinearityCheck As Int32

    'These doubles tell how wide the view is for view1 and view2
    Friend gsngRangeOpen As Double

    'Brightness used for all buffer colors along with base buffer ID number
    Friend gProcessColorRFI As Int32

    Friend gintUpperTickSpacingPowerOfTen As Object
    Friend gintLowerTickSpacingPowerOfTen As Object
    Friend gvarLeftVisTickMark As Object
    Friend gvarLeftTickMark As Object

    Friend gVarCloseScanLow As Object
    Friend gVarCloseScanHigh As Object
    Friend gintDecimalPoints As Object
    Friend gstrTickFormatter As Object

    Friend gbFirmware As Object
    Friend gMyLineSpatial As Object
    Friend gFileZipped As Object
    Friend gOffset As Object
    Friend gNumRecords As Object
    Friend gbRawSet As Object
    Friend gOutScan As Object
    Friend gIntensitySet As Object
    Friend m_strCurrentPocketWordFileCreated As Object

    Friend aFilePToOpenAsSPC As Object
    Friend aCurrentPSettings As Object
    Friend m_iRefCount As Object
    Friend cur_path As Object

    Friend USBDriverOK As Object
    Friend m_bWriteThreadStarted As Object
    Friend m_data As Object

    Friend m_mtxSymbolCodes As Mutex

    '--------------------------------------------------------------------------------------------------------------------------------
    '------------------------  Stuff only available on PocketPC units ---------------------------------------
#If WINDOWS_CE Then


    Friend gEncoderOffsetPresent As Boolean
    Friend gUSB_Cable_Present As Boolean

    Friend gDAC_Calibration_Brightness As Double
    Friend gDAC_Calibration_Brightness_Pointer As Double
#End If

    Friend gsngOffsetWaveCb As Single

    Friend gPBXHeightOnLoad As Object
    Friend gPocketBarIsPresent As Object

    Friend gChartLineThickness As Object

    Friend g643nDetectorPresent As Object
    Friend g779nDetectorPresent As Object
    Friend g875nDetectorPresent As Object

    Friend g1310nDetectorPresent As Object
    Friend g1550nDetectorPresent As Object

  

    Friend gbFVoltagesSet As Object


    Friend gLoadFlag As Object
    Friend gRecycleFlag As Object
    Friend gRecordFlag As Object
    Friend gstrEmail As Object
    Friend gDocNoteEditInd As Object
    Friend gEmailServer As Object
    Friend g_isFileANumber As Object

    Friend gNumMapSphereLines As Object
    Friend gFirstDataLineMapSpherePosition As Object
    Friend gAverageJObjGblVar As Object
    Friend gFileStamp As Object
    Friend gEmailBodyState As Object
    Friend gCurrentSPCObjRefCount As Object
    Friend gCurrentWaveArrayRefCount As Object
    Friend gCurrentYArrayRefCount As Object
    Friend gMMIOClose As Object
    Friend gSubScanGlobal As Object
    Friend [String] As Object
    Friend gVarIsDone As Object
    Friend g_MRPDriverHandle As Object
    Friend gIntegrationDownOnDelta As Object

    ''' <summary>
    ''' Set on serial or scan failures in ReadBytes and SetDefCommParams as the text to show the
    ''' user. It is not cleared on success.
    ''' </summary>
    Friend gstrUserMsg As String

    Friend gIP_Address As Object

    Friend gsvErrorLog As System.IO.StreamWriter
    Friend gMisc5 As Object
    Friend gsngMaxWave As Object
    Friend gsngMinWave As Object
    Friend gRoundedOff As Object
    Friend gVarTickSpacing As Object
    Friend gbIsLogNumber As Object
    Friend gVarLogCurrent As Object


    Friend gOldMainChartColor As Object
    Friend Gsngraw_100_percentA As Int32
    Friend gSngMilivoltSetting As Int32
    Friend gSngRelSpectralTRBkg As Double
    Friend gCurrentDetectorGain_withCounts As Int32
    Friend gCurrentDetectorGain_withMils As Double
    Friend gsngRelSpectralResponseBkg As Int32
    Friend gsngRelSpectralResponsegain As Int32

    Friend gSngIntRaw_100_percentA As Int32
    Friend gSngIntRaw_100_percentA_floating As Double
    Friend gsngRelSpectralResponseIntensity As Int32

    Friend gsngRaw100percentA As Int32
    Friend gsngAdjGain As Int32
    Friend gsngRelIntensity As Int32
    Friend gsngRelSpectralTR As Int32

    Friend gRawOrRelativeScan As Object
    Friend YMin As Object
    Friend YMax As Object

End Module
End Namespace
