Imports System.Threading
Imports System.IO.Ports
Imports System.ComponentModel
Imports SciCom.GPSToolKit
Imports System.IO
Imports USB = UsDcCfv1_6.USBHelper2
Imports OpenNETCF.Drawing
Imports OpenNETCF.Windows.Forms

Namespace UsDcCfv1_6
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.menuMain = New System.Windows.Forms.MainMenu
        Me.miFile = New System.Windows.Forms.MenuItem
        Me.miFileRead = New System.Windows.Forms.MenuItem
        Me.miFileSave = New System.Windows.Forms.MenuItem
        Me.miFileSaveOne = New System.Windows.Forms.MenuItem
        Me.miFileSaveAll = New System.Windows.Forms.MenuItem
        Me.miFileProcess = New System.Windows.Forms.MenuItem
        Me.miProcessAdd = New System.Windows.Forms.MenuItem
        Me.miProcessSubtract = New System.Windows.Forms.MenuItem
        Me.miProcessMulti = New System.Windows.Forms.MenuItem
        Me.miProcessDivide = New System.Windows.Forms.MenuItem
        Me.miProcessTransform = New System.Windows.Forms.MenuItem
        Me.miProcessSep1 = New System.Windows.Forms.MenuItem
        Me.miProcessAverage = New System.Windows.Forms.MenuItem
        Me.miProcessSep2 = New System.Windows.Forms.MenuItem
        Me.miProcessDerivative = New System.Windows.Forms.MenuItem
        Me.miFileSaveIndices = New System.Windows.Forms.MenuItem
        Me.miFileExit = New System.Windows.Forms.MenuItem
        Me.miExecute = New System.Windows.Forms.MenuItem
        Me.miExecuteScan = New System.Windows.Forms.MenuItem
        Me.miExecuteDark = New System.Windows.Forms.MenuItem
        Me.miScanSep = New System.Windows.Forms.MenuItem
        Me.miExecuteITime = New System.Windows.Forms.MenuItem
        Me.miView = New System.Windows.Forms.MenuItem
        Me.miViewScanBuffers = New System.Windows.Forms.MenuItem
        Me.miViewScanGraphs = New System.Windows.Forms.MenuItem
        Me.miViewIndexBuffers = New System.Windows.Forms.MenuItem
        Me.miViewIndexGraphs = New System.Windows.Forms.MenuItem
        Me.miViewSep1 = New System.Windows.Forms.MenuItem
        Me.miViewEraseCursor = New System.Windows.Forms.MenuItem
        Me.miViewSep2 = New System.Windows.Forms.MenuItem
        Me.miBacklight = New System.Windows.Forms.MenuItem
        Me.miSetup = New System.Windows.Forms.MenuItem
        Me.miPreferences = New System.Windows.Forms.MenuItem
        Me.miSystemParameters = New System.Windows.Forms.MenuItem
        Me.miIndices = New System.Windows.Forms.MenuItem
        Me.miSetupSep = New System.Windows.Forms.MenuItem
        Me.miPassThru = New System.Windows.Forms.MenuItem
        Me.miHelp = New System.Windows.Forms.MenuItem
        Me.miHelpContents = New System.Windows.Forms.MenuItem
        Me.miHelpAbout = New System.Windows.Forms.MenuItem
        Me.sbMain = New System.Windows.Forms.StatusBar
        Me.tcMain = New System.Windows.Forms.TabControl
        Me.tpScanBuffers = New System.Windows.Forms.TabPage
        Me.dgScanBuffers = New System.Windows.Forms.DataGrid
        Me.btnToggleRCF = New System.Windows.Forms.Button
        Me.btnToggleGraph = New System.Windows.Forms.Button
        Me.btnEraseBuffers = New System.Windows.Forms.Button
        Me.tpScanGraphs = New System.Windows.Forms.TabPage
        Me.pbScanChart = New System.Windows.Forms.PictureBox
        Me.gbxSgraphs = New OpenNETCF.Windows.Forms.GroupBox
        Me.rbCh1 = New System.Windows.Forms.RadioButton
        Me.rbCh2 = New System.Windows.Forms.RadioButton
        Me.rbReflectance = New System.Windows.Forms.RadioButton
        Me.rbAbsorbance = New System.Windows.Forms.RadioButton
        Me.tpIndexBuffers = New System.Windows.Forms.TabPage
        Me.btnSaveIndices = New System.Windows.Forms.Button
        Me.btnIndexSetup = New System.Windows.Forms.Button
        Me.rbChBIndices = New System.Windows.Forms.RadioButton
        Me.rbReflIndices = New System.Windows.Forms.RadioButton
        Me.dgKinetics = New System.Windows.Forms.DataGrid
        Me.tpIndexGraphs = New System.Windows.Forms.TabPage
        Me.ckbxRatio = New System.Windows.Forms.CheckBox
        Me.ckbxNormDif = New System.Windows.Forms.CheckBox
        Me.ckbxExperimental = New System.Windows.Forms.CheckBox
        Me.ckbxDerivative = New System.Windows.Forms.CheckBox
        Me.ckbxIntegral = New System.Windows.Forms.CheckBox
        Me.ckbxAverage = New System.Windows.Forms.CheckBox
        Me.ckbxMax = New System.Windows.Forms.CheckBox
        Me.ckbxMin = New System.Windows.Forms.CheckBox
        Me.pbKineticsChart = New System.Windows.Forms.PictureBox
        Me.tlbrMain = New System.Windows.Forms.ToolBar
        Me.tbbtnScan = New System.Windows.Forms.ToolBarButton
        Me.tbbtnDark = New System.Windows.Forms.ToolBarButton
        Me.tbbtnITime = New System.Windows.Forms.ToolBarButton
        Me.ilToolBar = New System.Windows.Forms.ImageList
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.TimerAltSerial = New System.Windows.Forms.Timer
        Me.GpsToolKit1 = New GPSToolKit(Me.components)
        Me.tcMain.SuspendLayout()
        Me.tpScanBuffers.SuspendLayout()
        Me.tpScanGraphs.SuspendLayout()
        Me.gbxSgraphs.SuspendLayout()
        Me.tpIndexBuffers.SuspendLayout()
        Me.tpIndexGraphs.SuspendLayout()
        Me.SuspendLayout()
        '
        'menuMain
        '
        Me.menuMain.MenuItems.Add(Me.miFile)
        Me.menuMain.MenuItems.Add(Me.miExecute)
        Me.menuMain.MenuItems.Add(Me.miView)
        Me.menuMain.MenuItems.Add(Me.miSetup)
        Me.menuMain.MenuItems.Add(Me.miHelp)
        '
        'miFile
        '
        Me.miFile.MenuItems.Add(Me.miFileRead)
        Me.miFile.MenuItems.Add(Me.miFileSave)
        Me.miFile.MenuItems.Add(Me.miFileProcess)
        Me.miFile.MenuItems.Add(Me.miFileSaveIndices)
        Me.miFile.MenuItems.Add(Me.miFileExit)
        Me.miFile.Text = "File"
        '
        'miFileRead
        '
        Me.miFileRead.Text = "Read Data..."
        '
        'miFileSave
        '
        Me.miFileSave.MenuItems.Add(Me.miFileSaveOne)
        Me.miFileSave.MenuItems.Add(Me.miFileSaveAll)
        Me.miFileSave.Text = "Save Data"
        '
        'miFileSaveOne
        '
        Me.miFileSaveOne.Text = "Current Buffer..."
        '
        'miFileSaveAll
        '
        Me.miFileSaveAll.Text = "All Buffers..."
        '
        'miFileProcess
        '
        Me.miFileProcess.MenuItems.Add(Me.miProcessAdd)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSubtract)
        Me.miFileProcess.MenuItems.Add(Me.miProcessMulti)
        Me.miFileProcess.MenuItems.Add(Me.miProcessDivide)
        Me.miFileProcess.MenuItems.Add(Me.miProcessTransform)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSep1)
        Me.miFileProcess.MenuItems.Add(Me.miProcessAverage)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSep2)
        Me.miFileProcess.MenuItems.Add(Me.miProcessDerivative)
        Me.miFileProcess.Text = "Process Data"
        '
        'miProcessAdd
        '
        Me.miProcessAdd.Text = "Add..."
        '
        'miProcessSubtract
        '
        Me.miProcessSubtract.Text = "Subtract..."
        '
        'miProcessMulti
        '
        Me.miProcessMulti.Text = "Multiply..."
        '
        'miProcessDivide
        '
        Me.miProcessDivide.Text = "Divide..."
        '
        'miProcessTransform
        '
        Me.miProcessTransform.Text = "Transform..."
        '
        'miProcessSep1
        '
        Me.miProcessSep1.Text = "-"
        '
        'miProcessAverage
        '
        Me.miProcessAverage.Text = "Average..."
        '
        'miProcessSep2
        '
        Me.miProcessSep2.Text = "-"
        '
        'miProcessDerivative
        '
        Me.miProcessDerivative.Text = "Derivative"
        '
        'miFileSaveIndices
        '
        Me.miFileSaveIndices.Text = "Save Indices"
        '
        'miFileExit
        '
        Me.miFileExit.Text = "Exit"
        '
        'miExecute
        '
        Me.miExecute.MenuItems.Add(Me.miExecuteScan)
        Me.miExecute.MenuItems.Add(Me.miExecuteDark)
        Me.miExecute.MenuItems.Add(Me.miScanSep)
        Me.miExecute.MenuItems.Add(Me.miExecuteITime)
        Me.miExecute.Text = "Scanning"
        '
        'miExecuteScan
        '
        Me.miExecuteScan.Text = "Do Scan/Toggle AutoScan On/Off"
        '
        'miExecuteDark
        '
        Me.miExecuteDark.Text = "Dark Scan"
        '
        'miScanSep
        '
        Me.miScanSep.Text = "-"
        '
        'miExecuteITime
        '
        Me.miExecuteITime.Text = "Optimize Scan Integration"
        '
        'miView
        '
        Me.miView.MenuItems.Add(Me.miViewScanBuffers)
        Me.miView.MenuItems.Add(Me.miViewScanGraphs)
        Me.miView.MenuItems.Add(Me.miViewIndexBuffers)
        Me.miView.MenuItems.Add(Me.miViewIndexGraphs)
        Me.miView.MenuItems.Add(Me.miViewSep1)
        Me.miView.MenuItems.Add(Me.miViewEraseCursor)
        Me.miView.MenuItems.Add(Me.miViewSep2)
        Me.miView.MenuItems.Add(Me.miBacklight)
        Me.miView.Text = "View"
        '
        'miViewScanBuffers
        '
        Me.miViewScanBuffers.Text = "Scan Buffers"
        '
        'miViewScanGraphs
        '
        Me.miViewScanGraphs.Text = "Scan Graphs"
        '
        'miViewIndexBuffers
        '
        Me.miViewIndexBuffers.Text = "Index Buffers"
        '
        'miViewIndexGraphs
        '
        Me.miViewIndexGraphs.Text = "Index Graphs"
        '
        'miViewSep1
        '
        Me.miViewSep1.Text = "-"
        '
        'miViewEraseCursor
        '
        Me.miViewEraseCursor.Text = "Erase Graph Cursor"
        '
        'miViewSep2
        '
        Me.miViewSep2.Text = "-"
        '
        'miBacklight
        '
        Me.miBacklight.Checked = True

        Me.miBacklight.Text = "BackLight"
        '
        'miSetup
        '
        Me.miSetup.MenuItems.Add(Me.miPreferences)
        Me.miSetup.MenuItems.Add(Me.miSystemParameters)
        Me.miSetup.MenuItems.Add(Me.miIndices)
        Me.miSetup.MenuItems.Add(Me.miSetupSep)
        Me.miSetup.MenuItems.Add(Me.miPassThru)
        Me.miSetup.Text = "Setup"
        '
        'miPreferences
        '
        Me.miPreferences.Text = "Scan Preferences..."
        '
        'miSystemParameters
        '
        Me.miSystemParameters.Text = "System Parameters..."
        '
        'miIndices
        '
        Me.miIndices.Text = "Indices..."
        '
        'miSetupSep
        '
        Me.miSetupSep.Text = "-"
        '
        'miPassThru
        '
        Me.miPassThru.Text = "GPS ..."
        '
        'miHelp
        '
        Me.miHelp.MenuItems.Add(Me.miHelpContents)
        Me.miHelp.MenuItems.Add(Me.miHelpAbout)
        Me.miHelp.Text = "Help"
        '
        'miHelpContents
        '
        Me.miHelpContents.Text = "Contents"
        '
        'miHelpAbout
        '
        Me.miHelpAbout.Text = "About"
        '
        'sbMain
        '
        Me.sbMain.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.sbMain.Location = New System.Drawing.Point(0, 431)
        Me.sbMain.Name = "sbMain"
        Me.sbMain.Size = New System.Drawing.Size(638, 24)
        Me.sbMain.Text = "default text"
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tpScanBuffers)
        Me.tcMain.Controls.Add(Me.tpScanGraphs)
        Me.tcMain.Controls.Add(Me.tpIndexBuffers)
        Me.tcMain.Controls.Add(Me.tpIndexGraphs)
        Me.tcMain.Location = New System.Drawing.Point(0, 24)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(632, 368)
        Me.tcMain.TabIndex = 1
        '
        'tpScanBuffers
        '
        Me.tpScanBuffers.Controls.Add(Me.dgScanBuffers)
        Me.tpScanBuffers.Controls.Add(Me.btnToggleRCF)
        Me.tpScanBuffers.Controls.Add(Me.btnToggleGraph)
        Me.tpScanBuffers.Controls.Add(Me.btnEraseBuffers)
        Me.tpScanBuffers.Location = New System.Drawing.Point(4, 25)
        Me.tpScanBuffers.Name = "tpScanBuffers"
        Me.tpScanBuffers.Size = New System.Drawing.Size(624, 339)
        Me.tpScanBuffers.Text = "Scan Buffers(4)"
        '
        'dgScanBuffers
        '
        Me.dgScanBuffers.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))

        Me.dgScanBuffers.ReadOnly = True
        Me.dgScanBuffers.Location = New System.Drawing.Point(8, 8)
        Me.dgScanBuffers.Name = "dgScanBuffers"
        Me.dgScanBuffers.Size = New System.Drawing.Size(608, 300)
        Me.dgScanBuffers.TabIndex = 0
        '
        'btnToggleRCF
        '
        Me.btnToggleRCF.Location = New System.Drawing.Point(16, 320)

        Me.btnToggleRCF.Name = "btnToggleRCF"
        Me.btnToggleRCF.Size = New System.Drawing.Size(80, 20)
        Me.btnToggleRCF.TabIndex = 1
        Me.btnToggleRCF.Text = "Toggle RCF"
        '
        'btnToggleGraph
        '
        Me.btnToggleGraph.Location = New System.Drawing.Point(112, 320)

        Me.btnToggleGraph.Name = "btnToggleGraph"
        Me.btnToggleGraph.Size = New System.Drawing.Size(112, 20)
        Me.btnToggleGraph.TabIndex = 2
        Me.btnToggleGraph.Text = "Toggle Graph (8)"
        '
        'btnEraseBuffers
        '
        Me.btnEraseBuffers.Location = New System.Drawing.Point(504, 320)

        Me.btnEraseBuffers.Name = "btnEraseBuffers"
        Me.btnEraseBuffers.Size = New System.Drawing.Size(104, 20)
        Me.btnEraseBuffers.TabIndex = 3
        Me.btnEraseBuffers.Text = "Erase Buffers..."
        '
        'tpScanGraphs
        '
        Me.tpScanGraphs.Controls.Add(Me.pbScanChart)
        Me.tpScanGraphs.Controls.Add(Me.gbxSgraphs)
        Me.tpScanGraphs.Location = New System.Drawing.Point(4, 25)
        Me.tpScanGraphs.Name = "tpScanGraphs"
        Me.tpScanGraphs.Size = New System.Drawing.Size(624, 339)
        Me.tpScanGraphs.Text = "Scan Graphs(5)"
        '
        'pbScanChart
        '
        Me.pbScanChart.Location = New System.Drawing.Point(8, 8)
        Me.pbScanChart.Name = "pbScanChart"
        Me.pbScanChart.Size = New System.Drawing.Size(608, 304)
        Me.pbScanChart.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'gbxSgraphs
        '
        Me.gbxSgraphs.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gbxSgraphs.Controls.Add(Me.rbCh1)
        Me.gbxSgraphs.Controls.Add(Me.rbCh2)
        Me.gbxSgraphs.Controls.Add(Me.rbReflectance)
        Me.gbxSgraphs.Controls.Add(Me.rbAbsorbance)
        Me.gbxSgraphs.Location = New System.Drawing.Point(8, 312)
        Me.gbxSgraphs.Name = "gbxSgraphs"
        Me.gbxSgraphs.Size = New System.Drawing.Size(608, 32)
        Me.gbxSgraphs.TabIndex = 1
        '
        'rbCh1
        '
        Me.rbCh1.Location = New System.Drawing.Point(8, 8)
        Me.rbCh1.Name = "rbCh1"
        Me.rbCh1.Size = New System.Drawing.Size(64, 20)
        Me.rbCh1.TabIndex = 0
        Me.rbCh1.Text = "Ch A"
        '
        'rbCh2
        '
        Me.rbCh2.Location = New System.Drawing.Point(80, 8)
        Me.rbCh2.Name = "rbCh2"
        Me.rbCh2.Size = New System.Drawing.Size(56, 20)
        Me.rbCh2.TabIndex = 1
        Me.rbCh2.Text = "Ch B"
        '
        'rbReflectance
        '
        Me.rbReflectance.Location = New System.Drawing.Point(144, 8)
        Me.rbReflectance.Name = "rbReflectance"
        Me.rbReflectance.Size = New System.Drawing.Size(100, 20)
        Me.rbReflectance.TabIndex = 2
        Me.rbReflectance.Text = "Reflectance"
        '
        'rbAbsorbance
        '
        Me.rbAbsorbance.Location = New System.Drawing.Point(256, 8)
        Me.rbAbsorbance.Name = "rbAbsorbance"
        Me.rbAbsorbance.Size = New System.Drawing.Size(100, 20)
        Me.rbAbsorbance.TabIndex = 3
        Me.rbAbsorbance.Text = "Absorbance"
        '
        'tpIndexBuffers
        '
        Me.tpIndexBuffers.Controls.Add(Me.btnSaveIndices)
        Me.tpIndexBuffers.Controls.Add(Me.btnIndexSetup)
        Me.tpIndexBuffers.Controls.Add(Me.rbChBIndices)
        Me.tpIndexBuffers.Controls.Add(Me.rbReflIndices)
        Me.tpIndexBuffers.Controls.Add(Me.dgKinetics)
        Me.tpIndexBuffers.Location = New System.Drawing.Point(4, 25)
        Me.tpIndexBuffers.Name = "tpIndexBuffers"
        Me.tpIndexBuffers.Size = New System.Drawing.Size(624, 339)
        Me.tpIndexBuffers.Text = "Index Buffers(6)"
        '
        'btnSaveIndices
        '
        Me.btnSaveIndices.Location = New System.Drawing.Point(24, 320)

        Me.btnSaveIndices.Name = "btnSaveIndices"
        Me.btnSaveIndices.Size = New System.Drawing.Size(112, 20)
        Me.btnSaveIndices.TabIndex = 0
        Me.btnSaveIndices.Text = "Save Indices"
        '
        'btnIndexSetup
        '
        Me.btnIndexSetup.Location = New System.Drawing.Point(168, 320)

        Me.btnIndexSetup.Name = "btnIndexSetup"
        Me.btnIndexSetup.Size = New System.Drawing.Size(104, 20)
        Me.btnIndexSetup.TabIndex = 1
        Me.btnIndexSetup.Text = "Setup Indices..."
        '
        'rbChBIndices
        '
        Me.rbChBIndices.Location = New System.Drawing.Point(320, 320)
        Me.rbChBIndices.Name = "rbChBIndices"
        Me.rbChBIndices.Size = New System.Drawing.Size(128, 20)
        Me.rbChBIndices.TabIndex = 2
        Me.rbChBIndices.Text = "compute for Ch B"
        '
        'rbReflIndices
        '
        Me.rbReflIndices.Location = New System.Drawing.Point(456, 320)
        Me.rbReflIndices.Name = "rbReflIndices"
        Me.rbReflIndices.Size = New System.Drawing.Size(160, 20)
        Me.rbReflIndices.TabIndex = 3
        Me.rbReflIndices.Text = "compute for reflectance"
        '
        'dgKinetics
        '
        Me.dgKinetics.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))

        Me.dgKinetics.Location = New System.Drawing.Point(8, 8)
        Me.dgKinetics.Name = "dgKinetics"
        Me.dgKinetics.Size = New System.Drawing.Size(608, 300)
        Me.dgKinetics.TabIndex = 4
        '
        'tpIndexGraphs
        '
        Me.tpIndexGraphs.Controls.Add(Me.ckbxRatio)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxNormDif)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxExperimental)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxDerivative)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxIntegral)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxAverage)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxMax)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxMin)
        Me.tpIndexGraphs.Controls.Add(Me.pbKineticsChart)
        Me.tpIndexGraphs.Location = New System.Drawing.Point(4, 25)
        Me.tpIndexGraphs.Name = "tpIndexGraphs"
        Me.tpIndexGraphs.Size = New System.Drawing.Size(624, 339)
        Me.tpIndexGraphs.Text = "Index Graphs(7)"
        '
        'ckbxRatio
        '
        Me.ckbxRatio.Location = New System.Drawing.Point(48, 320)
        Me.ckbxRatio.Name = "ckbxRatio"
        Me.ckbxRatio.Size = New System.Drawing.Size(56, 20)
        Me.ckbxRatio.TabIndex = 0
        Me.ckbxRatio.Text = "Ratio"
        '
        'ckbxNormDif
        '
        Me.ckbxNormDif.Location = New System.Drawing.Point(104, 320)
        Me.ckbxNormDif.Name = "ckbxNormDif"
        Me.ckbxNormDif.Size = New System.Drawing.Size(80, 20)
        Me.ckbxNormDif.TabIndex = 1
        Me.ckbxNormDif.Text = "Norm Diff"
        '
        'ckbxExperimental
        '
        Me.ckbxExperimental.Location = New System.Drawing.Point(184, 320)
        Me.ckbxExperimental.Name = "ckbxExperimental"
        Me.ckbxExperimental.Size = New System.Drawing.Size(96, 20)
        Me.ckbxExperimental.TabIndex = 2
        Me.ckbxExperimental.Text = "Experimental"
        '
        'ckbxDerivative
        '
        Me.ckbxDerivative.Location = New System.Drawing.Point(280, 320)
        Me.ckbxDerivative.Name = "ckbxDerivative"
        Me.ckbxDerivative.Size = New System.Drawing.Size(80, 20)
        Me.ckbxDerivative.TabIndex = 3
        Me.ckbxDerivative.Text = "Derivative"
        '
        'ckbxIntegral
        '
        Me.ckbxIntegral.Location = New System.Drawing.Point(360, 320)
        Me.ckbxIntegral.Name = "ckbxIntegral"
        Me.ckbxIntegral.Size = New System.Drawing.Size(72, 20)
        Me.ckbxIntegral.TabIndex = 4
        Me.ckbxIntegral.Text = "Integral"
        '
        'ckbxAverage
        '
        Me.ckbxAverage.Location = New System.Drawing.Point(432, 320)
        Me.ckbxAverage.Name = "ckbxAverage"
        Me.ckbxAverage.Size = New System.Drawing.Size(72, 20)
        Me.ckbxAverage.TabIndex = 5
        Me.ckbxAverage.Text = "Average"
        '
        'ckbxMax
        '
        Me.ckbxMax.Location = New System.Drawing.Point(504, 320)
        Me.ckbxMax.Name = "ckbxMax"
        Me.ckbxMax.Size = New System.Drawing.Size(56, 20)
        Me.ckbxMax.TabIndex = 6
        Me.ckbxMax.Text = "Max"
        '
        'ckbxMin
        '
        Me.ckbxMin.Location = New System.Drawing.Point(560, 320)
        Me.ckbxMin.Name = "ckbxMin"
        Me.ckbxMin.Size = New System.Drawing.Size(56, 20)
        Me.ckbxMin.TabIndex = 7
        Me.ckbxMin.Text = "Min"
        '
        'pbKineticsChart
        '
        Me.pbKineticsChart.Location = New System.Drawing.Point(8, 8)
        Me.pbKineticsChart.Name = "pbKineticsChart"
        Me.pbKineticsChart.Size = New System.Drawing.Size(608, 304)
        Me.pbKineticsChart.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'tlbrMain
        '
        Me.tlbrMain.Buttons.Add(Me.tbbtnScan)
        Me.tlbrMain.Buttons.Add(Me.tbbtnDark)
        Me.tlbrMain.Buttons.Add(Me.tbbtnITime)
        Me.tlbrMain.ImageList = Me.ilToolBar
        Me.tlbrMain.Name = "tlbrMain"
        '
        'tbbtnScan
        '
        Me.tbbtnScan.ImageIndex = 0

        '
        'tbbtnDark
        '
        Me.tbbtnDark.ImageIndex = 1

        '
        'tbbtnITime
        '
        Me.tbbtnITime.ImageIndex = 2

        '
        'ilToolBar
        '
        Me.ilToolBar.ImageSize = New System.Drawing.Size(48, 16)
        Me.ilToolBar.Images.Clear()
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        '
        'TimerAltSerial
        '
        Me.TimerAltSerial.Interval = 30000
        '
        'MainForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.sbMain)
        Me.Controls.Add(Me.tcMain)
        Me.Controls.Add(Me.tlbrMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.menuMain
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.Text = "UniSpec-DC_NETCF"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tcMain.ResumeLayout(False)
        Me.tpScanBuffers.ResumeLayout(False)
        Me.tpScanGraphs.ResumeLayout(False)
        Me.gbxSgraphs.ResumeLayout(False)
        Me.tpIndexBuffers.ResumeLayout(False)
        Me.tpIndexGraphs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
End Namespace
