''' <summary>The program with buffer 0 (dark) and buffers 1 and 2 read from files, buffer 1 graphed.</summary>
Public Class ViewFixture
    Implements IDisposable

    Public Sub New()
        StartProgram()
        ' Read first, so it takes buffer 0, the dark buffer, with Ch B 10 and Ch A 20.
        ReadData(WriteSpu("vdark.spu", Function(i) 10, Function(i) 20))
        ' Buffer 1: Ch B rises as 1000 + 10 i against a flat Ch A of 4000.
        ReadData(WriteSpu("view1.spu", Function(i) 1000 + 10 * i, Function(i) 4000))
        ' Buffer 2: Ch B falls as 3000 - 5 i, with the same Ch A.
        ReadData(WriteSpu("view2.spu", Function(i) 3000 - 5 * i, Function(i) 4000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub
End Class

Public Class ViewTests
    Implements IClassFixture(Of ViewFixture)

    ''' <summary>
    ''' The fixture is taken only so that xUnit creates it once and shares it; the tests reach the
    ''' program through its globals.
    ''' </summary>
    Public Sub New(ByVal fixture As ViewFixture)
    End Sub

    ''' <summary>
    ''' Re-read on every call, so each check sees what the last dialog saved.
    ''' </summary>
    Private Shared Function Ini() As String
        Return File.ReadAllText(Path.Combine(AppDir, "Unispec.ini"))
    End Function

    ''' <summary>Setup > Indices...: the ratio 800/680 nm and the derivative at 700 nm.</summary>
    Private Shared Sub DefineRatioAndDerivative()
        ' Answered before the menu click that opens the dialog.
        Answer(Of IndexSetup)(Sub(d)
                                  d.tbNumerator.Text = "800"
                                  d.tbDenominator.Text = "680"
                                  d.tbDerivative.Text = "700"
                                  Click(d.btnOK)
                              End Sub)
        Run(Sub() gMainForm.miIndices.PerformClick())
    End Sub

    Private Shared Function Tab() As Integer
        Return Run(Function() gMainForm.tcMain.SelectedIndex)
    End Function

    <Fact>
    Public Sub ScanGraphViewsDrawAndTapPlacesCursor()
        Run(Sub()
                ' Row 1 is buffer 1; column 2 reads "No" when that buffer is not graphed, and only
                ' then is the toggle clicked.
                gMainForm.dgScanBuffers.CurrentCell = New DataGridCell(1, 0)
                If gMainForm.dgScanBuffers(1, 2).ToString() = "No" Then Click(gMainForm.btnToggleGraph)
                gMainForm.tcMain.SelectedIndex = 1
            End Sub)
        ' Each view is selected and painted in turn, with Ch2 last, so afterwards Ch1, reflectance
        ' and absorbance are all off.
        For Each view As RadioButton In {gMainForm.rbCh1, gMainForm.rbReflectance, gMainForm.rbAbsorbance, gMainForm.rbCh2}
            Run(Sub()
                    view.Checked = True
                    gMainForm.pbScanChart.Refresh()
                End Sub)
        Next
        Assert.False(Run(Function() gViewCh1))
        ' Both flags at 0 means neither reflectance nor absorbance is on, because a -1 in either
        ' would make the sum nonzero.
        Assert.Equal(0, Run(Function() CInt(gViewReflectanceOn) + CInt(gViewAbsorbanceOn)))
        ' A tap on the chart sets the cursor: gMarkerActive becomes -1 (True) and the shown
        ' spectrum's own marker flag is set.
        Run(Sub() Tap(gMainForm.pbScanChart, 300, 100))
        Assert.Equal(-1, Run(Function() CInt(gMarkerActive)))
        Assert.True(Run(Function() CBool(Spectra(gnMainViewSpectraNumber).MarkerActive)))
        ' Erase Cursor clears it again, and no message about the cursor is expected.
        Run(Sub() gMainForm.miViewEraseCursor.PerformClick())
        Assert.Equal(0, Run(Function() CInt(gMarkerActive)))
        Assert.DoesNotContain("cursor", SeenText())
    End Sub

    <Fact>
    Public Sub IndexSetupSavesDefinitionsAndIndexTabsUseThem()
        DefineRatioAndDerivative()
        ' OK writes the definitions to the ini at once.
        Assert.Contains("Ratio Numerator=800", Ini())
        Assert.Equal(800.0F, Run(Function() CSng(gIndexVal.RatioNumerator)))
        ' Tab 2, Index Buffers, builds the index table: at least two rows, with view1.spu in
        ' column 2 of row 0.
        Run(Sub() gMainForm.tcMain.SelectedIndex = 2)
        Dim rows As Integer = Run(Function() gKineticsData.myDTbl.Rows.Count)
        Assert.True(rows >= 2, "index rows: " & rows)
        Assert.Equal("view1.spu", Run(Function() gKineticsData.myDTbl.Rows(0)(2).ToString()))
        Run(Sub()
                ' Tab 3 with the ratio shown: painting it and tapping the chart set the cursor
                ' here too.
                gMainForm.tcMain.SelectedIndex = 3
                gMainForm.ckbxRatio.Checked = True
                gMainForm.pbKineticsChart.Refresh()
                Tap(gMainForm.pbKineticsChart, 200, 100)
            End Sub)
        Assert.Equal(-1, Run(Function() CInt(gMarkerActive)))
        Run(Sub() gMainForm.tcMain.SelectedIndex = 2)
        Answer(Of IndexSetup)(Sub(d) Click(d.btnCancel))
        ' The Setup button on the index tab opens IndexSetup, which must be the last text seen;
        ' Cancel keeps the definitions.
        Run(Sub() Click(gMainForm.btnIndexSetup))
        Assert.Contains("IndexSetup", SeenText().Split(ChrW(10)).Last())
    End Sub

    <Fact>
    Public Sub SaveIndicesAppendsTheDefinedIndexFiles()
        Dim data As String = Run(Function() gstrDefaultDataPath)
        ' Deleted first, so the contents checked below come from this save.
        For Each name As String In {"Ratio.dat", "NormDiff.dat", "Experimental.dat", "Derivative.dat", "Integral.dat", "Average.dat"}
            File.Delete(Path.Combine(data, name))
        Next
        DefineRatioAndDerivative()
        ' The Index Buffers tab builds the index table that the files are written from.
        Run(Sub() gMainForm.tcMain.SelectedIndex = 2)
        ' A plain form answered with Yes, registered before the save that shows it.
        Answer(Of Form)(Sub(f) f.DialogResult = DialogResult.Yes)
        Run(Sub() gMainForm.miFileSaveIndices.PerformClick())
        ' SeenText is passed as the failure message, so a failing run shows what appeared instead.
        Assert.True(SeenText().Contains("All index DAT files saved to"), SeenText())
        ' Each defined index has its file: here the ratio and the derivative.
        For Each name As String In {"Ratio.dat", "Derivative.dat"}
            ' Each file names the buffer file its index row came from.
            Assert.Contains("view1.spu", File.ReadAllText(Path.Combine(data, name)))
        Next
    End Sub

    <Fact>
    Public Sub SystemParametersChangeWavelengthsAndAreSaved()
        Answer(Of SysParamDlg)(Sub(d)
                                   ' Sets coefficient A to 350, picks the first COM port in the
                                   ' list and turns bin interpolation on.
                                   d.tbCoefA.Text = "350"
                                   d.cbxComPort.SelectedIndex = 0
                                   d.ckbxBinInterp.Checked = True
                                   Click(d.btnSysParamOK)
                               End Sub)
        Run(Sub() gMainForm.miSystemParameters.PerformClick())
        Assert.Equal(350.0, Run(Function() gCoeffA), 3)
        ' The first Ch A wavelength follows the new A and is expected between 350 and 354.
        Assert.InRange(Run(Function() gChAWaves(0)), 350.0F, 354.0F)
        ' List index 0 is port 1, saved as Serialport=1.
        Assert.Equal(1S, Run(Function() gnPort))
        ' Any nonzero value counts as on.
        Assert.NotEqual(0, Run(Function() CInt(gBinInterpolate)))
        Assert.Contains("Cal Coeff A=350", Ini())
        Assert.Contains("Serialport=1", Ini())
    End Sub

    <Fact>
    Public Sub ScanPreferencesKeepEveryFieldAndBrowseSetsDataFolder()
        ' Created beforehand so the file chosen below lies in an existing folder.
        Dim folder As String = Path.Combine(AppDir, "PREFDATA")
        Directory.CreateDirectory(folder)
        Answer(Of PrefsDlg)(Sub(d)
                                d.tbxFilePrefix.Text = "abc"
                                d.udFileIndex.Value = 42
                                d.cbxStoreScan.Checked = True
                                d.udAutoScanInterval.Value = 5
                                ' Browse opens a file dialog, answered below with run.spu in
                                ' PREFDATA, and that file's folder becomes the data path.
                                Click(d.btnDefaultDataDirectory)
                                Click(d.btnPrefsOK)
                            End Sub)
        ' Registered before the menu click, as the dialog answer above is.
        AnswerFile(Path.Combine(folder, "run.spu"))
        Run(Sub() gMainForm.miPreferences.PerformClick())
        Assert.Equal("abc", Run(Function() gAutoSaveNamePrefix))
        Assert.Equal(42S, Run(Function() gAutoSaveIndex))
        ' Store Scan checked turns auto save on (-1).
        Assert.Equal(-1, Run(Function() CInt(gAutoSaveOn)))
        Assert.Equal(5.0F, Run(Function() gAutoScanDelay))
        Assert.Equal(folder, Run(Function() gstrDefaultDataPath))
        Assert.Contains("Auto Save Name=abc", Ini())
        ' No initialization message is expected from changing these preferences.
        Assert.DoesNotContain("initialization", SeenText())
    End Sub

    <Fact>
    Public Sub ViewMenuAndNumberKeysSwitchTabsAndRun()
        ' Each View menu item selects its tab: Index Graphs 3, Scan Graphs 1, Index Buffers 2,
        ' Scan Buffers 0.
        Run(Sub() gMainForm.miViewIndexGraphs.PerformClick())
        Assert.Equal(3, Tab())
        Run(Sub() gMainForm.miViewScanGraphs.PerformClick())
        Assert.Equal(1, Tab())
        Run(Sub() gMainForm.miViewIndexBuffers.PerformClick())
        Assert.Equal(2, Tab())
        Run(Sub() gMainForm.miViewScanBuffers.PerformClick())
        Assert.Equal(0, Tab())
        For Each k As Char In "5674"
            Run(Sub() Key(gMainForm, k))
            ' Keys 4 to 7 select tabs 0 to 3, the tab being the character code of k minus that of
            ' "4"; for example, "6" gives 2.
            Assert.Equal(AscW(k) - AscW("4"c), Tab())
        Next
        Answer(Of PrefsDlg)(Sub(d) Click(d.btnPrefsCancel))
        ' Key 1 opens the preferences dialog, which is answered with Cancel.
        Run(Sub() Key(gMainForm, "1"c))
        Assert.Contains("PrefsDlg", SeenText())
        Run(Sub()
                ' The grid needs the focus so that key 8 reaches it rather than the form.
                gMainForm.Activate()
                gMainForm.dgScanBuffers.Focus()
                gMainForm.dgScanBuffers.CurrentCell = New DataGridCell(1, 0)
            End Sub)
        Dim before As String = Run(Function() gMainForm.dgScanBuffers(1, 2).ToString())
        ' Key 8 on the grid flips the graphed column of buffer 1.
        Run(Sub() Key(gMainForm.dgScanBuffers, "8"c))
        Assert.NotEqual(before, Run(Function() gMainForm.dgScanBuffers(1, 2).ToString()))
        ' Key 8 moved on to buffer 2; the next key goes to what has the focus now, not into a cell.
        Run(Sub() Key(FocusedControl(gMainForm), "5"c))
        Assert.Equal(1, Tab())
    End Sub

    ''' <summary>
    ''' Depth-first search of the control tree for the focused control; returns Nothing when no
    ''' control has the focus.
    ''' </summary>
    Private Shared Function FocusedControl(ByVal parent As Control) As Control
        For Each c As Control In parent.Controls
            If c.Focused Then Return c
            Dim inner As Control = FocusedControl(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub BacklightTogglesCheckAndRegistrySettings()
        Dim key As Microsoft.Win32.RegistryKey
        ' The first click turns the backlight off and unchecks the item.
        Run(Sub() gMainForm.miBacklight.PerformClick())
        Assert.False(Run(Function() gMainForm.miBacklight.Checked))
        Assert.False(Bitsy.BackLightOn)
        ' Off means UseExt 0, with ACTimeout removed and its value kept as OldACTimeout.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Backlight")
        Assert.Equal(0, CInt(key.GetValue("UseExt")))
        Assert.Null(key.GetValue("ACTimeout"))
        Assert.NotNull(key.GetValue("OldACTimeout"))
        key.Close()
        ' The second click turns it on again: UseExt is 1 and ACTimeout is back.
        Run(Sub() gMainForm.miBacklight.PerformClick())
        Assert.True(Run(Function() gMainForm.miBacklight.Checked))
        Assert.True(Bitsy.BackLightOn)
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Backlight")
        Assert.Equal(1, CInt(key.GetValue("UseExt")))
        Assert.NotNull(key.GetValue("ACTimeout"))
        key.Close()
    End Sub

    <Fact>
    Public Sub HelpContentsStartsViewerOnHelpPageAndAboutShowsVersion()
        Dim viewer As String = Path.Combine(AppDir, "viewer.sh")
        Dim shown As String = Path.Combine(AppDir, "viewer.out")
        File.Delete(shown)
        ' A shell script that writes its first argument to viewer.out, so the page the program
        ' opens can be read back.
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$1"" > '" & shown & "'" & vbLf)
        Diagnostics.Process.Start("chmod", "+x " & viewer).WaitForExit()
        ' The program starts the viewer named by this variable.
        Environment.SetEnvironmentVariable("UNISPEC_HELP_VIEWER", viewer)
        Run(Sub() gMainForm.miHelpContents.PerformClick())
        ' The viewer runs in its own process, so the test waits until it has written the page.
        WaitUntil(Function() File.Exists(shown) AndAlso File.ReadAllText(shown).Trim() <> "")
        Dim page As String = File.ReadAllText(shown).Trim()
        ' The help page is UsDcHelp.htm in the program folder, and it covers Scan Preferences.
        Assert.Equal(Path.Combine(AppDir, "UsDcHelp.htm"), page)
        Assert.Contains("Scan Preferences", File.ReadAllText(page))
        Dim version As String = Nothing
        ' Answered before the About click; the handler keeps the version label and closes the
        ' form.
        Answer(Of Aboutform)(Sub(a)
                                 version = a.lblAppVersion.Text
                                 a.Close()
                             End Sub)
        Run(Sub() gMainForm.miHelpAbout.PerformClick())
        Assert.Equal("1.6", version)
    End Sub
End Class
