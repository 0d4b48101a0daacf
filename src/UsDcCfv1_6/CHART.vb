Imports System.IO
Namespace UsDcCfv1_6
''' <summary>
''' Draws the scan chart through shared globals. DrawGrid sets grid bounds and gGridHeight,
''' Autoscale sets the scale, CalcDraw fills ValY, and DrawDataOnChart draws from it. ShowSpectra
''' and ShowIndices call them in that order.
''' </summary>
Module CHART

#Region "Constants"

	''' <summary>
	''' Fractions of pbScanChart's size; 1.0 and 0.0 make the chart fill the whole picture box.
	''' </summary>
	Private Const ChartWidthPct As Single = 1.0
	Private Const ChartHeightPct As Single = 1.0
	Private Const ChartXPosPct As Single = 0.0
	Private Const ChartYPosPct As Single = 0.0

#End Region
    ''' <summary>
    ''' ChartXPos and ChartYPos are also WriteNumber's text origin, so they change while LabelYAxis
    ''' runs.
    ''' </summary>
    Dim ChartXPos As Short
    Dim ChartYPos As Short
    Dim ChartWidth As Short
    Dim ChartHeight As Short
    Dim EightyPctPos As Short
    Dim SixtyPctPos As Short
    Dim FourtyPctPos As Short
    Dim TwentyPctPos As Short
    ''' <summary>
    ''' Autoscale a graph in the chart
    ''' </summary>
    ''' <param name="aGraphicContext">Chart graphics to draw on</param>
    ''' <param name="aSPCNum">spectrum buffer id</param>
    ''' <remarks></remarks>
	Public Sub Autoscale(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short)
		' Sets GridMinY, GridMaxY, YScaleFactor, MinY and MaxY for one buffer, plus the shared
		' gGridWidth, gLowerEle and gUpperEle. It needs the grid bounds and gGridHeight from
		' DrawGrid. Only buffers below 8 use the zoom window.
		Dim NumPointsAdjust As Short
		Dim DeltaQ As Single
		Dim MinYSv As Single
		Dim MaxYSv As Single
        Dim LoopIndex As Short
        Dim MaxEle, MinEle As Short
        Dim RightWL, LeftWL As Single
        Dim CheckVal As Single
        Dim tval, rval As Single
        Dim FlatLine As Boolean
		Try

            'WE INCLUDE BOTH ENDS
            'Use global zoomon to indicate that this is a zoom request
            'And spectra type is sample or reference
            If zoomon And aSPCNum < 8 Then
                RightWL = gHighWavelength : LeftWL = gLowWavelength
            Else
                LeftWL = Spectra(aSPCNum).MinX : RightWL = 0
            End If

            ' gGridWidth is set even when the buffer is too short to draw.
            gGridWidth = CInt(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)

            'Dont try to graph nothing
            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            If RightWL = 0 Then
                ' With RightWL 0 the upper limit is the wavelength at element NumPoints - 9, so
                ' the last 8 elements never take part in autoscaling. With 256 points the last
                ' element scaled is 247.
                RightWL = WaveArray(aSPCNum, (Spectra(aSPCNum).NumPoints - 8 - 1))
            End If
            'Delta X
            DeltaQ = RightWL - LeftWL
            'Chk for divide by zero
            If DeltaQ = 0.0 Then DeltaQ = 10.0

            'lowerele was used for sample diameter but otherwise zeroed
            'LowerEle initialization
            If WaveArray(aSPCNum, 0) <> LeftWL Then
                ' First guess at the start element assumes evenly spaced, ascending wavelengths.
                ' For 400 to 1100 over 256 points with LeftWL 750, (350 / 700) * 256 = 128. The
                ' loop below then walks forward to the first element at or above LeftWL.
                gLowerEle = CInt((LeftWL - WaveArray(aSPCNum, 0)) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints)
                If gLowerEle < 0 Then gLowerEle = 0
                ' If the guess lands past LeftWL the search restarts from element 1, so element 0
                ' is never picked on this path.
                If WaveArray(aSPCNum, gLowerEle) > LeftWL Then gLowerEle = 1
                While WaveArray(aSPCNum, gLowerEle) < LeftWL
                    gLowerEle = gLowerEle + 1
                End While
            Else
                gLowerEle = 0
            End If

            'WE INCLUDE BOTH ENDS
            If WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) <> RightWL Then
                gUpperEle = CInt((WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) - RightWL) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints)
                If WaveArray(aSPCNum, gUpperEle) > RightWL Then gUpperEle = gLowerEle
                'Find a wave number <= RightVal wl
                While WaveArray(aSPCNum, gUpperEle) < (RightWL - 0.4)
                    gUpperEle = gUpperEle + 1
                End While
            Else
                gUpperEle = Spectra(aSPCNum).NumPoints - 9
            End If

            NumPointsAdjust = gUpperEle - gLowerEle
            'Handle window properly when picking min and max y. Test for zero
            If DeltaQ > 100000.0! Then DeltaQ = 100000.0!

            If Spectra(aSPCNum).NumPoints = 0 Then Exit Sub

            MinEle = 0 : MaxEle = 0

            ' Note Entire flow of this section makes it very brittle. be very careful when modifying
            If gViewReflectanceOn And aSPCNum <= 7 And Not Spectra(aSPCNum).ReflectanceOff Then
                If Not gViewAbsorbanceOn Then
                    'REFLECTANCE LINEAR ------------------------
                    If RefArray(aSPCNum, gLowerEle) <> 0 Then
                        ' Min and max both start from the first element. A zero reference counts
                        ' as ratio 1.
                        tval = DataArray(aSPCNum, gLowerEle) / RefArray(aSPCNum, gLowerEle)
                        rval = DataArray(aSPCNum, gLowerEle) / RefArray(aSPCNum, gLowerEle)
                    Else
                        tval = 1.0
                        rval = 1.0
                    End If
                    For LoopIndex = gLowerEle To gUpperEle
                        If RefArray(aSPCNum, LoopIndex) <> 0 Then CheckVal = DataArray(aSPCNum, LoopIndex) / RefArray(aSPCNum, LoopIndex) Else CheckVal = 1
                        If CheckVal > rval Then
                            rval = CheckVal : MaxEle = LoopIndex
                        ElseIf CheckVal < tval Then
                            tval = CheckVal : MinEle = LoopIndex
                        End If
                    Next LoopIndex
                Else
                    'ABORBANCE -------------------------------
                    ' prevent divide by zero and log of zero
                    If DataArray(aSPCNum, gLowerEle) <> 0 Then
                        ' Absorbance is the base-10 log of Ref/Data, so a ratio of 10 gives 1.
                        ' CalcDraw uses the same formula, and the two must stay equal.
                        tval = RefArray(aSPCNum, gLowerEle) / DataArray(aSPCNum, gLowerEle)
                        rval = RefArray(aSPCNum, gLowerEle) / DataArray(aSPCNum, gLowerEle)
                        If tval > 0.0 Then tval = Math.Log10(tval)
                        If rval > 0.0 Then rval = Math.Log10(rval)
                    Else
                        tval = 0.0
                        rval = 0.0
                    End If

                    For LoopIndex = gLowerEle To gUpperEle
                        If DataArray(aSPCNum, LoopIndex) <> 0 Then
                            CheckVal = RefArray(aSPCNum, LoopIndex) / DataArray(aSPCNum, LoopIndex)
                            If CheckVal > 0.0 Then CheckVal = Math.Log10(CheckVal) Else CheckVal = 0.0
                        Else
                            CheckVal = 0.0
                        End If
                        If CheckVal > rval Then
                            rval = CheckVal : MaxEle = LoopIndex
                        ElseIf CheckVal < tval Then
                            tval = CheckVal : MinEle = LoopIndex
                        End If
                    Next LoopIndex
                End If
            ElseIf aSPCNum < 8 Then
                ' gViewCh1 selects RefArray, which DrawGrid labels channel A. Otherwise DataArray
                ' is used, labelled channel B.
                If gViewCh1 Then
                    ' preference is B1 (gViewCh1 is set)
                    tval = RefArray(aSPCNum, gLowerEle)
                    rval = RefArray(aSPCNum, gLowerEle)
                    For LoopIndex = gLowerEle To gUpperEle
                        If RefArray(aSPCNum, LoopIndex) > rval Then
                            rval = RefArray(aSPCNum, LoopIndex) : MaxEle = LoopIndex
                        ElseIf RefArray(aSPCNum, LoopIndex) < tval Then
                            tval = RefArray(aSPCNum, LoopIndex) : MinEle = LoopIndex
                        End If
                    Next LoopIndex
                Else
                    tval = DataArray(aSPCNum, gLowerEle)
                    rval = DataArray(aSPCNum, gLowerEle)
                    For LoopIndex = gLowerEle To gUpperEle
                        If DataArray(aSPCNum, LoopIndex) > rval Then
                            rval = DataArray(aSPCNum, LoopIndex) : MaxEle = LoopIndex
                        ElseIf DataArray(aSPCNum, LoopIndex) < tval Then
                            tval = DataArray(aSPCNum, LoopIndex) : MinEle = LoopIndex
                        End If
                    Next LoopIndex
                End If
            End If

            MinYSv = tval : MaxYSv = rval

            'To get a grid to show up that is blank when displaying a flat line
            If MaxYSv <= MinYSv + 0.00005 Then
                ' this works out to be < 4 pix on this grid
                Select Case MaxYSv

                    Case Is >= 10.0
                        MaxYSv += 0.05
                    Case Is >= 1.0
                        MaxYSv += 0.005

                    Case Is >= 0.1
                        MaxYSv += 0.0005
                    Case Is >= 0.01
                        If MaxYSv <= MinYSv + 0.000005 Then MaxYSv += 0.00005
                    Case Is = 0.0
                        If MinYSv = 0.0 Then MaxYSv = 0.0001

                End Select

            End If

            If MinYSv = 0.0 And MaxYSv = 0.0 Then FlatLine = True

            'Set Scale
            If Not gAutoScaleOnArray(FormFromSPCNum(aSPCNum)) Then
                ' Manual limits replace only the grid range. MinY and MaxY below still hold the
                ' data extremes found above.
                MinYSv = gManScaleMinYArray(FormFromSPCNum(aSPCNum))
                MaxYSv = gManScaleMaxYArray(FormFromSPCNum(aSPCNum))
            End If
            If MaxYSv <> MinYSv Then
                ' YScaleFactor is pixels per Y unit. gGridHeight 200 over a range of 0 to 0.5
                ' gives 400.
                Spectra(aSPCNum).YScaleFactor = gGridHeight / (MaxYSv - MinYSv)
            Else
                ' Equal limits would divide by zero, so a tiny factor is used and every point
                ' plots at nearly the same row.
                Spectra(aSPCNum).YScaleFactor = 0.0001
            End If

            'NOTE: Don't confuse left grid position with grid min y.
            Spectra(aSPCNum).MinY = tval : Spectra(aSPCNum).MaxY = rval
            Spectra(aSPCNum).GridMinY = MinYSv : Spectra(aSPCNum).GridMaxY = MaxYSv

		Catch ex As Exception
			' Wrapping keeps the method name in Message and the original error as InnerException.
			Throw New System.Exception("AutoScale", ex)
		End Try
	End Sub
    ''' <summary>
    ''' Draw a spectra on the chart
    ''' </summary>
    ''' <param name="aGraphicContext">Chart graphics to draw on</param>
    ''' <param name="aSPCNum">spectrum buffer id</param>
    ''' <remarks></remarks>
	Public Sub CalcDraw(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short)

        Dim ChartX As Short
        Dim Ychan As Single
		Dim TmpY2 As Double
		Dim CY0 As Single
		Try


            ' CY0 is the pixel row of Y = 0, and a value v plots at CY0 - v * YScaleFactor. With
            ' LowerGridPos 250, GridMinY 0.2 and a factor of 400, CY0 is 330, so 0.2 lands on the
            ' bottom edge at 250 and 0.7 at row 50.
            CY0 = Spectra(aSPCNum).LowerGridPos + Spectra(aSPCNum).GridMinY * Spectra(aSPCNum).YScaleFactor

            ' The branch tests and formulas here have to match those in Autoscale, or the plotted
            ' values are not the ones the scale was computed from. -1 is the numeric value of
            ' True.
            If gViewReflectanceOn = -1 And aSPCNum <= 7 And Not Spectra(aSPCNum).ReflectanceOff Then
                ' Every point is converted, not only the autoscaled window. Points outside it land
                ' off the grid or are pinned.
                For ChartX = 0 To Spectra(aSPCNum).NumPoints - 1

                    If Not gViewAbsorbanceOn Then
                        If RefArray(aSPCNum, ChartX) <> 0 Then Ychan = DataArray(aSPCNum, ChartX) / RefArray(aSPCNum, ChartX) Else Ychan = 1.0
                    Else
                        If DataArray(aSPCNum, ChartX) <> 0 Then
                            Ychan = RefArray(aSPCNum, ChartX) / DataArray(aSPCNum, ChartX)
                            If Ychan > 0.0 Then Ychan = Math.Log10(Ychan) Else Ychan = 0.0
                        Else
                            Ychan = 0.0
                        End If
                    End If

                    TmpY2 = CY0 - Ychan * Spectra(aSPCNum).YScaleFactor
                    'PREVENT overflow
                    If Math.Abs(TmpY2) < 30000.0 Then
                        ValY(ChartX) = CInt(TmpY2)
                    ElseIf TmpY2 > 0 Then
                        ValY(ChartX) = 30000
                    Else
                        ValY(ChartX) = -30000
                    End If
                Next ChartX
            Else
                For ChartX = 0 To Spectra(aSPCNum).NumPoints - 1

                    If gViewCh1 Then
                        ' preference is B1 (gViewCh1 is set)
                        TmpY2 = CY0 - RefArray(aSPCNum, ChartX) * Spectra(aSPCNum).YScaleFactor
                    Else
                        TmpY2 = CY0 - DataArray(aSPCNum, ChartX) * Spectra(aSPCNum).YScaleFactor
                    End If

                    'PREVENT overflow
                    If Math.Abs(TmpY2) < 30000.0 Then
                        ValY(ChartX) = CInt(TmpY2)
                    ElseIf TmpY2 > 0 Then
                        ValY(ChartX) = 30000
                    Else
                        ValY(ChartX) = -30000
                    End If
                Next ChartX
            End If
		Catch ex As Exception
			Throw New System.Exception("CalcDraw", ex)
		End Try
	End Sub
    ''' <summary>
    ''' Draw data on chart
    ''' </summary>
    ''' <param name="aGraphicContext"></param>
    ''' <param name="aSPCNum"></param>
    ''' <remarks>Draw spectra data on chart</remarks>
    Public Sub DrawDataOnChart(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short)
        Dim NumPointsAdjust As Short
        Dim ChartX As Short
        Dim LeftGrdPos As Short
        Dim WaValPerEl As Single
        Dim LeftVal, RightVal As Single
        Dim nvPen As Pen = New Pen(Color.Black)

        Try
            If Spectra(aSPCNum).NumPoints <= 0 Then Exit Sub

            'WE INCLUDE BOTH ENDS
            'Use global zoomon to indicate that this is a zoom request
            'And spectra type is sample or reference

            If zoomon And aSPCNum < 8 Then
                RightVal = gHighWavelength : LeftVal = gLowWavelength
            Else
                LeftVal = Spectra(aSPCNum).MinX : RightVal = Spectra(aSPCNum).MaxX
            End If

            LeftGrdPos = Spectra(aSPCNum).LeftGridPos

            ' Both searches assume WaveArray ascends. gStartElement becomes the first element at
            ' or above LeftVal, and gEndElement the last at or below RightVal.
            gStartElement = 0
            'changed the min.wave to zeroth element of graph
            While WaveArray(aSPCNum, gStartElement) < LeftVal
                gStartElement = gStartElement + 1
            End While

            gEndElement = Spectra(aSPCNum).NumPoints - 1
            While RightVal < WaveArray(aSPCNum, gEndElement)
                gEndElement = gEndElement - 1
            End While

            NumPointsAdjust = gEndElement - gStartElement
            If NumPointsAdjust = 0 Then NumPointsAdjust = 1 ' prevent div by 0 in next line

            ' A 500-pixel grid over 250 elements gives 2 pixels per element.
            gPixPerElement = CDbl(gGridWidth / NumPointsAdjust)
            WaValPerEl = gStartElement * gPixPerElement

            ' Shifts the origin so gStartElement lands on the left grid edge. Start 20, 2 pixels
            ' per element and LeftGrdPos 60 give an offset of 20, so element 20 draws at x = 60.
            gLeftGridPosMinusOffset = LeftGrdPos - WaValPerEl

            nvPen.Color = SelectColorBySPC(aSPCNum)

            'WE INCLUDE BOTH ENDS
            If gEndElement > 247 Then gEndElement = 247

            ' gEndElement is capped at 247, so segments run from gStartElement to the window end
            ' found above, or to element 247 if that comes first. ValY must hold entries up to
            ' gEndElement, filled by CalcDraw beforehand.
            For ChartX = gStartElement To gEndElement - 1
                aGraphicContext.DrawLine(nvPen, CInt(ChartX * gPixPerElement + gLeftGridPosMinusOffset), ValY(ChartX), CInt((ChartX + 1) * gPixPerElement + gLeftGridPosMinusOffset), ValY(ChartX + 1))
            Next ChartX

        Catch ex As Exception
            ' Logs the element reached and ValY's length before rethrowing, which shows whether an
            ' index ran past the array.
            DebugLogWriteLine("DrawDataOnChart: j=" & ChartX & " ValY siz=" & ValY.GetLength(0) & " SPC=" & aSPCNum, ETrace.eBreif)
            Throw New System.Exception("DrawDataOnChart", ex)
        Finally
            If Not IsNothing(nvPen) Then nvPen.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Draws grid outline and annotatations for chart
    ''' </summary>
    ''' <param name="aGraphicContext"></param>
    ''' <param name="aSPCNum"></param>
    ''' <remarks>Draws grid outline and annotatations for chart</remarks>
    Public Sub DrawGrid(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short)
        Dim ScansAL As ArrayList = gScanData.GetScansAL()
        Dim PenCol As Pen = New Pen(Color.Blue)
        Dim plrush As Brush = New SolidBrush(Color.Black)
        Dim PBlue As Brush = Nothing
        Dim font As Font = New Font("Arial", 11, FontStyle.Regular)
        Dim StdGridWidth As Short

        Try

            ' Recomputed on every call because LabelYAxis overwrites ChartXPos and ChartYPos to
            ' place its text.
            ChartXPos = ChartXPosPct * gMainForm.pbScanChart.Width
            ChartYPos = ChartYPosPct * gMainForm.pbScanChart.Height
            ChartWidth = ChartWidthPct * gMainForm.pbScanChart.Width
            ChartHeight = ChartHeightPct * gMainForm.pbScanChart.Height
            'This is the standard image size used for the poster
            'If only one scan we make the gridheight smaller than normal prevent huge scale factors
            If ChartHeight * 2.75 < ChartWidth Then
                StdGridWidth = ChartHeight * 2.75
            Else
                StdGridWidth = ChartWidth
            End If

            Dim TextHeight As Short
            Dim lgp As Short
            Dim rgp As Short
            Dim tgp As Short
            Dim bgp As Short
            Dim LoopIndex As Short
            Dim i As Integer
            Dim j As Integer
            Dim IDText As String
            Dim ScanItem As ScansData.ScanObject

            ' Create the top left corner for the first spc
            TextHeight = aGraphicContext.MeasureString("0", font).Height
            ' The left margin is the width of the widest Y label text, so labels fit left of the
            ' grid.
            lgp = ChartXPos + aGraphicContext.MeasureString(" -0.000E+00", font).Width 'make room for left y axis
            rgp = ChartXPos + ChartWidth - (aGraphicContext.MeasureString("000", font).Width)
            tgp = ChartYPos + TextHeight

            'Create the bottom right corner for all spc's
            'make room for 3 lines of text at the bottom of the chart
            bgp = ChartYPos + ChartHeight - (3 * TextHeight)

            ' Every buffer gets the same grid rectangle, so later code may read bounds from any
            ' buffer. The index view reads buffers 11 to 19, which must lie below gMaxNumSpectra
            ' to be set here.
            For LoopIndex = 0 To gMaxNumSpectra - 1
                Spectra(LoopIndex).LeftGridPos = lgp
                Spectra(LoopIndex).RightGridPos = rgp
                Spectra(LoopIndex).UpperGridPos = tgp
                Spectra(LoopIndex).LowerGridPos = bgp
            Next LoopIndex

            ' gGridHeight is shared by Autoscale, AutoscaleIndex and ShowSpectra, so DrawGrid must
            ' run before them.
            gGridHeight = Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos

            'percent lines
            EightyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * (1 - 0.8!))
            SixtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * (1 - 0.6!))
            FourtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * (1 - 0.4!))
            TwentyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * (1 - 0.2!))

            i = lgp
            j = ChartYPos
            ' Header and legends are drawn only for buffers 0 to 7. Passing 11 gives a bare grid.
            If aSPCNum < 8 Then
                If Not processing Then
                    If gViewReflectanceOn Then
                        If gViewAbsorbanceOn Then

                            If gDarkCorrectionOn Then aGraphicContext.DrawString("Absorbance (DC on)", font, plrush, i, j) _
                            Else aGraphicContext.DrawString("Absorbance (DC off)", font, plrush, i, j)
                        Else

                            If gDarkCorrectionOn Then aGraphicContext.DrawString("Refl/Transm. (DC on)", font, plrush, i, j) _
                            Else aGraphicContext.DrawString("Refl/Transm. (DC off)", font, plrush, i, j)
                        End If
                    Else
                        If gDarkCorrectionOn Then
                            If gViewCh1 Then
                                aGraphicContext.DrawString("CH A (DC on)", font, plrush, i, j)
                            Else
                                aGraphicContext.DrawString("CH B (DC on)", font, plrush, i, j)
                            End If
                        Else
                            If gViewCh1 Then
                                aGraphicContext.DrawString("CH A (DC off)", font, plrush, i, j)
                            Else
                                aGraphicContext.DrawString("CH B (DC off)", font, plrush, i, j)
                            End If
                        End If
                    End If
                Else
                    Dim stronum As String

                    Select Case (Spectra(2).SpectraType)
                        Case 1
                            stronum = "(Reflectance)"
                        Case 2
                            stronum = "(Raw Data)"
                        Case Else
                            stronum = "(Reference)"
                    End Select

                    ' Codes 1 to 7 name the operation; any other value draws no header.
                    Select Case gMathOp

                        Case 1
                            aGraphicContext.DrawString("ADD " & stronum, font, plrush, i, j)
                        Case 2
                            aGraphicContext.DrawString("SUBTRACT " & stronum, font, plrush, i, j)
                        Case 3
                            aGraphicContext.DrawString("MULTIPLY " & stronum, font, plrush, i, j)
                        Case 4
                            aGraphicContext.DrawString("DIVIDE " & stronum, font, plrush, i, j)
                        Case 5
                            aGraphicContext.DrawString("TRANSFORM " & stronum, font, plrush, i, j)
                        Case 7
                            aGraphicContext.DrawString("AVERAGE (" & gFilesToAverage & ")", font, plrush, i, j)
                        Case 6
                            aGraphicContext.DrawString("DERIVATIVE (" & gDerivnumber & ")", font, plrush, i, j)
                    End Select
                End If

                'BOTTOM
                j = (ChartYPos + ChartHeight) - (TextHeight * 2)
                i = ChartXPos + 10

                If Not processing Then
                    'First line: up to four graphed buffers
                    For LoopIndex = 0 To gGraphedBuffersArrayList.Count - 1
                        IDText = "ID:" & gGraphedBuffersArrayList(LoopIndex).ToString()
                        ' Entries of gGraphedBuffersArrayList are indexes into ScansAL.
                        ScanItem = CType(ScansAL(CInt(gGraphedBuffersArrayList(LoopIndex))), ScansData.ScanObject)
                        If ScanItem.mypFileName <> "" Then
                            IDText = IDText & ", " & Path.GetFileName(ScanItem.mypFileName)
                        Else
                            ' Without a file name, the last 11 characters of mypDate identify the
                            ' scan. Right returns the whole string when it is shorter.
                            IDText = IDText & ", " & Right(ScanItem.mypDate, 11) & "  "
                        End If
                        PBlue = New SolidBrush(SelectColorBySPC(LoopIndex))
                        aGraphicContext.DrawString(IDText, font, PBlue, i, j)
                        PBlue.Dispose()
                        If LoopIndex >= 3 Then Exit For
                        i = i + (aGraphicContext.MeasureString(IDText, font).Width + 5)
                    Next LoopIndex

                    'Second line: the remaining graphed buffers
                    j = (ChartYPos + ChartHeight) - (TextHeight * 1)
                    i = ChartXPos + 10
                    For LoopIndex = 4 To gGraphedBuffersArrayList.Count - 1
                        IDText = "ID:" & gGraphedBuffersArrayList(LoopIndex).ToString()
                        ScanItem = CType(ScansAL(CInt(gGraphedBuffersArrayList(LoopIndex))), ScansData.ScanObject)
                        If ScanItem.mypFileName <> "" Then
                            IDText = IDText & ", " & Path.GetFileName(ScanItem.mypFileName)
                        Else
                            IDText = IDText & ", " & Right(ScanItem.mypDate, 11) & "  "
                        End If
                        PBlue = New SolidBrush(SelectColorBySPC(LoopIndex))
                        aGraphicContext.DrawString(IDText, font, PBlue, i, j)
                        PBlue.Dispose()
                        i = i + (aGraphicContext.MeasureString(IDText, font).Width + 5)
                    Next LoopIndex
                Else
                    Select Case gMathOp
                        Case 7
                            If gShowStdError Then
                                IDText = "Plus std. deviation"
                                PBlue = New SolidBrush(SelectColorBySPC(0))
                                aGraphicContext.DrawString(IDText, font, PBlue, i, j)
                                PBlue.Dispose()
                                j = j + TextHeight
                                IDText = "Averaged value"
                                PBlue = New SolidBrush(SelectColorBySPC(2))
                                aGraphicContext.DrawString(IDText, font, PBlue, i, j)
                                PBlue.Dispose()
                                j = j + TextHeight
                                IDText = "Minus std. deviation"
                                PBlue = New SolidBrush(SelectColorBySPC(1))
                                aGraphicContext.DrawString(IDText, font, PBlue, i, j)
                                PBlue.Dispose()
                            End If
                        ' The derivative view has no bottom legend.
                        Case 6
                        Case Else
                            IDText = gBiMathNameArray(0)
                            IDText = IDText & " " & gBiMathNameArray(1)
                            IDText = IDText.TrimEnd(","c, " "c)
                            aGraphicContext.DrawString(IDText, font, plrush, i, j)
                    End Select
                End If
            End If

            'Bottom Grid
            aGraphicContext.DrawRectangle(PenCol, lgp, tgp, (rgp - lgp), (bgp - tgp))
            'Draw Percent lines at 80,60,40,20 percent points.  Scale will go from BIG at top to small at bottom.

            PenCol.Color = Color.Blue


            aGraphicContext.DrawLine(PenCol, Spectra(aSPCNum).LeftGridPos, EightyPctPos, Spectra(aSPCNum).RightGridPos, EightyPctPos)
            aGraphicContext.DrawLine(PenCol, Spectra(aSPCNum).LeftGridPos, SixtyPctPos, Spectra(aSPCNum).RightGridPos, SixtyPctPos)
            aGraphicContext.DrawLine(PenCol, Spectra(aSPCNum).LeftGridPos, FourtyPctPos, Spectra(aSPCNum).RightGridPos, FourtyPctPos)
            aGraphicContext.DrawLine(PenCol, Spectra(aSPCNum).LeftGridPos, TwentyPctPos, Spectra(aSPCNum).RightGridPos, TwentyPctPos)

        Catch ex As Exception
            Throw New System.Exception("DrawGrid", ex)
        Finally
            If Not IsNothing(PenCol) Then PenCol.Dispose()
            If Not IsNothing(font) Then font.Dispose()
            If Not IsNothing(plrush) Then plrush.Dispose()
            If Not IsNothing(PBlue) Then PBlue.Dispose()

        End Try
    End Sub
    ''' <summary>
    ''' Draw the scale on the bottom of the chart
    ''' </summary>
    ''' <param name="aGraphicContext"></param>
    ''' <param name="aSPCNum"></param>
    ''' <param name="aXXAxisLabel"></param>
    ''' <remarks>Draw the scale on the bottom of the chart</remarks>
    Public Sub DrawScale(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short, ByRef aXXAxisLabel As String)
        Dim Font As Font = New Font("Arial", 11, FontStyle.Regular)
        Dim PenCol As Pen = New Pen(Color.Black)
        Dim sbrush As Brush = New SolidBrush(Color.Black)

        Try

            Dim NumPointsAdjust As Short      'Corrects the point spacing when the sample diameter is > 0
            Dim XAxisIntervalSpacing As Single 'Wave number interval
            Dim CalcVal As Single
            Dim ElementOffset As Single
            Dim ElementSpacing As Single
            Dim AxisAttributes As Single
            Dim PointSize As Single
            Dim QuotXAxIntSpac, XAxisCounter, PixlsPerWavVal As Integer
            Dim XPos As Integer

            Dim HighXAxisVal, LowXAxisVal As Single
            Dim rgp As Short, lgp As Short
            Dim WaveIndex As Integer


            'Redundant but pull here so better reader
            'WE INCLUDE BOTH ENDS
            'Use global zoomon to indicate that this is a zoom request
            'And spectra type is sample or reference

            If zoomon And aSPCNum < 8 Then
                HighXAxisVal = gHighWavelength : LowXAxisVal = gLowWavelength
            Else
                LowXAxisVal = Spectra(aSPCNum).MinX : HighXAxisVal = Spectra(aSPCNum).MaxX
            End If

            gGridWidth = CInt(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)

            'Dont try to graph nothing
            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            'WE INCLUDE BOTH ENDS
            If HighXAxisVal = 0 Then
                ' With no upper limit the last element is used here, whereas Autoscale stops 8
                ' elements earlier.
                HighXAxisVal = WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1)
            End If
            'Delta X
            CalcVal = HighXAxisVal - LowXAxisVal
            'Chk for divide by zero
            If CalcVal = 0 Then CalcVal = 10.0

            'lowerele was used for sample diameter but otherwise zeroed
            'LowerEle initialization

            ' find element for low x axis
            If WaveArray(aSPCNum, 0) <> LowXAxisVal Then
                gLowerEle = CInt((LowXAxisVal - WaveArray(aSPCNum, 0)) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints)
                If gLowerEle < 0 Then gLowerEle = 0
                If WaveArray(aSPCNum, gLowerEle) > LowXAxisVal Then gLowerEle = 1
                While WaveArray(aSPCNum, gLowerEle) < LowXAxisVal
                    gLowerEle = gLowerEle + 1
                End While
            Else
                gLowerEle = 0
            End If


            'x axis values increscing numerically
            'find element for highxaxisval
            If WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) <> HighXAxisVal Then
                gUpperEle = CInt((WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - HighXAxisVal) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints)
                If WaveArray(aSPCNum, gUpperEle) > HighXAxisVal Then gUpperEle = gLowerEle
                While WaveArray(aSPCNum, gUpperEle) < (HighXAxisVal - 0.4)
                    gUpperEle = gUpperEle + 1
                End While
            Else
                gUpperEle = Spectra(aSPCNum).NumPoints - 1
            End If

            'This one is 1 less than number of points

            NumPointsAdjust = gUpperEle - gLowerEle

            If CalcVal > 100000.0! Then CalcVal = 100000.0!


            ' find interval . that is the 4000 of the of numbers 4000 etc. find the intervals, .i.e 500, 1000
            ' x axes max interval is set... 
            XAxisIntervalSpacing = FindInterval(CalcVal)

            ' One past the last tick index at or below HighXAxisVal. 1100 with an interval of 100
            ' gives 12, so the last tick drawn is 1100.
            XAxisCounter = Int(HighXAxisVal / XAxisIntervalSpacing) + 1
            ' In this method lgp is an element index, not a grid position.
            lgp = 0

            Do While WaveArray(aSPCNum, lgp) < LowXAxisVal
                lgp = lgp + 1
            Loop
            ' Index of the first tick above the first plotted wavelength. 403.5 with an interval
            ' of 100 gives 5, a first tick at 500. An exact 400 also gives 5, and the step just
            ' below moves it back to 4 so that tick is not skipped.
            QuotXAxIntSpac = Int(WaveArray(aSPCNum, lgp) / XAxisIntervalSpacing) + 1

            'Catch case where low wavelngth and quotxaxintspace are same, we cant round, would get into a loop
            If NumPointsAdjust = 0 Then NumPointsAdjust = 1 ' prevent div by 0 in next line

            ' Pixel shift of the window's low element, so that element sits on the left grid edge.
            ' gLowerEle 21, a span of 200 elements and a 500-pixel grid give 50.
            PixlsPerWavVal = (gLowerEle - 1) / NumPointsAdjust * gGridWidth

            If WaveArray(aSPCNum, lgp) = ((QuotXAxIntSpac - 1) * XAxisIntervalSpacing) Then
                QuotXAxIntSpac = QuotXAxIntSpac - 1
            End If

            ' if wavelength is equal to the gXaxis wavelnegth, decrement to get out
            For QuotXAxIntSpac = QuotXAxIntSpac To XAxisCounter - 1 Step 1
                WaveIndex = (QuotXAxIntSpac * XAxisIntervalSpacing)

                ' Coarse search in steps of 40, dropping to single steps near the end, then
                ' stepping back by 7 on overshoot and forward by 1. lgp ends on the first element
                ' at or above WaveIndex - 0.3, and never past the last element.
                While (WaveArray(aSPCNum, lgp) < WaveIndex And lgp < Spectra(aSPCNum).NumPoints - 1)
                    lgp = lgp + 40
                    If lgp > Spectra(aSPCNum).NumPoints - 1 Then
                        lgp = lgp - (40 - 1)
                        While WaveArray(aSPCNum, lgp) < WaveIndex And lgp < Spectra(aSPCNum).NumPoints - 1
                            lgp = lgp + 1
                        End While
                    End If
                End While
                While WaveArray(aSPCNum, lgp) > WaveIndex And lgp > 7
                    lgp = lgp - 7
                End While
                Do While (WaveArray(aSPCNum, lgp) < (WaveIndex - 0.3) And lgp < (Spectra(aSPCNum).NumPoints - 1))
                    lgp = lgp + 1
                Loop


                If Not lgp = 0 Then
                    ElementSpacing = WaveArray(aSPCNum, lgp) - WaveArray(aSPCNum, (lgp - 1))
                End If

                If lgp <> 0 And AxisAttributes <> 0 Then
                    ElementOffset = (WaveArray(aSPCNum, lgp) - WaveIndex) / AxisAttributes
                Else
                    ElementOffset = 0
                End If

                'Calcs Xmaj gridline positions. Assumes lg is at the 4000 spot, convert to pixels by grid width/number of points
                ' subtract pixle gap (pixs per wav val) only goes from the right side to the first increment,
                ' add a pixel to get to the left

                XPos = (((lgp - 1 - ElementOffset) / NumPointsAdjust * gGridWidth + Spectra(aSPCNum).LeftGridPos) - PixlsPerWavVal) + 1

                ' Ticks stop once they pass the right grid edge.
                If XPos > Spectra(aSPCNum).RightGridPos Then Exit For

                'Draw X maj.. Just draws the lines used above to center the text in between them
                If aSPCNum < 11 Then
                    ' Draw X tic marks
                    'changed to LowerGridPos- removed +PointSize/2
                    aGraphicContext.DrawLine(PenCol, XPos, Spectra(aSPCNum).UpperGridPos, XPos, Spectra(aSPCNum).LowerGridPos)


                    rgp = Int(Len(Str(Int(WaveArray(aSPCNum, lgp)))) * PointSize)


                    ' The label is the tick's nominal value, not the wavelength of the element
                    ' found for it.
                    Dim Txt As String = LTrim(Str(WaveIndex))
                    aGraphicContext.DrawString(Txt, Font, sbrush, XPos - aGraphicContext.MeasureString(Txt, Font).Width / 2, Spectra(aSPCNum).LowerGridPos)

                End If

            Next QuotXAxIntSpac

            If aXXAxisLabel = "" Then
                If WaveArray(aSPCNum, 1) < 3000 Then
                    aXXAxisLabel = "Wavelength (nm)"
                Else
                    aXXAxisLabel = "Wavenumbers (cm-1)"
                End If
            End If

            aXXAxisLabel = ""

        Catch ex As Exception
            Throw New System.Exception("DrawScale", ex)

        Finally
            If Not IsNothing(PenCol) Then PenCol.Dispose()
            If Not IsNothing(sbrush) Then sbrush.Dispose()
            If Not IsNothing(Font) Then Font.Dispose()

        End Try

    End Sub
    ''' <summary>
    ''' Formats the values displayed to the right of the Y axis
    ''' </summary>
    ''' <param name="InNum">Number to convert</param>
    ''' <returns>Formatted number</returns>
    ''' <remarks></remarks>
    Public Function Format4Places(ByRef InNum As Single) As String
        Dim sval As String
        ' Bands are chosen on the signed value, so negative inputs fall to the exponent pattern. A
        ' leading # drops a leading zero: 0.5 formats as ".5".
        Select Case InNum
            Case Is = 0.0
                sval = "0.0"
            Case Is >= 100000.0
                sval = "#.###E+00"
            Case Is >= 1000.0
                sval = "######"
            Case Is >= 100.0
                sval = "###.###"
            Case Is >= 10.0
                sval = "##.####"
            Case Is >= 1.0
                sval = "#.#####"
            Case Is >= 0.1 'gives up to 7 sig digit
                sval = "#.#####"
            Case Is >= 0.001
                sval = "#.#####"
            Case Else
                sval = "#.###E+00"
        End Select
        Format4Places = Format(InNum, sval)

    End Function

    Public Sub LabelYAxis(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short)
        Dim sblueBrush As Brush = New SolidBrush(Color.Black)
        Dim slightBrush As Brush = New SolidBrush(gMainForm.pbScanChart.BackColor)
        Dim font As Font = New Font("Arial", 11, FontStyle.Regular)

        Try
            Dim gmaxy, gminy As Single
            Dim ChrtStarPos As Short
            Dim CurrentYVal As Single


            ' Both limits 0 means the buffer was never scaled, so no labels are written.
            If Spectra(aSPCNum).GridMinY = 0 And Spectra(aSPCNum).GridMaxY = 0 Then Exit Sub

            'Half the text height centers a row of numbers on the grid lines
            ChrtStarPos = aGraphicContext.MeasureString("8", font).Height / 2

            ' Paints the label strip in the background colour to erase numbers left from the
            ' previous draw.
            aGraphicContext.FillRectangle(slightBrush, 0, Spectra(aSPCNum).UpperGridPos - ChrtStarPos + 25, Spectra(aSPCNum).LeftGridPos - 75, (Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos - ChrtStarPos) + 25)

            'Fairly self explanitory, calculates values to label left side of X axis with.
            gminy = Spectra(aSPCNum).GridMinY : gmaxy = Spectra(aSPCNum).GridMaxY
            gGridHeight = Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos

            EightyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + (gGridHeight * (1 - 0.8!)))
            SixtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + (gGridHeight * (1 - 0.6!)))
            FourtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + (gGridHeight * (1 - 0.4!)))
            TwentyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + (gGridHeight * (1 - 0.2!)))

            If aSPCNum < 8 Then
                ' ChartXPos and ChartYPos are WriteNumber's text origin, and setting them here
                ' changes what DrawGrid left.
                ChartXPos = 5 : ChartYPos = 0
                If gViewReflectanceOn Then
                    If gViewAbsorbanceOn Then
                        aGraphicContext.DrawString("log Io/I", font, sblueBrush, ChartXPos, ChartYPos)
                    Else
                        aGraphicContext.DrawString("I/Io", font, sblueBrush, ChartXPos, ChartYPos)
                    End If
                End If
            End If


            'Put in numbers along x axis at the 5 defined positions
            'Top point
            ChartYPos = Spectra(aSPCNum).UpperGridPos

            CurrentYVal = gmaxy

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)
            ChartYPos = EightyPctPos - ChrtStarPos
            ' Labels step through the range in fifths. A range of 0 to 0.5 gives 0.5, 0.4, 0.3,
            ' 0.2, 0.1 and 0.
            CurrentYVal = gminy + (gmaxy - gminy) * 0.8

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)
            ChartYPos = SixtyPctPos - ChrtStarPos
            CurrentYVal = gminy + (gmaxy - gminy) * 0.6

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)
            ChartYPos = FourtyPctPos - ChrtStarPos
            CurrentYVal = gminy + (gmaxy - gminy) * 0.4

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)
            ChartYPos = TwentyPctPos - ChrtStarPos
            CurrentYVal = gminy + (gmaxy - gminy) * 0.2

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)
            ' The bottom label is raised by 1.8 half text heights so it sits above the grid's
            ' lower edge, where the X-axis labels begin.
            ChartYPos = Spectra(aSPCNum).LowerGridPos - (ChrtStarPos * 1.8)
            CurrentYVal = gminy

            WriteNumber(aGraphicContext, CurrentYVal, gmaxy, gminy)

        Catch ex As Exception
            Throw New System.Exception("LabelYAxis", ex)

        Finally
            If Not IsNothing(slightBrush) Then slightBrush.Dispose()
            If Not IsNothing(sblueBrush) Then sblueBrush.Dispose()
            If Not IsNothing(font) Then font.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Writes a number at chartxpos, chartypos. yval determines scientific notation and max decimals places if number > 9999.
    ''' </summary>
    ''' <param name="valu"></param>
    ''' <remarks></remarks>
    Public Sub WriteNumber(ByRef aGraphicContext As Graphics, ByVal valu As Single, ByVal gridmaxy As Single, ByVal gridminy As Single)
        Dim showExp As Short
        ' Values within a millionth of the span count as 0, so float noise at the zero line does
        ' not print as something like 1.2E-08. A span of 0.5 gives a threshold of 5E-07.
        If Math.Abs(valu) <= (gridmaxy - gridminy) / 1000000 Then valu = 0
        Dim BlueBrush As Brush = New SolidBrush(Color.Black)
        Dim fnt As Font = New Font("Arial", 11, FontStyle.Regular)
        ' Assigning a Boolean stores -1 for True, so the nonzero test below works. The exponent
        ' form is used below 0.1 and above 9999.
        showExp = Math.Abs(valu) < 0.1 Or Math.Abs(valu) > 9999 'True if the value needs the exponent form
        If valu <> 0 And showExp Then
            aGraphicContext.DrawString(valu.ToString("#.##E+00"), fnt, BlueBrush, ChartXPos + 2, ChartYPos)
        Else
            ' With empty units, FormatNumber pads the text to 10 characters for every pattern
            ' shorter than that.
            aGraphicContext.DrawString(FormatNumber(valu, ""), fnt, BlueBrush, ChartXPos + 2, ChartYPos)
        End If
        BlueBrush.Dispose()
        fnt.Dispose()
    End Sub

    ''' <summary>
    ''' returns a string FORMATED from number passed in
    ''' </summary>
    ''' <param name="anVal">number to format</param>
    ''' <param name="astrUnits">units to put following formated number</param>
    ''' <returns>formatted string</returns>
    ''' <remarks>Formats Scaling X, Y Range values only.</remarks>

    Public Function FormatNumber(ByRef anVal As Single, ByRef astrUnits As String) As String
        Dim intNumOfSpaces As Short
        Dim strForm As String
        Dim strTmp As String
        Dim strShortUnits As String
        strTmp = ""
        ' Units longer than 9 characters are cut to 9.
        If Len(astrUnits) > 9 Then
            strShortUnits = Left(astrUnits, 9)
        Else
            strShortUnits = astrUnits
        End If

        ' Chosen on magnitude, so a negative value uses the same band as its positive counterpart.
        Select Case Math.Abs(anVal)
            Case Is = 0.0
                strForm = "   0.0 "
            Case Is >= 100000.0
                strForm = "#.##E+00"
            Case Is >= 1000.0
                strForm = " #####"
            Case Is >= 100.0
                strForm = "  ###.#"
            Case Is >= 10.0
                strForm = "  ##.##"
            Case Is >= 1.0
                strForm = "  #.###"
            Case Is >= 0.1
                strForm = " #.####"
            Case Is >= 0.001
                strForm = "#.#####"
            Case Else
                strForm = "#.##E+00"
        End Select
        strTmp = anVal.ToString(strForm)

        ' Pads to 10 characters minus the pattern length. " #####" is 6 long and gets 4 spaces.
        ' Only that band reaches 4, so only values from 1000 to below 100000 lose 3 spaces for "
        ' cm-1".
        If 10 - Len(strForm) > 0 Then
            intNumOfSpaces = 10 - Len(strForm)
            If strShortUnits = " cm-1" And intNumOfSpaces >= 4 Then
                intNumOfSpaces = intNumOfSpaces - 3
            End If
        End If
        FormatNumber = strTmp & strShortUnits & Space(intNumOfSpaces)

    End Function
    ''' <summary>
    ''' Return the pen color to draw with based on buffer id
    ''' </summary>
    ''' <param name="aSPCNum"></param>
    ''' <returns>pen color</returns>
    ''' <remarks></remarks>
    Public Function SelectColorBySPC(ByVal aSPCNum As Short) As Color
        'return a color based on the spc value
        Dim ocolor As Color = Color.Black
        ' Ids 0 to 7 are spectrum buffers and 11 to 19 index buffers. 17 and any unlisted id get
        ' black. The average legend in DrawGrid uses ids 0, 2 and 1.
        Select Case aSPCNum
            Case 0
                ocolor = Color.Blue
            Case 1
                ocolor = Color.Yellow
            Case 2
                ocolor = Color.Black
            Case 3
                ocolor = Color.Red
            Case 4
                ocolor = Color.GreenYellow
            Case 5
                ocolor = Color.Gray
            Case 6
                ocolor = Color.Cyan
            Case 7
                ocolor = Color.Magenta
            Case 11
                ocolor = Color.Blue
            Case 12
                ocolor = Color.Yellow
            Case 13
                ocolor = Color.Black
            Case 14
                ocolor = Color.Red
            Case 15
                ocolor = Color.GreenYellow
            Case 16
                ocolor = Color.Brown
            Case 18
                ocolor = Color.BlueViolet
            Case 19
                ocolor = Color.Magenta
            Case Else
                ocolor = Color.Black
        End Select

        Return (ocolor)
    End Function
    'autoscale and draw are also here
    ''' <summary>
    ''' Draws by buffer id. if not illuminant and not ref, after sp up to ref, draw ref first then the others.
    ''' If illuminant or reference, draw others then ref if are is not 8 then draw it again
    ''' </summary>
    ''' <param name="aGraphicContext"></param>
    ''' <param name="aSPCNum">spc buffer id</param>
    ''' <param name="XAxisLabel">unused</param>
    ''' <remarks></remarks>
    Public Sub ShowSpectra(ByRef aGraphicContext As Graphics, ByRef aSPCNum As Short, ByRef XAxisLabel As String)
        Dim nMin, nMax As Single
        Dim nStretch As Single
        Dim LoopIndex As Short
        Dim nStartSPC As Short

        ' -1 means no marker buffer was chosen, so this call's buffer is used. The value is reset
        ' to -1 on the way out.
        If gMarkerToView = -1 Then gMarkerToView = aSPCNum

        If Spectra(aSPCNum).NumPoints = 0 Then
            Exit Sub
        End If

        'Added last condition to allow hack to autoscale processing buffers
        If aSPCNum > 7 And aSPCNum <> 13 Then
            ' Buffers above 7 draw alone, except 13, which goes through the gStartSPCNum path.
            nStartSPC = aSPCNum
        Else
            nStartSPC = gStartSPCNum
        End If


        'Autoscale on startup
        DrawGrid(aGraphicContext, aSPCNum)
        ' DrawGrid has already set the grid bounds and gGridHeight that DrawScale and Autoscale
        ' read.
        DrawScale(aGraphicContext, aSPCNum, XAxisLabel)
        'Never autoscale auxiliary spectra (7 and up)
        If nStartSPC > aSPCNum Then
            ' The start lies above aSPCNum, so the range wraps: buffers nStartSPC to 7 draw first,
            ' then 0 to aSPCNum. Each keeps its own autoscale, and the Y axis is labelled once,
            ' from gMarkerToView, on the last buffer.
            For LoopIndex = nStartSPC To 7
                Autoscale(aGraphicContext, LoopIndex)
                CalcDraw(aGraphicContext, LoopIndex)
                DrawDataOnChart(aGraphicContext, LoopIndex)
            Next LoopIndex
            For LoopIndex = 0 To aSPCNum
                Autoscale(aGraphicContext, LoopIndex)
                If LoopIndex = aSPCNum Then LabelYAxis(aGraphicContext, gMarkerToView)
                CalcDraw(aGraphicContext, LoopIndex)
                DrawDataOnChart(aGraphicContext, LoopIndex)
            Next LoopIndex
        Else
            For LoopIndex = nStartSPC To aSPCNum
                Autoscale(aGraphicContext, LoopIndex)
            Next LoopIndex
            ' Every buffer in range is scaled first so the limits can be merged into one shared Y
            ' range.
            nMin = Spectra(nStartSPC).GridMinY
            nMax = Spectra(nStartSPC).GridMaxY
            For LoopIndex = nStartSPC To aSPCNum
                If Spectra(LoopIndex).GridMinY < nMin Then nMin = Spectra(LoopIndex).GridMinY
                If Spectra(LoopIndex).GridMaxY > nMax Then nMax = Spectra(LoopIndex).GridMaxY
            Next LoopIndex
            ' One factor for all curves in range. gGridHeight 200 over -0.1 to 0.9 gives 200
            ' pixels per unit.
            nStretch = gGridHeight / (nMax - nMin)
            For LoopIndex = nStartSPC To aSPCNum
                If gShowStdError Then
                    ' Both branches store the shared limits. Y labels are written once, on the
                    ' last buffer, after the limits are set and before its curve draws.
                    Spectra(LoopIndex).GridMinY = nMin : Spectra(LoopIndex).GridMaxY = nMax
                    Spectra(LoopIndex).YScaleFactor = nStretch
                    'This is a hack. Make sure always only write one num on the left side of the chart..
                    If LoopIndex = aSPCNum Then LabelYAxis(aGraphicContext, gMarkerToView)
                Else
                    Spectra(LoopIndex).GridMinY = nMin : Spectra(LoopIndex).GridMaxY = nMax
                    Spectra(LoopIndex).YScaleFactor = nStretch
                    'This is a hack. Make sure always only write one num on the left side of the chart..
                    If LoopIndex = aSPCNum Then LabelYAxis(aGraphicContext, gMarkerToView)

                End If
                CalcDraw(aGraphicContext, LoopIndex)
                DrawDataOnChart(aGraphicContext, LoopIndex)
            Next LoopIndex
        End If
        'Stick the marker on plot surface (has its own error proc)

        If gMarkerActive Then
            Try
                ShowMarker(gMarkerToView, aGraphicContext)
            Catch ex As Exception
                MsgBox("ShowSpectra: marker exception=" & ex.InnerException.Message)
            End Try
        End If
        gMarkerToView = -1
    End Sub


    ''' <summary>
    ''' Shows each of the indices and their Y axis to the left, removes z axis stuff
    ''' </summary>
    ''' <param name="aPA">graphics object</param>
    ''' <remarks></remarks>
    Public Sub ShowIndices(ByVal aPA As System.Windows.Forms.PaintEventArgs, ByVal aXAxisLabel As String)
        ' Eight entries, one per checkbox below.
        Dim alist(7) As Short
        Dim LoopIndex As Short
        Dim indexcount As Short
        Dim nMin, nMax As Single
        Dim nStretch As Single


        If gMainForm.ckbxRatio.Checked Then
            ' The first checked index decides the marker buffer and the Y labels.
            alist(indexcount) = 11
            indexcount += 1
        End If
        If gMainForm.ckbxNormDif.Checked Then
            alist(indexcount) = 12
            indexcount += 1
        End If
        If gMainForm.ckbxExperimental.Checked Then
            alist(indexcount) = 13
            indexcount += 1
        End If
        If gMainForm.ckbxDerivative.Checked Then
            alist(indexcount) = 14
            indexcount += 1
        End If
        If gMainForm.ckbxIntegral.Checked Then
            alist(indexcount) = 15
            indexcount += 1
        End If
        If gMainForm.ckbxAverage.Checked Then
            alist(indexcount) = 16
            indexcount += 1
        End If
        If gMainForm.ckbxMax.Checked Then
            alist(indexcount) = 18
            indexcount += 1
        End If
        If gMainForm.ckbxMin.Checked Then
            alist(indexcount) = 19
            indexcount += 1
        End If

        'If nothing checked spectra will show up later
        If indexcount > 0 Then
            gMarkerToView = alist(0)
        Else
            ' With nothing checked, the marker goes to buffer 19.
            gMarkerToView = 19
        End If

        ' Buffer 11 is above 7, so DrawGrid draws only the frame and lines, without header or
        ' legend.
        DrawGrid(aPA.Graphics, 11)
        DrawIndicesXScale(aPA.Graphics)
        'Autoscale
        For LoopIndex = 0 To indexcount - 1
            AutoscaleIndex(aPA.Graphics, alist(LoopIndex))
        Next LoopIndex

        ' With nothing checked, alist(0) is 0, so the range and the Y labels come from buffer 0.
        nMin = Spectra(alist(0)).GridMinY
        nMax = Spectra(alist(0)).GridMaxY
        For LoopIndex = 0 To indexcount - 1
            If Spectra(alist(LoopIndex)).GridMinY < nMin Then nMin = Spectra(alist(LoopIndex)).GridMinY
            If Spectra(alist(LoopIndex)).GridMaxY > nMax Then nMax = Spectra(alist(LoopIndex)).GridMaxY
        Next LoopIndex
        ' All checked indices share one Y range so they read against the same axis.
        nStretch = gGridHeight / (nMax - nMin)
        For LoopIndex = 0 To indexcount - 1
            Spectra(alist(LoopIndex)).GridMinY = nMin
            Spectra(alist(LoopIndex)).GridMaxY = nMax
            Spectra(alist(LoopIndex)).YScaleFactor = nStretch
            CalcAndDrawIndexOnChart(aPA.Graphics, alist(LoopIndex))
        Next LoopIndex
        LabelYAxis(aPA.Graphics, alist(0))
        'Stick the marker on plot surface (has its own error proc)
        If gMarkerActive Then
            Try
                ShowMarker(gMarkerToView, aPA.Graphics)
            Catch ex As Exception
                MsgBox("ShowIndices: marker exception= " & ex.InnerException.Message)
                DebugLogWriteLine("ShowIndices: ShowMarker exception", ETrace.eBreif)
            End Try
        End If
        gMarkerToView = -1

    End Sub

    Private Sub DrawIndicesXScale(ByVal aGC As Graphics)
        Dim font As Font = New Font("Arial", 11, FontStyle.Regular)
        Dim PenCol As Pen = New Pen(Color.Black)
        Dim BlackBrush As Brush = New SolidBrush(Color.Black)

        Try
            Dim NumPointsAdjust As Short      'Corrects the point spacing when the sample diameter is > 0
            Dim t As Single 'Interval between tick marks
            Dim XIndIn, XEls, tIn, XPos As Integer
            Dim LW, XL, CalcVal As Single
            Dim CavLG As Integer
            Dim TextOut As String

            ' The X axis runs over buffer ids, taken from buffer 19's MinX and MaxX.
            LW = Spectra(19).MinX
            XL = Spectra(19).MaxX

            gGridWidth = (Spectra(11).RightGridPos - Spectra(11).LeftGridPos)

            'Dont try to graph nothing
            If gCurrentScanBufferID < 1 Then Exit Sub

            'Delta X
            CalcVal = XL - LW
            'Chk for divide by zero
            If CalcVal = 0 Then CalcVal = 10.0

            gLowerEle = LW
            gUpperEle = XL

            NumPointsAdjust = gUpperEle - gLowerEle

            'Xaxis values increscing numerically
            If CalcVal > 100000.0! Then CalcVal = 100000.0!

            t = FindInterval(CalcVal)
            ' Ticks sit at multiples of t starting at 1 * t, so none is drawn at 0. MaxX 25 and t
            ' 5 give 6, so ticks at 5, 10, 15, 20 and 25.
            XEls = CInt(gUpperEle / t + 1)

            XIndIn = 1 'Initialize XTick Pos
            'Catch case where low wavelngth and quotxaxintspace are same, we cant round, would get into a loop
            If NumPointsAdjust = 0 Then NumPointsAdjust = 1 ' prevent div by 0 in next line
            gPixPerElement = gGridWidth / NumPointsAdjust
            ' Pixel shift so gLowerEle lands on the left grid edge. MinX 1 at 20 pixels per id
            ' gives 20.
            CavLG = gLowerEle * gPixPerElement
            gLeftGridPosMinusOffset = Spectra(11).LeftGridPos - CavLG

            'evaluate xin(x tic in) to xin(number of xin's)
            While XIndIn < XEls
                'x inteval value we want to draw the tick mark for
                tIn = (XIndIn * t)


                'Calcs Xmaj gridline positions, convert to pixels by grid width/number of points
                XPos = ((tIn * gPixPerElement) + gLeftGridPosMinusOffset)
                If XPos > Spectra(11).RightGridPos Then Exit While

                ' Draw X tic marks
                aGC.DrawLine(PenCol, XPos, Spectra(11).UpperGridPos, XPos, Spectra(11).LowerGridPos)

                TextOut = LTrim(Str(tIn))

                aGC.DrawString(TextOut, font, BlackBrush, XPos - aGC.MeasureString(TextOut, font).Width / 2, Spectra(11).LowerGridPos)


                XIndIn = XIndIn + 1
            End While


            ' Add the X axis label to bottom
            aGC.DrawString("BufferID", font, BlackBrush, (Spectra(11).LeftGridPos + (gGridWidth / 2)), (Spectra(11).LowerGridPos) + aGC.MeasureString("0", font).Height)

        Catch ex As Exception
            Throw New System.Exception("DrawIndicesXScale", ex)

        Finally
            If Not IsNothing(PenCol) Then PenCol.Dispose()
            If Not IsNothing(BlackBrush) Then BlackBrush.Dispose()
            If Not IsNothing(font) Then font.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Finds the min and max of the chosen index array over ids MinX to MaxX, widens a flat range
    ''' as Autoscale does, and stores limits and scale. No manual scale applies here. Ids without a
    ''' case keep both at 0, giving a range of 0 to 0.0001.
    ''' </summary>
    Public Sub AutoscaleIndex(ByVal aGraphicContext As Graphics, ByVal aSPCNum As Short)
        Dim MaxYSv, MinYSv As Single
        Dim MaxYInt As Short
        Dim MinIndexY As Short
        Dim DefaultScaleMaxY As Single
        Dim MaxIndexY As Short
        Dim DefaultScaleMinY As Single
        Dim FlatLine As Boolean

        Try
            gGridWidth = CInt(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)
            'Dont try to graph nothing
            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            MaxIndexY = 0 : MinIndexY = 0
            'Initialize
            Select Case aSPCNum
                Case 11
                    MinYSv = gRatioArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gRatioArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gRatioArray(MaxYInt) < MinYSv Then MinYSv = gRatioArray(MaxYInt)
                        If gRatioArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gRatioArray(MaxYInt)
                    Next MaxYInt
                Case 12
                    MinYSv = gNormDifArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gNormDifArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gNormDifArray(MaxYInt) < MinYSv Then MinYSv = gNormDifArray(MaxYInt)
                        If gNormDifArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gNormDifArray(MaxYInt)
                    Next MaxYInt
                Case 13
                    MinYSv = gExperArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gExperArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gExperArray(MaxYInt) < MinYSv Then MinYSv = gExperArray(MaxYInt)
                        If gExperArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gExperArray(MaxYInt)
                    Next MaxYInt
                Case 14
                    MinYSv = gDerivKinArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gDerivKinArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gDerivKinArray(MaxYInt) < MinYSv Then MinYSv = gDerivKinArray(MaxYInt)
                        If gDerivKinArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gDerivKinArray(MaxYInt)
                    Next MaxYInt
                Case 15
                    MinYSv = gIntegralArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gIntegralArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gIntegralArray(MaxYInt) < MinYSv Then MinYSv = gIntegralArray(MaxYInt)
                        If gIntegralArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gIntegralArray(MaxYInt)
                    Next MaxYInt
                Case 16
                    MinYSv = gAverageArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gAverageArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gAverageArray(MaxYInt) < MinYSv Then MinYSv = gAverageArray(MaxYInt)
                        If gAverageArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gAverageArray(MaxYInt)
                    Next MaxYInt
                Case 18
                    MinYSv = gScanMaxYArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gScanMaxYArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gScanMaxYArray(MaxYInt) < MinYSv Then MinYSv = gScanMaxYArray(MaxYInt)
                        If gScanMaxYArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gScanMaxYArray(MaxYInt)
                    Next MaxYInt
                Case 19
                    MinYSv = gScanMinYArray(Spectra(aSPCNum).MinX)
                    DefaultScaleMaxY = gScanMinYArray(Spectra(aSPCNum).MinX)
                    For MaxYInt = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX
                        If gScanMinYArray(MaxYInt) < MinYSv Then MinYSv = gScanMinYArray(MaxYInt)
                        If gScanMinYArray(MaxYInt) > DefaultScaleMaxY Then DefaultScaleMaxY = gScanMinYArray(MaxYInt)
                    Next MaxYInt
            End Select

            MaxYSv = DefaultScaleMaxY : DefaultScaleMinY = MinYSv
            'To get a grid to show up that is blank when displaying a flat line
            If MaxYSv <= DefaultScaleMinY + 0.00005 Then
                ' this works out to be < 4 pix on this grid
                Select Case MaxYSv

                    Case Is >= 10.0
                        MaxYSv += 0.05
                    Case Is >= 1.0
                        MaxYSv += 0.005

                    Case Is >= 0.1
                        MaxYSv += 0.0005
                    Case Is >= 0.01
                        If MaxYSv <= DefaultScaleMinY + 0.000005 Then MaxYSv += 0.00005
                    Case Is = 0.0
                        If DefaultScaleMinY = 0.0 Then MaxYSv = 0.0001

                End Select

            End If

            If DefaultScaleMinY = 0.0 And MaxYSv = 0.0 Then FlatLine = True

            'Set Scale
            If MaxYSv <> DefaultScaleMinY Then
                Spectra(aSPCNum).YScaleFactor = gGridHeight / (MaxYSv - DefaultScaleMinY)
            Else
                Spectra(aSPCNum).YScaleFactor = 0.0001
            End If
            'NOTE: Don't confuse left grid position with grid min y.
            Spectra(aSPCNum).MinY = MinYSv : Spectra(aSPCNum).MaxY = DefaultScaleMaxY
            Spectra(aSPCNum).GridMinY = DefaultScaleMinY : Spectra(aSPCNum).GridMaxY = MaxYSv

        Catch ex As Exception
            Throw New System.Exception("AutoScaleIndex", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts one index array to pixel rows with the same mapping as CalcDraw, then draws
    ''' segments from MinX to MaxX.
    ''' </summary>
    Private Sub CalcAndDrawIndexOnChart(ByVal aGraphicContext As Graphics, ByVal aSPCNum As Short)
        Dim ValIndexY() As Short
        Dim nvPen As Pen = New Pen(Color.Black)
        Dim ChartXIndex As Short
        Dim LowGridPos As Short 'Top right bottom left corner of grid
        Dim PointsInIndex, XIndex, PixPerWavVal As Short
        Dim TempCalc As Double
        Dim LGP As Single
        Dim WaValPerEl As Single
        ' The upper bound is gCurrentScanBufferID, so MaxX must not exceed it.
        ReDim ValIndexY(gCurrentScanBufferID)

        Try
            LGP = Spectra(aSPCNum).LowerGridPos + (Spectra(aSPCNum).GridMinY * Spectra(aSPCNum).YScaleFactor)

            For ChartXIndex = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX

                Select Case aSPCNum
                    Case 11
                        TempCalc = (LGP - (gRatioArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 12
                        TempCalc = (LGP - (gNormDifArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 13
                        TempCalc = (LGP - (gExperArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 14
                        TempCalc = (LGP - (gDerivKinArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 15
                        TempCalc = (LGP - (gIntegralArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 16
                        TempCalc = (LGP - (gAverageArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))

                    Case 19 'NOT USING DERIV
                        TempCalc = (LGP - (gScanMinYArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))
                    Case 18 'NOT USING DERIV
                        TempCalc = (LGP - (gScanMaxYArray(ChartXIndex) * Spectra(aSPCNum).YScaleFactor))

                    Case Else
                        ' An id without a case plots at pixel row 0, the top of the picture box.
                        TempCalc = 0
                End Select

                'PREVENT overflow
                If Math.Abs(TempCalc) < 30000.0 Then
                    ValIndexY(ChartXIndex) = CInt(TempCalc)
                Else
                    If TempCalc > 0 Then
                        ValIndexY(ChartXIndex) = 30000
                    Else
                        ValIndexY(ChartXIndex) = -30000
                    End If
                End If
            Next ChartXIndex
            LowGridPos = Spectra(aSPCNum).LeftGridPos
            XIndex = CInt(Spectra(aSPCNum).MinX)
            PointsInIndex = Spectra(aSPCNum).MaxX
            PixPerWavVal = PointsInIndex - XIndex

            ' avooid divide by zero
            If PixPerWavVal = 0 Then PixPerWavVal = 1
            ' Ids 1 to 21 on a 500-pixel grid give 25 pixels per id.
            gPixPerElement = gGridWidth / PixPerWavVal

            WaValPerEl = XIndex * gPixPerElement
            gLeftGridPosMinusOffset = LowGridPos - WaValPerEl
            nvPen.Color = SelectColorBySPC(aSPCNum)

            For ChartXIndex = XIndex To PointsInIndex - 1
                aGraphicContext.DrawLine(nvPen, CInt(ChartXIndex * gPixPerElement + gLeftGridPosMinusOffset), ValIndexY(ChartXIndex), CInt((ChartXIndex + 1) * gPixPerElement + gLeftGridPosMinusOffset), ValIndexY(ChartXIndex + 1))
            Next ChartXIndex

        Catch ex As Exception
            DebugLogWriteLine("CalcAndDrawIndexOnChart: j=" & ChartXIndex & " array siz=" & ValIndexY.GetLength(0) & " SPC=" & aSPCNum, ETrace.eBreif)
            Throw New System.Exception("CalcAndDrawIndexOnChart", ex)

        Finally
            If Not IsNothing(nvPen) Then nvPen.Dispose()

        End Try
    End Sub

End Module
End Namespace
