Namespace UsDcCfv1_5
Module CHART
    'automatic scaling of Y axis must look first for the max and min values =====
    Const ChartWidthPct As Single = 1.0 'percent
    Const ChartHeightPct As Single = 1.0
    Const ChartXPosPct As Single = 0.0  'percentage from left where graph starts
    Const ChartYPosPct As Single = 0.0  'percentage from top, etc.
    ''' <summary>
    ''' Pixel layout shared by the drawing methods. DrawGrid recomputes these, and LabelYAxis reuses
    ''' ChartXPos and ChartYPos as WriteNumber's draw position.
    ''' </summary>
    Dim ChartXPos As Short  'pixels represented by PctChartPos
    Dim ChartYPos As Short
    Dim ChartWidth As Short
    Dim ChartHeight As Short
    ''' <summary>
    ''' Pixel rows of the 80/60/40/20% value lines, set by DrawGrid and again by LabelYAxis.
    ''' </summary>
    Dim EightyPctPos As Short
    Dim SixtyPctPos As Short
    Dim FourtyPctPos As Short
    Dim TwentyPctPos As Short

    ''' <summary>
    ''' This method finds the max and min Y values to be used to scale the Y axis for the data, taking into
    ''' account contrast enhancement.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <remarks>
    ''' The x axis limits set by zooming should NOT be allowed for absorbance and transmittance. 
    ''' </remarks>
    Public Sub Autoscale(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short)
        'determine max and min values in data to be displayed
        Dim maxy As Single
        Dim miny As Single
        Dim j As Short
        Dim k As Short
        Dim mine As Short
        Dim numele As Short
        Dim z As Single
        Dim zmin As Single = 0.0
        Dim zmax As Single = 0.0
        Dim Interval As Single
        Dim MinX As Single
        Dim MaxX As Single
        Dim bothzero As Boolean

        Try
            ' Zoom limits apply only to spectra 0-7. Other SPC numbers always use their own range.
            If zoomon And aSPCNum < 8 Then
                MaxX = gHighWavelength
                MinX = gLowWavelength
            Else
                MinX = Spectra(aSPCNum).MinX
                ' MaxX = 0 marks that no upper limit is set. The element lookup below then
                ' supplies it.
                MaxX = 0 ' will use last element if MaxX = 0
            End If

            'This code rescales the grid width to account for the necessary labeling on the y axis.
            'The labeling on the y axis requires a different amount of width depending on the current font.
            'The correct adustment of the grid width should be done within the form handlers for the different forms where it is currently
            '   being handled, within the menu options that result in a need to adjust the grid width.
            gGridWidth = CShort(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)

            ' At least two points are needed. The proportional estimate below divides by the span
            ' from the first to the last wavelength.
            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            If MaxX = 0 Then 'need the last element or MaxY for integral has higher last values
                ' The upper limit comes from the ninth element from the end (NumPoints - 9), the
                ' same element the upper-bound search below compares against.
                MaxX = WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 8 - 1)
            End If

            'cannot use (MaxX - MinX), the x scale can be reversed
            Interval = MaxX - MinX
            'Autoscale requires an interval greater than 0
            If Interval = 0 Then Interval = 10

            'calculate first element of the datay array used to scale the y axis
            If WaveArray(aSPCNum, 0) <> MinX Then
                ' First guess of the lower element by linear interpolation over the wavelength
                ' span. Example: WaveArray 400..1000, NumPoints 300, MinX 550 gives (150 / 600) *
                ' 300 = 75.
                gLowerEle = CShort(((MinX - WaveArray(aSPCNum, 0)) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints))
                If gLowerEle < 0 Then gLowerEle = 0
                ' A guess that lands past MinX restarts the walk at element 1. The loop then stops
                ' at the first element at or above MinX.
                If WaveArray(aSPCNum, gLowerEle) > MinX Then gLowerEle = 1
                ' The walk expects some element to reach MinX. Otherwise the index leaves the
                ' array, and the error surfaces as the AutoScale exception.
                Do While WaveArray(aSPCNum, gLowerEle) < MinX
                    gLowerEle = CShort(gLowerEle + 1)
                Loop
            Else
                gLowerEle = 0
            End If

            'calculate last element used to scale the y axis
            If WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) <> MaxX Then
                gUpperEle = CShort(((WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) - MaxX) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 9) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints))
                ' A guess already above MaxX falls back to gLowerEle. The walk then stops at the
                ' first element within 0.4 of MaxX.
                If WaveArray(aSPCNum, gUpperEle) > MaxX Then gUpperEle = gLowerEle
                Do While WaveArray(aSPCNum, gUpperEle) < (MaxX - 0.4)
                    gUpperEle = CShort(gUpperEle + 1)
                Loop
            Else
                gUpperEle = CShort(Spectra(aSPCNum).NumPoints - 9)
            End If

            numele = gUpperEle - gLowerEle

            'This code ensures that the minimum possible interval for the autoscale is set to 10.
            'If it were set to 0, the scaling to (difileinnumpts - 1) would break down.
            'If It is too small, the graphics will show significant magnification of parts of the graph and will probably be undesireable.
            If Interval > 100000 Then Interval = 100000

            'Check for all values of the scan object equal to zero
            If (Spectra(aSPCNum).NumPoints = 0) Then Exit Sub

            'find the  max and min of all of the spectra
            mine = 0
            k = 0
            ' Reflectance view applies only to spectra 0-7 that are not flagged ReflectanceOff. It
            ' plots Data/Ref, or in absorbance view log10(Ref/Data). Example: Ref 100, Data 10
            ' gives 1.
            If (gViewReflectanceOn And (aSPCNum <= 7) And Not (Spectra(aSPCNum).ReflectanceOff)) Then

                If Not gViewAbsorbanceOn Then
                    ' Both extremes start at the first element's value. That lets the loop use
                    ' ElseIf, since one sample cannot then be a new maximum and a new minimum at
                    ' once.
                    If RefArray(aSPCNum, gLowerEle) <> 0 Then
                        zmin = DataArray(aSPCNum, gLowerEle) / RefArray(aSPCNum, gLowerEle)
                        zmax = DataArray(aSPCNum, gLowerEle) / RefArray(aSPCNum, gLowerEle)
                    Else
                        zmin = 1
                        zmax = 1
                    End If
                    For j = gLowerEle To gUpperEle
                        ' A zero reference gives 1 in the ratio view. In the absorbance view, zero
                        ' data or a non-positive ratio gives 0.
                        If RefArray(aSPCNum, j) <> 0 Then
                            z = DataArray(aSPCNum, j) / RefArray(aSPCNum, j)
                        Else
                            z = 1
                        End If
                        If z > zmax Then
                            zmax = z
                            k = j
                        ElseIf z < zmin Then
                            zmin = z
                            mine = j
                        End If
                    Next j
                Else
                    If DataArray(aSPCNum, gLowerEle) <> 0 Then
                        zmin = RefArray(aSPCNum, gLowerEle) / DataArray(aSPCNum, gLowerEle)
                        zmax = RefArray(aSPCNum, gLowerEle) / DataArray(aSPCNum, gLowerEle)
                        If zmin > 0 Then zmin = CSng(Math.Log10(zmin))
                        If zmax > 0 Then zmax = CSng(Math.Log10(zmax))
                    Else
                        zmin = 0
                        zmax = 0
                    End If
                    For j = gLowerEle To gUpperEle
                        If DataArray(aSPCNum, j) <> 0 Then
                            z = RefArray(aSPCNum, j) / DataArray(aSPCNum, j)
                            If z > 0 Then
                                z = CSng(Math.Log10(z))
                            Else
                                z = 0
                            End If
                        Else
                            z = 0
                        End If
                        If z > zmax Then
                            zmax = z
                            k = j
                        ElseIf z < zmin Then
                            zmin = z
                            mine = j
                        End If
                    Next j
                End If

            ElseIf aSPCNum < 8 Then
                If gViewCh1 Then
                    zmin = RefArray(aSPCNum, gLowerEle)
                    zmax = RefArray(aSPCNum, gLowerEle)
                    For j = gLowerEle To gUpperEle
                        If (RefArray(aSPCNum, j) > zmax) Then
                            zmax = RefArray(aSPCNum, j)
                            k = j
                        ElseIf (RefArray(aSPCNum, j) < zmin) Then
                            zmin = RefArray(aSPCNum, j)
                            mine = j
                        End If
                    Next j
                Else
                    zmin = DataArray(aSPCNum, gLowerEle)
                    zmax = DataArray(aSPCNum, gLowerEle)
                    For j = gLowerEle To gUpperEle
                        If DataArray(aSPCNum, j) > zmax Then
                            zmax = DataArray(aSPCNum, j)
                            k = j
                        ElseIf DataArray(aSPCNum, j) < zmin Then
                            zmin = DataArray(aSPCNum, j)
                            mine = j
                        End If
                    Next j
                End If
            End If

            miny = zmin
            maxy = zmax
            'Exlude possibility of no contrast enhancement in displayed data
            If maxy <= (miny + 0.00005) Then
                Select Case maxy
                    Case Is >= 10
                        maxy = maxy + 0.05
                    Case Is >= 1
                        maxy = maxy + 0.005
                    Case Is >= 0.1
                        maxy = maxy + 0.0005
                    Case Is >= 0.01
                        If maxy <= (miny + 0.000005) Then maxy = maxy + 0.00005
                    Case 0
                        If miny = 0 Then maxy = 0.0001
                End Select
            End If
            If (miny = 0.0 And maxy = 0.0) Then bothzero = True

            'if grid is manually set, then use manual grid min max settings 
            If Not gAutoScaleOnArray(MATHUTIL.FormFromSPCNum(aSPCNum)) Then
                miny = gManScaleMinYArray(MATHUTIL.FormFromSPCNum(gnSPCNum))
                maxy = gManScaleMaxYArray(MATHUTIL.FormFromSPCNum(gnSPCNum))
            End If

            'adjust gridmax and grid min 
            If maxy = miny Then
                ' Equal limits would divide by zero, so a fixed factor of 0.0001 flattens the
                ' curve instead.
                Spectra(aSPCNum).YScaleFactor = 0.0001
            Else
                ' Pixels per y unit. Example: gGridHeight 160 and limits 0..0.5 give 320.
                Spectra(aSPCNum).YScaleFactor = gGridHeight / (maxy - miny)
            End If

            Spectra(aSPCNum).MinY = zmin
            Spectra(aSPCNum).MaxY = zmax
            Spectra(aSPCNum).GridMinY = miny
            Spectra(aSPCNum).GridMaxY = maxy

        Catch ex As Exception
            Throw New Exception("AutoScale", ex)
        End Try

    End Sub

    ''' <summary>
    ''' This method calculates the pixel positions that will be used to draw the data.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <remarks></remarks>
    Public Sub CalcDraw(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short)
        Dim selectedNumPts As Short
        Dim y As Double
        Dim ratio As Single
        Dim basecoord As Single

        Try
            ' basecoord is the pixel row where the value 0 would fall, so y = LowerGridPos - (v -
            ' GridMinY) * YScaleFactor. Example: LowerGridPos 180, GridMinY 0.2, scale 400 give
            ' basecoord 260. Then v = 0.2 plots at 180, the bottom line, and v = 0.7 plots at 60.
            basecoord = Spectra(aSPCNum).LowerGridPos + Spectra(aSPCNum).GridMinY * Spectra(aSPCNum).YScaleFactor
            If (gViewReflectanceOn = True And aSPCNum <= 7) And Not (Spectra(aSPCNum).ReflectanceOff) Then

                For i As Short = 0 To Spectra(aSPCNum).NumPoints - 1

                    ' These ratio rules must match the ones in Autoscale, or the plotted values
                    ' will not fit the limits computed there.
                    If Not gViewAbsorbanceOn Then
                        If RefArray(aSPCNum, i) <> 0.0 Then
                            ratio = DataArray(aSPCNum, i) / RefArray(aSPCNum, i)
                        Else
                            ratio = 1.0
                        End If
                    Else
                        If DataArray(aSPCNum, i) <> 0.0 Then
                            ratio = RefArray(aSPCNum, i) / DataArray(aSPCNum, i)
                            If ratio > 0 Then
                                ratio = CSng(Math.Log10(ratio))
                            Else
                                ratio = 0
                            End If
                        Else
                            ratio = 0.0
                        End If
                    End If

                    y = basecoord - ratio * Spectra(aSPCNum).YScaleFactor
                    ' Clamping to +/-30000 keeps CShort inside the Short range when a tiny scale
                    ' span sends a point far off the grid.
                    If Math.Abs(y) < 30000 Then
                        ValY(i) = CShort(y)
                    Else
                        If y > 0 Then
                            ValY(i) = 30000
                        Else
                            ValY(i) = -30000
                        End If
                    End If

                Next

            Else

                ' Every point is converted. DrawDataOnChart chooses which of them fall in the
                ' visible range.
                selectedNumPts = Spectra(aSPCNum).NumPoints - 1

                For i As Short = 0 To selectedNumPts

                    If gViewCh1 Then
                        y = basecoord - (RefArray(aSPCNum, i) * Spectra(aSPCNum).YScaleFactor)
                    Else
                        y = basecoord - (DataArray(aSPCNum, i) * Spectra(aSPCNum).YScaleFactor)
                    End If

                    If Math.Abs(y) < 30000 Then
                        ValY(i) = CShort(y)
                    Else
                        If y > 0 Then
                            ValY(i) = 30000
                        Else
                            ValY(i) = -30000
                        End If
                    End If

                Next

            End If

        Catch ex As Exception
            Throw New Exception("CalcDraw", ex)
        End Try

    End Sub

    ''' <summary>
    ''' This method draws the chart to the screen.  The chart consists of a grid, a plot of the data, the x and y scales.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <remarks></remarks>
    Public Sub DrawDataOnChart(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short)
        Dim i As Short
        Dim maxnumptsselect As Short

        Dim MinX As Single
        Dim MaxX As Single
        Dim lptr As Short
        Dim px As Single

        'create a pen that will be used to draw the data line segments
        Dim Pn As New Pen(Drawing.Color.Black)
        Try
            If Spectra(aSPCNum).NumPoints <= 0 Then Exit Sub

            If zoomon And aSPCNum < 8 Then
                MaxX = gHighWavelength
                MinX = gLowWavelength
            Else
                MinX = Spectra(aSPCNum).MinX
                MaxX = Spectra(aSPCNum).MaxX
            End If

            lptr = Spectra(aSPCNum).LeftGridPos
            gStartElement = 0

            ' gStartElement becomes the first element at or above MinX, and gEndElement the last
            ' at or below MaxX.
            Do While (WaveArray(aSPCNum, gStartElement) < MinX)
                gStartElement = CShort(gStartElement + 1)
            Loop

            gEndElement = CShort(Spectra(aSPCNum).NumPoints - 1)

            Do While (MaxX < WaveArray(aSPCNum, gEndElement))
                gEndElement = CShort(gEndElement - 1)
            Loop

            maxnumptsselect = CShort(gEndElement - gStartElement)
            ' A single visible element would give zero segments, so at least 1 is used as the
            ' divisor.
            If maxnumptsselect = 0 Then maxnumptsselect = 1

            'this is the number of pixels between grid divisions
            gPixPerElement = CSng(gGridWidth / maxnumptsselect)

            px = CSng(gStartElement * gPixPerElement)
            ' With start 40, 1.5 pixels per element and LeftGridPos 60, the offset is 0 and
            ' element 40 lands at x = 60.
            gLeftGridPosMinusOffset = lptr - px

            'select the color of the pen based on SPC number to be displayed
            Pn.Color = SelectColorBySPC(aSPCNum)

            'create a line segment and draw it connecting the datapoints
            '       the datapoint i given by (X:i,ValY(i)) (X:i+1,ValY(i+1))
            If gEndElement > 247 Then gEndElement = 247
            For i = gStartElement To gEndElement - 1
                aGraphicContext.DrawLine(Pn, CInt((i * gPixPerElement) + gLeftGridPosMinusOffset), CInt(ValY(i)), CInt(((i + 1) * gPixPerElement) + gLeftGridPosMinusOffset), CInt(ValY((i + 1))))
            Next i

        Catch ex As Exception
            ' Logs the failing segment index and the ValY size before rethrowing.
            FILEUTIL.DebugLogWriteLine("DrawDataOnChart: j=" & i & " ValY siz=" & ValY.GetLength(0) & " SPC=" & aSPCNum, ETrace.eBreif)
            Throw New Exception("DrawDataOnChart", ex)
        Finally
            If Not (IsNothing(Pn)) Then Pn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' This method draws the grid for the chart.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <remarks></remarks>
    Public Sub DrawGrid(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short)

        Dim br As Brush
        Dim alScans As ArrayList = gScanData.GetScansAL
        Dim X As String
        Dim pn4 As New Pen(Drawing.Color.Blue)
        Dim cleanwidth As Short
        Dim cleani As Short
        Dim cleanright As Short
        Dim cleany As Short
        Dim textx As Integer
        Dim texty As Integer
        Dim s As Short
        Dim Scan As ScansData.ScanObject
        Dim str As String
        Dim ts As Short
        Dim chy As Short
        Dim BlackBrush As Brush = New SolidBrush(Color.Black)
        Dim fnt As New Font("Arial", 11, FontStyle.Regular)
        Try
            ChartXPos = CShort(ChartXPosPct * gMainForm.pbScanChart.Width)
            ChartYPos = CShort(ChartYPosPct * gMainForm.pbScanChart.Height)
            ChartWidth = CShort(ChartWidthPct * gMainForm.pbScanChart.Width)
            ChartHeight = CShort(ChartHeightPct * gMainForm.pbScanChart.Height)
            If ChartHeight * 2.75 < ChartWidth Then
                cleanwidth = CShort(ChartHeight * 2.75)
            Else
                cleanwidth = ChartWidth
            End If


            ts = CShort(aGraphicContext.MeasureString("0", fnt).Height)
            ' The left margin is the width of the widest y label format, so WriteNumber's text
            ' fits left of the grid. The right margin leaves room for a three-digit x label at the
            ' last tick.
            cleani = CShort(ChartXPos + aGraphicContext.MeasureString(" -0.000E+00", fnt).Width)
            cleanright = CShort(ChartXPos + ChartWidth - aGraphicContext.MeasureString("000", fnt).Width)
            cleany = ChartYPos + ts
            ' The bottom reserves three text lines: x tick values at LowerGridPos, then the two
            ' legend rows.
            chy = CShort(ChartYPos + ChartHeight) - 3 * ts

            ' Every spectrum gets the same grid rectangle, so later code may read the positions
            ' from any entry, as the index view does with eSPC.Ratio.
            For s = 0 To gMaxNumSpectra - 1
                Spectra(s).LeftGridPos = cleani
                Spectra(s).RightGridPos = cleanright
                Spectra(s).UpperGridPos = cleany
                Spectra(s).LowerGridPos = chy
            Next s

            gGridHeight = Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos
            ' Named by value, not by position: y grows downward, so the 80% value line lies 20%
            ' below the top. Example: UpperGridPos 20, gGridHeight 160 give 52, 84, 116 and 148.
            EightyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.2)
            SixtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.4)
            FourtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.6)
            TwentyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.8)

            textx = cleani
            texty = ChartYPos

            ' Create string to draw to the screen.
            If aSPCNum < 8 Then

                If Not processing Then
                    If gViewReflectanceOn Then
                        If gViewAbsorbanceOn Then
                            If gDarkCorrectionOn Then
                                aGraphicContext.DrawString("Absorbance (DC on)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            Else
                                aGraphicContext.DrawString("Absorbance (DC off)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            End If
                        Else
                            If gDarkCorrectionOn Then
                                aGraphicContext.DrawString("Refl/Transm. (DC on)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            Else
                                aGraphicContext.DrawString("Refl/Transm. (DC off)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            End If
                        End If
                    Else
                        If gDarkCorrectionOn Then
                            If gViewCh1 Then
                                aGraphicContext.DrawString("CH A (DC on)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            Else
                                aGraphicContext.DrawString("CH B (DC on)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            End If
                        Else
                            If gViewCh1 Then
                                aGraphicContext.DrawString("CH A (DC off)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            Else
                                aGraphicContext.DrawString("CH B (DC off)", fnt, BlackBrush, CSng(textx), CSng(texty))
                            End If
                        End If
                    End If

                Else 'processing SPCs have different types
                    ' In processing mode the label depends on Spectra(2).SpectraType, whatever
                    ' aSPCNum is.
                    Select Case Spectra(2).SpectraType
                        Case 1
                            str = "(Reflectance)"
                        Case 2
                            str = "(Raw Data)"
                        Case Else
                            str = "(Reference)"
                    End Select
                    Select Case gMathOp
                        Case 1
                            aGraphicContext.DrawString("ADD " & str, fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 2
                            aGraphicContext.DrawString("SUBTRACT " & str, fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 3
                            aGraphicContext.DrawString("MULTIPLY " & str, fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 4
                            aGraphicContext.DrawString("DIVIDE " & str, fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 5
                            aGraphicContext.DrawString("TRANSFORM " & str, fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 7
                            aGraphicContext.DrawString("AVERAGE (" & gFilesToAverage & ")", fnt, BlackBrush, CSng(textx), CSng(texty))
                        Case 6
                            aGraphicContext.DrawString("DERIVATIVE (" & gDerivnumber & ")", fnt, BlackBrush, CSng(textx), CSng(texty))
                    End Select
                End If


                'add used to display string of num buffers in the average. 
                texty = CShort(ChartYPos + ChartHeight) - (ts * 2)
                textx = ChartXPos + 10
                If Not processing Then
                    ' Display current buffer array on graph
                    For s = 0 To gGraphedBuffersArrayList.Count - 1
                        X = "ID:" & gGraphedBuffersArrayList.Item(s).ToString

                        ' The list items are indices into the scan list returned by GetScansAL.
                        Scan = CType(alScans.Item(CInt(gGraphedBuffersArrayList.Item(s))), ScansData.ScanObject)
                        If Scan.mypFileName <> "" Then
                            X &= ", " & IO.Path.GetFileName(Scan.mypFileName)
                        Else
                            ' Without a file name the entry shows the last 11 characters of the
                            ' scan date.
                            X &= ", " & Right(Scan.mypDate, 11) & "  " 'add a little space for maybe a 13th char
                        End If

                        br = New SolidBrush(SelectColorBySPC(s))
                        aGraphicContext.DrawString(X, fnt, br, CSng(textx), CSng(texty))
                        br.Dispose()
                        If s >= 3 Then Exit For
                        textx = CInt(textx + (aGraphicContext.MeasureString(X, fnt).Width + 5.0F))
                    Next

                    texty = CShort(ChartYPos + ChartHeight) - (ts * 1)
                    textx = ChartXPos + 10
                    ' Second legend row: entries from index 4 on, with no limit on count.
                    For s = 4 To gGraphedBuffersArrayList.Count - 1
                        X = "ID:" & gGraphedBuffersArrayList.Item(s).ToString

                        Scan = CType(alScans.Item(CInt(gGraphedBuffersArrayList.Item(s))), ScansData.ScanObject)
                        If Scan.mypFileName <> "" Then
                            X &= ", " & IO.Path.GetFileName(Scan.mypFileName)
                        Else
                            X &= ", " & Right(Scan.mypDate, 11) & "  " 'add a little space for maybe a 13th char
                        End If

                        br = New SolidBrush(SelectColorBySPC(s))
                        aGraphicContext.DrawString(X, fnt, br, CSng(textx), CSng(texty))
                        br.Dispose()
                        textx = CInt(textx + (aGraphicContext.MeasureString(X, fnt).Width + 5.0F))
                    Next
                Else
                    If gMathOp = 7 Then
                        ' Display average stats
                        If gShowStdError Then
                            X = "Plus std. deviation"
                            br = New SolidBrush(SelectColorBySPC(0))
                            aGraphicContext.DrawString(X, fnt, br, CSng(textx), CSng(texty))
                            br.Dispose()

                            texty += ts
                            X = "Averaged value"
                            br = New SolidBrush(SelectColorBySPC(2))
                            aGraphicContext.DrawString(X, fnt, br, CSng(textx), CSng(texty))
                            br.Dispose()

                            texty += ts
                            X = "Minus std. deviation"
                            br = New SolidBrush(SelectColorBySPC(1))
                            aGraphicContext.DrawString(X, fnt, br, CSng(textx), CSng(texty))
                            br.Dispose()
                        End If
                    ElseIf gMathOp <> 6 Then
                        X = gBiMathNameArray(0)
                        X &= " " & gBiMathNameArray(1)
                        ' Removes trailing commas and spaces left when the second name is empty.
                        X = X.TrimEnd(New Char() {","c, " "c}) ' trim "," at end
                        aGraphicContext.DrawString(X, fnt, BlackBrush, CSng(textx), CSng(texty))
                    End If
                End If

            End If

            'create the rectangle in which we will display the data
            aGraphicContext.DrawRectangle(pn4, cleani, cleany, CShort(cleanright - cleani), CShort(chy - cleany))

            pn4.Color = Drawing.Color.Blue
            aGraphicContext.DrawLine(pn4, CInt(Spectra(aSPCNum).LeftGridPos), CInt(EightyPctPos), CInt(Spectra(aSPCNum).RightGridPos), CInt(EightyPctPos))
            aGraphicContext.DrawLine(pn4, CInt(Spectra(aSPCNum).LeftGridPos), CInt(SixtyPctPos), CInt(Spectra(aSPCNum).RightGridPos), CInt(SixtyPctPos))
            aGraphicContext.DrawLine(pn4, CInt(Spectra(aSPCNum).LeftGridPos), CInt(FourtyPctPos), CInt(Spectra(aSPCNum).RightGridPos), CInt(FourtyPctPos))
            aGraphicContext.DrawLine(pn4, CInt(Spectra(aSPCNum).LeftGridPos), CInt(TwentyPctPos), CInt(Spectra(aSPCNum).RightGridPos), CInt(TwentyPctPos))

        Catch ex As Exception
            Throw New Exception("DrawGrid", ex)
        Finally
            'to reduce memory leaks, pen and font classes need to be disposed
            If Not IsNothing(pn4) Then pn4.Dispose()
            If Not IsNothing(fnt) Then fnt.Dispose()
            If Not IsNothing(BlackBrush) Then BlackBrush.Dispose()
            If Not IsNothing(br) Then br.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' This method draws the x scale for the chart.  It also calls code to draw the units for the x scale.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <param name="aXXAxisLabel">String containing the label for the x axis</param>
    ''' <remarks></remarks>
    Public Sub DrawScale(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short, ByRef aXXAxisLabel As String)
        Dim RL As Short
        Dim cleani As Integer
        Dim ov As Integer
        Dim ThisElement As Integer
        Dim i As Integer
        Dim maxnumptsselect As Short
        Dim startel As Short

        Dim TexCX As Single
        Dim ln As Single
        Dim past As Integer
        Dim wn As String
        Dim MinX As Single
        Dim MaxX As Single
        Dim interval As Single
        Dim zzIntval As Single
        Dim wavestart As Single

        'Create a pen that will be used to draw the line for the x axis.
        Dim pn2 As New Pen(Drawing.Color.Black)
        'Create a font that will be used to display the labels for the x axis.
        Dim fnt As New Font("Arial", 11, FontStyle.Regular)
        Dim br As Brush = New SolidBrush(Drawing.Color.Black)
        Try
            'MinX and MaxX are used for scaling the x axis
            If zoomon And aSPCNum < 8 Then
                MaxX = gHighWavelength
                MinX = gLowWavelength
            Else
                MinX = Spectra(aSPCNum).MinX
                MaxX = Spectra(aSPCNum).MaxX
            End If

            'the grid coords are already set...using them to redo variable gGridWidth
            gGridWidth = CShort(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)

            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            ' Same MaxX = 0 rule as Autoscale, but here the true last element supplies the limit.
            If MaxX = 0 Then 'need the last element or MaxY for integral has higher last values
                MaxX = WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1)
            End If

            'cannot use (MaxX - MinX) , the x scale can be reversed
            interval = MaxX - MinX
            'Autoscale requires an interval greater than 0
            If interval = 0 Then interval = 10

            'calculate first element of the datay array used to scale the y axis
            If WaveArray(aSPCNum, 0) <> MinX Then
                gLowerEle = CShort(((MinX - WaveArray(aSPCNum, 0)) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints))
                If gLowerEle < 0 Then gLowerEle = 0
                If WaveArray(aSPCNum, gLowerEle) > MinX Then gLowerEle = 1
                Do While WaveArray(aSPCNum, gLowerEle) < MinX
                    gLowerEle = CShort(gLowerEle + 1)
                Loop
            Else
                gLowerEle = 0
            End If

            'calculate last element used to scale the y axis
            If WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) <> MaxX Then
                gUpperEle = CShort(((WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - MaxX) / (WaveArray(aSPCNum, Spectra(aSPCNum).NumPoints - 1) - WaveArray(aSPCNum, 0)) * Spectra(aSPCNum).NumPoints))
                If WaveArray(aSPCNum, gUpperEle) > MaxX Then gUpperEle = gLowerEle
                Do While WaveArray(aSPCNum, gUpperEle) < (MaxX - 0.4)
                    gUpperEle = CShort(gUpperEle + 1)
                Loop
            Else
                gUpperEle = CShort(Spectra(aSPCNum).NumPoints - 1)
            End If

            maxnumptsselect = CShort(gUpperEle - gLowerEle)

            'This code ensures that the minimum possible interval for the autoscale is set to 10.
            'If it were set to 0, the scaling to (difileinnumpts - 1) would break down.
            'If It is too small, the graphics will show significant magnification of parts of the graph and will probably be undesireable.
            If interval > 100000 Then interval = 100000

            'to find a suitable interval
            zzIntval = MATHUTIL.FindInterval(interval)

            ' Ticks run up to the first multiple of zzIntval above MaxX. Example: MaxX 1000,
            ' zzIntval 100 give i = 11. A first wavelength of 402 gives ThisElement 5, so the
            ' first tick is at 500.
            i = CInt(Int(MaxX / zzIntval) + 1)
            startel = 0
            Do While WaveArray(aSPCNum, startel) < MinX
                startel = CShort(startel + 1)
            Loop
            ThisElement = CInt(Int(WaveArray(aSPCNum, startel) / zzIntval) + 1)

            ' Avoid divide by 0 error
            If maxnumptsselect = 0 Then maxnumptsselect = 1
            ' ov is the pixel offset of element gLowerEle - 1. In the cleani formula below it
            ' makes element e land at (e - gLowerEle) / n * gGridWidth + LeftGridPos + 1, so
            ' gLowerEle sits on the left edge.
            ov = CInt((gLowerEle - 1) / maxnumptsselect * gGridWidth)

            ' Look for first interval on screen
            'avoid round off errors
            If WaveArray(aSPCNum, startel) = ((ThisElement - 1) * zzIntval) Then
                ThisElement = ThisElement - 1
            End If

            'draw vertical lines from divisions on x axis up through grid and 
            'label each vertical line with SMALLEST wavelength value intersected by the grid line.
            Do While ThisElement < i

                past = CInt(ThisElement * zzIntval)

                ' Coarse search in steps of 40 elements. On overshooting the array end it backs
                ' off 39 and finishes in single steps.
                Do While (WaveArray(aSPCNum, startel) < past) And (startel < (Spectra(aSPCNum).NumPoints - 1))
                    'speed up the process of closing in
                    startel = CShort(startel + 40)
                    If startel > (Spectra(aSPCNum).NumPoints - 1) Then
                        startel = CShort(startel - 39)
                        Do While (WaveArray(aSPCNum, startel) < past) And (startel < (Spectra(aSPCNum).NumPoints - 1))
                            startel = CShort(startel + 1)
                        Loop
                    End If
                Loop

                'step back so the start element is a data point to the left of the tick
                Do While (WaveArray(aSPCNum, startel) > past) And (startel > 7)
                    startel = CShort(startel - 7)
                Loop

                'used to adjust the width of the gridlines to more closely match the output sent directly to the printer.
                Do While (WaveArray(aSPCNum, startel) < (past - 0.3)) And (startel < (Spectra(aSPCNum).NumPoints - 1))
                    startel = CShort(startel + 1)
                Loop

                ' Find the x-o in wavearray 
                If startel <> 0 Then wavestart = WaveArray(aSPCNum, startel) - WaveArray(aSPCNum, startel - 1)

                If startel <> 0 And wavestart <> 0 Then
                    ' TexCX is the fraction of one sample step between the tick value and element
                    ' startel, so the tick line is interpolated between samples. Example: samples
                    ' 498.8 and 501.2 with a tick at 500 give 1.2 / 2.4 = 0.5 element to the left.
                    TexCX = (WaveArray(aSPCNum, startel) - past) / wavestart
                Else
                    TexCX = 0
                End If

                ' Let cleani be the pixel value corresponding to the next 
                ' tick of interest on the display.
                cleani = CInt(((startel - 1 - TexCX) / maxnumptsselect * gGridWidth) + Spectra(aSPCNum).LeftGridPos - ov + 1)

                ' Exceed the right hand side of the graticule, so don't show a partial.
                If cleani > Spectra(aSPCNum).RightGridPos Then Exit Do

                'Dont draw x axis values and grid for charts not being displayed
                If aSPCNum < 11 Then
                    aGraphicContext.DrawLine(pn2, cleani, CInt(Spectra(aSPCNum).UpperGridPos), cleani, CInt(Spectra(aSPCNum).LowerGridPos))
                    RL = CShort(Int(Len(Str(Int(WaveArray(aSPCNum, startel)))) * ln))

                    ' Str puts a leading space before non-negative numbers. LTrim removes it, so
                    ' the centring below measures only the digits.
                    wn = LTrim(Str(past))
                    aGraphicContext.DrawString(wn, fnt, br, CSng(cleani - (aGraphicContext.MeasureString(wn, fnt).Width) / 2), CSng((Spectra(aSPCNum).LowerGridPos)))
                End If

                ThisElement = ThisElement + 1

            Loop

            If aXXAxisLabel = "" Then
                If WaveArray(aSPCNum, 1) < 3000 Then
                    aXXAxisLabel = "Wavelength (nm)"
                Else
                    aXXAxisLabel = "Wavenumbers (cm-1)"
                End If
            End If

            aXXAxisLabel = ""

        Catch ex As Exception
            Throw New Exception("DrawScale", ex)
        Finally
            'Ensure that the pen, font, and brush have been disposed.
            If Not IsNothing(pn2) Then pn2.Dispose()
            If Not IsNothing(br) Then br.Dispose()
            If Not IsNothing(fnt) Then fnt.Dispose()
        End Try

    End Sub

    Public Function Format4Places(ByRef InNum As Single) As String
        Dim fmtstr As String
        ' The tests use the signed value, so every negative input falls through to the exponent
        ' format.
        Dim testval As Single = InNum
        If testval = 0 Then
            fmtstr = "0.0"
        ElseIf testval >= 100000 Then
            fmtstr = "#.###E+00"
        ElseIf testval >= 1000 Then
            ' Example: 1234.56 gives "1235". In the "#.#####" range, 0.5 gives ".5" because #
            ' shows no leading zero.
            fmtstr = "######"
        ElseIf testval >= 100 Then
            fmtstr = "###.###"
        ElseIf testval >= 10 Then
            fmtstr = "##.####"
        ElseIf testval >= 1 Then
            fmtstr = "#.#####"
        ElseIf testval >= 0.1 Then
            fmtstr = "#.#####"
        ElseIf testval >= 0.001 Then
            fmtstr = "#.#####"
        Else
            fmtstr = "#.###E+00"
        End If

        Format4Places = Format(InNum, fmtstr)
    End Function

    ''' <summary>
    ''' This method labels both limits of the y axis. 
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <remarks></remarks>
    Public Sub LabelYAxis(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short)

        Dim br As Brush = New SolidBrush(Color.Black)
        Dim yAxisValueFrom0to10 As Single
        Dim trialOvOffset As Short
        Dim wypos As Single
        Dim stpos As Single
        'workaround for opaque mode for text
        Dim br2 As Brush = New SolidBrush(gMainForm.pbScanChart.BackColor)
        Dim fnt As New Font("Arial", 11, FontStyle.Regular)

        Try
            ' With both limits zero there is nothing to label. Autoscale normally widens that
            ' case, so it arises mainly from manual limits.
            If Spectra(aSPCNum).GridMinY = 0 And Spectra(aSPCNum).GridMaxY = 0 Then Exit Sub
            trialOvOffset = CShort(aGraphicContext.MeasureString("8", fnt).Height / 2)
            ' Text is drawn without an opaque background, so the old label column is painted over
            ' with the picture box colour first.
            aGraphicContext.FillRectangle(br2, 0, CInt(Spectra(aSPCNum).UpperGridPos - trialOvOffset) + 25, CInt(Spectra(aSPCNum).LeftGridPos - 75), CInt(Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos - trialOvOffset) + 25)

            'find y axis values for ten percent to do autoscale
            wypos = Spectra(aSPCNum).GridMinY
            stpos = Spectra(aSPCNum).GridMaxY

            'the grid coords are already set...using them to redo variable gGridHeight
            gGridHeight = Spectra(aSPCNum).LowerGridPos - Spectra(aSPCNum).UpperGridPos
            EightyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.2)
            SixtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.4)
            FourtyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.6)
            TwentyPctPos = CShort(Spectra(aSPCNum).UpperGridPos + gGridHeight * 0.8)

            ' only label y axis once 
            If aSPCNum < 8 Then
                ' ChartXPos and ChartYPos are module fields that WriteNumber reads as its draw
                ' position. This method overwrites them before each number. DrawGrid recomputes
                ' them on its next call.
                ChartXPos = 5
                ChartYPos = 0
                If gViewReflectanceOn Then
                    If gViewAbsorbanceOn Then
                        aGraphicContext.DrawString("log Io/I", fnt, br, CSng(ChartXPos), CSng(ChartYPos))
                    Else
                        aGraphicContext.DrawString("I/Io", fnt, br, CSng(ChartXPos), CSng(ChartYPos))
                    End If
                End If
            End If

            'gridmaxy
            ChartYPos = Spectra(aSPCNum).UpperGridPos
            ' The top label sits at the grid top. The middle labels are raised half a text height
            ' to centre on their lines. The bottom label is raised 1.8 half-heights to stay above
            ' the x values.
            yAxisValueFrom0to10 = stpos
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)
            'eight percent
            ChartYPos = CShort(EightyPctPos - trialOvOffset)
            ' Label values are evenly spaced between the grid limits. Example: limits 0..0.5 give
            ' 0.5, 0.4, 0.3, 0.2, 0.1 and 0.
            yAxisValueFrom0to10 = CSng(wypos + ((stpos - wypos) * 0.8))
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)
            'sixty percent
            ChartYPos = CShort(SixtyPctPos - trialOvOffset)
            yAxisValueFrom0to10 = CSng(wypos + ((stpos - wypos) * 0.6))
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)
            'fourty percent
            ChartYPos = CShort(FourtyPctPos - trialOvOffset)
            yAxisValueFrom0to10 = CSng(wypos + ((stpos - wypos) * 0.4))
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)
            'twenty percent
            ChartYPos = CShort(TwentyPctPos - trialOvOffset)
            yAxisValueFrom0to10 = CSng(wypos + ((stpos - wypos) * 0.2))
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)
            'gridminy
            ChartYPos = CShort(Spectra(aSPCNum).LowerGridPos - trialOvOffset * 1.8)
            yAxisValueFrom0to10 = wypos
            WriteNumber(aGraphicContext, yAxisValueFrom0to10, stpos, wypos)

        Catch ex As Exception
            Throw New Exception("LabelYAxis", ex)
        Finally
            If Not IsNothing(br2) Then br2.Dispose()
            If Not IsNothing(br) Then br.Dispose()
            If Not IsNothing(fnt) Then fnt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' This method labels the y axis ChartXPos,ChartYPos=y+tv\2.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="valu">representing the value to be displayed</param>
    ''' <param name="gridmaxy">value of the maximum y value</param>
    ''' <param name="gridminy">value of the minimum y value</param>
    ''' <remarks>ChartXPos,ChartYPos=y+tv\2.</remarks>
    Public Sub WriteNumber(ByRef aGraphicContext As System.Drawing.Graphics, ByVal valu As Single, ByVal gridmaxy As Single, ByVal gridminy As Single)

        ' Values within a millionth of the span are shown as 0. This hides float residue from the
        ' percentage steps, for example 1.5E-08 on a span of 1.
        If System.Math.Abs(valu) <= ((gridmaxy - gridminy) / 1000000.0F) Then valu = 0.0
        Dim br As Brush = New SolidBrush(Color.Black)
        Dim fnt As New Font("Arial", 11, FontStyle.Regular)
        Dim v1 As String
        Dim f As Boolean
        ' Values below 0.1 or above 9999 in magnitude use exponent form. Zero never does.
        f = (CDbl(System.Math.Abs(valu)) < 0.1) Or (CDbl(System.Math.Abs(valu)) > 9999.0#)
        If (valu <> 0.0#) And f Then

            aGraphicContext.DrawString((valu.ToString("#.##E+00")), fnt, br, CSng(ChartXPos + 2), CSng(ChartYPos))

        Else

            ' v1 is never assigned, so FormatNumber receives no units text and adds only padding.
            aGraphicContext.DrawString(FormatNumber(valu, v1), fnt, br, CSng(ChartXPos + 2), CSng(ChartYPos))

        End If

        br.Dispose()
        fnt.Dispose()
    End Sub

    ''' <summary>
    ''' This method returns the a string representing value conversion using scientific notations
    ''' </summary>
    ''' <param name="anVal">the value to be displayed</param>
    ''' <param name="astrUnits">any units</param>
    ''' <returns>string representation of value</returns>
    ''' <remarks> </remarks>
    Public Function FormatNumber(ByRef anVal As Single, ByRef astrUnits As String) As String

        Dim result As String

        Dim RightSpace As Short = 0
        Dim fmt As String
        Dim s As String = ""
        Dim units As String

        ' Units text is cut to at most 9 characters.
        If Not (Len(astrUnits) <= 9) Then
            units = Left(astrUnits, 9)
        Else
            units = astrUnits
        End If
        'select the fmt string 
        'Positive and negative numbers for +/-####:
        Dim testval As Single = Math.Abs(anVal)
        ' The leading spaces in these formats are literal padding that keeps the labels roughly
        ' aligned. The sign, when present, is added before them.
        If (testval = 0.0) Then
            fmt = "   0.0 "
        ElseIf (testval >= 100000.0) Then
            fmt = "#.##E+00" '6 chars
        ElseIf (testval >= 1000.0) Then
            fmt = " #####" '6 chars
        ElseIf (testval >= 100.0) Then
            fmt = "  ###.#" '7
        ElseIf (testval >= 10.0) Then
            fmt = "  ##.##" '7 chars
        ElseIf (testval >= 1.0) Then
            fmt = "  #.###" '7
        ElseIf (testval >= 0.1) Then
            fmt = " #.####" '7
        ElseIf (testval >= 0.001) Then
            fmt = "#.#####" ' 7
        Else
            fmt = "#.##E+00"
        End If

        s = anVal.ToString(fmt)

        'look for white space from 0 to 9
        If 10 - Len(fmt) > 0 Then
            RightSpace = CShort(10 - Len(fmt))
            If (units = " cm-1") Then
                If (RightSpace >= 4) Then
                    RightSpace = CShort(RightSpace - 3)
                End If
            End If
        End If

        result = s & units & Space(RightSpace)

        FormatNumber = result

    End Function

    ''' <summary>
    ''' This method returns the color for the data display based on the spc number.
    ''' </summary>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <returns>Color for for specified spectra enumeration number</returns>
    ''' <remarks></remarks>
    Public Function SelectColorBySPC(ByVal aSPCNum As Object) As Color

        SelectColorBySPC = Color.Black
        ' The first matching case wins. The same colour set serves list positions in the legend
        ' and SPC numbers for the curves.
        Select Case aSPCNum
            Case 0
                SelectColorBySPC = Color.Blue
            Case 1
                SelectColorBySPC = Color.Yellow
            Case 2
                SelectColorBySPC = Color.Black
            Case 3
                SelectColorBySPC = Color.Red
            Case 4
                SelectColorBySPC = Color.GreenYellow
            Case 5
                SelectColorBySPC = Color.Gray
            Case 6
                SelectColorBySPC = Color.Cyan
            Case 7
                SelectColorBySPC = Color.Magenta
            Case eSPC.Ratio
                SelectColorBySPC = Color.Blue
            Case eSPC.NormDif
                SelectColorBySPC = Color.Yellow
            Case eSPC.Experimental
                SelectColorBySPC = Color.Black
            Case eSPC.DerivKin
                SelectColorBySPC = Color.Red
            Case eSPC.Integral
                SelectColorBySPC = Color.GreenYellow
            Case eSPC.Average
                SelectColorBySPC = Color.Brown
            Case eSPC.ScanMax
                SelectColorBySPC = Color.BlueViolet
            Case eSPC.ScanMin
                SelectColorBySPC = Color.Magenta
            Case Else
                SelectColorBySPC = Color.Black
        End Select

    End Function

    ''' <summary>
    ''' This method shows the spectra scan and labels each spectra if multiple views are selected.
    ''' </summary>
    ''' <param name="aGraphicContext">graphic context for chart area</param>
    ''' <param name="aSPCNum">spectra enumeration number, identifies the sample and data type to be shown</param>
    ''' <param name="XAxisLabel">not used - ""</param>
    ''' <remarks></remarks>
    Public Sub ShowSpectra(ByRef aGraphicContext As System.Drawing.Graphics, ByRef aSPCNum As Short, ByRef XAxisLabel As String)
        Dim s As Short
        'graphs the stats - The graph is of the min and max datapoints for all scans since the scanhead was last moved.
        Dim b4b As Single
        Dim r850 As Single
        Dim ze As Single
        Dim Startel As Short

        'if gMarkerToView <> -1 then gMarkerView has not been set to the correct value
        If gMarkerToView = -1 Then gMarkerToView = aSPCNum

        If Spectra(aSPCNum).NumPoints = 0 Then
            Exit Sub
        End If

        ' Startel is where the drawn group begins. Index spectra above 7, other than Experimental,
        ' draw alone. Otherwise the group starts at gStartSPCNum and may lie above aSPCNum, which
        ' selects the wrap-around branch below.
        If ((aSPCNum > 7) And (aSPCNum <> eSPC.Experimental)) Then
            Startel = aSPCNum
        Else
            Startel = gStartSPCNum
        End If

        'draw the grid
        DrawGrid(aGraphicContext, aSPCNum)
        'draw the scale
        DrawScale(aGraphicContext, aSPCNum, XAxisLabel)

        ' Wrap-around group: Startel..7 are drawn, then 0..aSPCNum. Each keeps its own Autoscale
        ' limits, so these curves do not share a y scale.
        If (Startel > aSPCNum) Then

            'Find max and min of all spcs, say obtained for baseline and water
            For s = Startel To 7
                ' Each spectrum is scaled, converted to pixels and drawn in that order. CalcDraw
                ' needs the limits Autoscale has just stored.
                Autoscale(aGraphicContext, s)
                CalcDraw(aGraphicContext, s)
                DrawDataOnChart(aGraphicContext, s)
            Next s
            For s = 0 To aSPCNum
                Autoscale(aGraphicContext, s)
                If (s = aSPCNum) Then LabelYAxis(aGraphicContext, gMarkerToView)
                CalcDraw(aGraphicContext, s)
                DrawDataOnChart(aGraphicContext, s)
            Next s

        Else

            'Find the max and min values of a group of SPC (Dark-Small-Variance, Dark-Large-Variance, ...)
            'Use those values to display all the SPC in the group with the same scale
            For s = Startel To aSPCNum
                Autoscale(aGraphicContext, s)
            Next
            ' Shared scale for a group: the union of every member's grid limits. Example: limits
            ' 0..0.4 and 0.1..0.9 give 0..0.9, and with gGridHeight 160 every member gets 160 /
            ' 0.9 = 177.8 pixels per unit.
            b4b = Spectra(Startel).GridMinY
            ze = Spectra(Startel).GridMaxY

            For s = Startel To aSPCNum
                If Spectra(s).GridMinY < b4b Then b4b = Spectra(s).GridMinY
                If Spectra(s).GridMaxY > ze Then ze = Spectra(s).GridMaxY
            Next
            r850 = gGridHeight / (ze - b4b)
            For s = Startel To aSPCNum
                If gShowStdError Then
                    'add value of standard deviation
                    Spectra(s).GridMinY = b4b
                    Spectra(s).GridMaxY = ze
                    Spectra(s).YScaleFactor = r850
                    ' LabelYAxis reads the limits of gMarkerToView. When the marker is in the
                    ' group, calling it at the last member means that spectrum already holds the
                    ' shared limits.
                    If (s = aSPCNum) Then LabelYAxis(aGraphicContext, gMarkerToView)
                Else
                    Spectra(s).GridMinY = b4b
                    Spectra(s).GridMaxY = ze
                    Spectra(s).YScaleFactor = r850
                    If (s = aSPCNum) Then LabelYAxis(aGraphicContext, gMarkerToView)
                End If
                ' CalcDraw reads the shared limits assigned above, so it must follow the
                ' assignment.
                CalcDraw(aGraphicContext, s)
                DrawDataOnChart(aGraphicContext, s)


            Next s

        End If

        If gMarkerActive Then
            Try
                GraphUtils.ShowMarker(gMarkerToView, aGraphicContext)
            Catch ex As Exception
                MsgBox("ShowSpectra: marker exception=" & ex.InnerException.Message)
            End Try
        End If

        ' Reset so the next call starts with no marker spectrum chosen.
        gMarkerToView = -1

    End Sub

    ''' <summary>
    ''' It draws the processed data on the chart.
    ''' </summary>
    ''' <param name="aPA"></param>
    ''' <remarks></remarks>
    Public Sub ShowIndices(ByVal aPA As System.Windows.Forms.PaintEventArgs, ByVal aXAxisLabel As String)

        ' Eight slots, one for each index check box, filled in check box order.
        Dim indices(7) As Short
        Dim loopIndex As Short
        Dim indexcount As Short
        Dim lowestmin As Single
        Dim highestmax As Single
        Dim deltayperyunit As Single

        'initialize number of common indices to zero
        indexcount = 0
        'Get all selected indices into an array of shorts
        If gMainForm.ckbxRatio.Checked Then
            indices(indexcount) = eSPC.Ratio
            indexcount += 1
        End If
        If gMainForm.ckbxNormDif.Checked Then
            indices(indexcount) = eSPC.NormDif
            indexcount += 1
        End If
        If gMainForm.ckbxExperimental.Checked Then
            indices(indexcount) = eSPC.Experimental
            indexcount += 1
        End If
        If gMainForm.ckbxDerivative.Checked Then
            indices(indexcount) = eSPC.DerivKin
            indexcount += 1
        End If
        If gMainForm.ckbxIntegral.Checked Then
            indices(indexcount) = eSPC.Integral
            indexcount += 1
        End If
        If gMainForm.ckbxAverage.Checked Then
            indices(indexcount) = eSPC.Average
            indexcount += 1
        End If
        If gMainForm.ckbxMax.Checked Then
            indices(indexcount) = eSPC.ScanMax
            indexcount += 1
        End If
        If gMainForm.ckbxMin.Checked Then
            indices(indexcount) = eSPC.ScanMin
            indexcount += 1
        End If

        If indexcount > 0 Then
            ' The first selected index carries the marker and the y labels.
            gMarkerToView = indices(0)
        Else
            gMarkerToView = eSPC.ScanMin 'if none set, use eSPC.ScanMin for marker
        End If

        'draw the grid
        DrawGrid(aPA.Graphics, 11)
        DrawIndicesXScale(aPA.Graphics)
        For loopIndex = 0 To (indexcount - 1)
            AutoscaleIndex(aPA.Graphics, indices(loopIndex))
        Next

        ' With no index selected, indices(0) is 0. The limits and y labels then come from
        ' Spectra(0), and nothing is plotted.
        lowestmin = Spectra(indices(0)).GridMinY
        highestmax = Spectra(indices(0)).GridMaxY

        'find the lowest min and highest max for all selected indices
        For loopIndex = 0 To (indexcount - 1)
            If (Spectra(indices(loopIndex)).GridMinY < lowestmin) Then

                lowestmin = Spectra(indices(loopIndex)).GridMinY

            End If
            If (Spectra(indices(loopIndex)).GridMaxY > highestmax) Then

                highestmax = Spectra(indices(loopIndex)).GridMaxY

            End If
        Next

        ' All selected indices share the union of their grid limits, so their curves are directly
        ' comparable.
        deltayperyunit = gGridHeight / (highestmax - lowestmin)

        For loopIndex = 0 To (indexcount - 1)

            Spectra(indices(loopIndex)).GridMinY = lowestmin
            Spectra(indices(loopIndex)).GridMaxY = highestmax
            Spectra(indices(loopIndex)).YScaleFactor = deltayperyunit
            ' Drawing uses the shared limits, so it must follow the assignment on the lines above.
            CalcAndDrawIndexOnChart(aPA.Graphics, indices(loopIndex))

        Next

        LabelYAxis(aPA.Graphics, indices(0))

        If gMarkerActive Then
            Try
                GraphUtils.ShowMarker(gMarkerToView, aPA.Graphics)
            Catch ex As Exception
                MsgBox("ShowIndices: marker exception= " & ex.InnerException.Message)
                FILEUTIL.DebugLogWriteLine("ShowIndices: ShowMarker exception", ETrace.eBreif)
            End Try
        End If

        ' Reset so the next paint picks the marker spectrum again.
        gMarkerToView = -1

    End Sub

    ''' <summary>
    ''' This method draws the y grid line and y label. It is only to be used by ShowIndices.
    ''' </summary>
    ''' <param name="aGC">graphic context for chart area</param>
    ''' <remarks></remarks>
    Private Sub DrawIndicesXScale(ByVal aGC As System.Drawing.Graphics)
        Dim ov As Integer
        Dim ThisElement As Integer = 1
        Dim cleani As Integer
        Dim i As Integer
        Dim tickval As Integer
        Dim wn As String
        Dim maxelement As Short
        Dim MinX As Single
        Dim MaxX As Single
        Dim zz As Single
        Dim zzIntval As Single

        'pen that will be used to draw the line for the x axis
        Dim pn2 As New Pen(Color.Black)
        'font that will be used to display the labels for the x axis
        Dim fnt As New Font("Arial", 11, FontStyle.Regular)
        Dim br As Brush = New SolidBrush(Drawing.Color.Black)

        Try

            ' The buffer range of eSPC.ScanMin sets the x axis for every index. The grid positions
            ' come from eSPC.Ratio, which DrawGrid set the same as all others.
            MinX = Spectra(eSPC.ScanMin).MinX
            MaxX = Spectra(eSPC.ScanMin).MaxX

            'the grid coords are already set...using them to redo variable gGridWidth
            gGridWidth = CShort(Spectra(eSPC.Ratio).RightGridPos - Spectra(eSPC.Ratio).LeftGridPos)

            'just using gcurrentscanbufferid to determine if any scans have been done, not needed here
            If gCurrentScanBufferID < 1 Then Exit Sub

            'cannot use (MaxX - MinX) , the x scale can be reversed
            zz = MaxX - MinX
            'Autoscale requires an interval greater than 0
            If zz = 0 Then zz = 10

            ' Buffer limits are converted to Short, rounding any fraction.
            gLowerEle = CShort(MinX)
            gUpperEle = CShort(MaxX)

            maxelement = gUpperEle - gLowerEle

            'This code ensures that the minimum possible interval for the autoscale is set to 10.
            'If it were set to 0, the scaling to (difileinnumpts - 1) would break down.
            'If It is too small, the graphics will show significant magnification of parts of the graph and will probably be undesireable.
            If zz > 100000 Then zz = 100000

            'Find the interval between tick marks (1,2,5,10,20,50,200 etc)
            zzIntval = MATHUTIL.FindInterval(zz)

            'to find the loop limit
            i = CInt((gUpperEle / zzIntval) + 1)
            ThisElement = 1

            'used to prevent maxelement = 0 error
            If 0 = maxelement Then
                maxelement = 1
            End If

            ' Pixels per buffer. Example: buffers 1..50 on a 240-pixel grid give 240 / 49 = 4.9.
            gPixPerElement = gGridWidth / maxelement

            ' The offset puts buffer gLowerEle on the left grid edge. A tick at buffer t then sits
            ' at t * gPixPerElement + gLeftGridPosMinusOffset.
            ov = CInt(gLowerEle * gPixPerElement)
            gLeftGridPosMinusOffset = Spectra(eSPC.Ratio).LeftGridPos - ov

            Do While ThisElement < i

                tickval = CInt(ThisElement * zzIntval)
                cleani = CInt(tickval * gPixPerElement + gLeftGridPosMinusOffset)

                ' Exceed the right hand side of the graticule, so don't show a partial.
                If cleani > Spectra(eSPC.Ratio).RightGridPos Then Exit Do

                aGC.DrawLine(pn2, cleani, CInt(Spectra(eSPC.Ratio).UpperGridPos), cleani, CInt(Spectra(eSPC.Ratio).LowerGridPos))
                wn = LTrim(Str(tickval))

                aGC.DrawString(wn, fnt, br, CSng(((cleani - ((aGC.MeasureString(wn, fnt).Width) / 2)))), CSng(Spectra(eSPC.Ratio).LowerGridPos))

                ThisElement = ThisElement + 1

            Loop

            ' The caption starts at the grid's horizontal midpoint, one text line below the tick
            ' values.
            aGC.DrawString("BufferID", fnt, br, CSng(Spectra(eSPC.Ratio).LeftGridPos + (gGridWidth / 2)), CSng(Spectra(eSPC.Ratio).LowerGridPos + (aGC.MeasureString("0", fnt).Height * 1)))

        Catch ex As Exception
            Throw New Exception("DrawIndicesXScale", ex)
        Finally
            If Not IsNothing(pn2) Then pn2.Dispose()
            If Not IsNothing(br) Then br.Dispose()
            If Not IsNothing(fnt) Then fnt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Computes the grid limits and scale for one index series. Spectra(aSPCNum).MinX and MaxX are
    ''' buffer numbers used directly as array indices. Unlike Autoscale, no manual-scale override
    ''' applies.
    ''' </summary>
    Public Sub AutoscaleIndex(ByVal aGraphicContext As System.Drawing.Graphics, ByVal aSPCNum As Short)

        'determine min and max values in data
        Dim maxy As Single, miny As Single
        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim GridMinimumY As Single
        Dim GridMaximumY As Single
        Dim bothzero As Boolean
        Try

            'This code rescales the grid width to account for the necessary labeling on the y axis.
            'The labeling on the y axiss requires a different amount of width depending on the current font.
            'The Correct adustment of the grid width should be done within the form handlers for the different forms where it is currently 
            '   being handled, within the menu options that result in a need to adjust the grid width.

            gGridWidth = CShort(Spectra(aSPCNum).RightGridPos - Spectra(aSPCNum).LeftGridPos)
            If Spectra(aSPCNum).NumPoints < 2 Then Exit Sub

            j = 0
            k = 0

            Select Case aSPCNum
                Case eSPC.Ratio
                    miny = gRatioArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gRatioArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gRatioArray(i) < miny Then
                            miny = gRatioArray(i)
                        End If
                        If gRatioArray(i) > maxy Then
                            maxy = gRatioArray(i)
                        End If
                    Next i
                Case eSPC.NormDif
                    miny = gNormDifArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gNormDifArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gNormDifArray(i) < miny Then
                            miny = gNormDifArray(i)
                        End If
                        If gNormDifArray(i) > maxy Then
                            maxy = gNormDifArray(i)
                        End If
                    Next i
                Case eSPC.Experimental
                    miny = gExperArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gExperArray(CInt(Spectra(aSPCNum).MinX))
                    'initial portion
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gExperArray(i) < miny Then
                            miny = gExperArray(i)
                        End If
                        If gExperArray(i) > maxy Then
                            maxy = gExperArray(i)
                        End If
                    Next i
                Case eSPC.DerivKin
                    miny = gDerivKinArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gDerivKinArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gDerivKinArray(i) < miny Then
                            miny = gDerivKinArray(i)
                        End If
                        If gDerivKinArray(i) > maxy Then
                            maxy = gDerivKinArray(i)
                        End If
                    Next i
                Case eSPC.Integral
                    miny = gIntegralArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gIntegralArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gIntegralArray(i) < miny Then
                            miny = gIntegralArray(i)
                        End If
                        If gIntegralArray(i) > maxy Then
                            maxy = gIntegralArray(i)
                        End If
                    Next i
                Case eSPC.Average
                    miny = gAverageArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gAverageArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gAverageArray(i) < miny Then
                            miny = gAverageArray(i)
                        End If
                        If gAverageArray(i) > maxy Then
                            maxy = gAverageArray(i)
                        End If
                    Next i
                Case eSPC.ScanMax
                    miny = gScanMaxYArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gScanMaxYArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gScanMaxYArray(i) < miny Then
                            miny = gScanMaxYArray(i)
                        End If
                        If gScanMaxYArray(i) > maxy Then
                            maxy = gScanMaxYArray(i)
                        End If
                    Next i
                Case eSPC.ScanMin
                    miny = gScanMinYArray(CInt(Spectra(aSPCNum).MinX))
                    maxy = gScanMinYArray(CInt(Spectra(aSPCNum).MinX))
                    For i = CInt(Spectra(aSPCNum).MinX) To CInt(Spectra(aSPCNum).MaxX)
                        If gScanMinYArray(i) < miny Then
                            miny = gScanMinYArray(i)
                        End If
                        If gScanMinYArray(i) > maxy Then
                            maxy = gScanMinYArray(i)
                        End If
                    Next i
            End Select

            GridMinimumY = miny
            GridMaximumY = maxy
            'Exlude possibility of no contrast enhancement in displayed data
            If GridMaximumY <= (GridMinimumY + 0.00005) Then
                Select Case GridMaximumY
                    Case Is >= 10
                        GridMaximumY = GridMaximumY + 0.05                                 ' contrast enhancement
                    Case Is >= 1
                        GridMaximumY = GridMaximumY + 0.005                               ' contrast enhancement
                    Case Is >= 0.1
                        GridMaximumY = GridMaximumY + 0.0005                     ' contrast enhancement
                    Case Is >= 0.01
                        If (GridMaximumY <= GridMinimumY + 0.000005) Then GridMaximumY = GridMaximumY + 0.00005         ' contrast enhancement
                    Case 0
                        If (GridMinimumY = 0.0!) Then GridMaximumY = 0.0001              ' contrast enhancement
                End Select
            End If

            If GridMinimumY = 0.0 And GridMaximumY = 0.0 Then bothzero = True

            If GridMaximumY <> GridMinimumY Then
                Spectra(aSPCNum).YScaleFactor = gGridHeight / (GridMaximumY - GridMinimumY)
            Else
                Spectra(aSPCNum).YScaleFactor = 0.0001
            End If

            Spectra(aSPCNum).MinY = miny
            Spectra(aSPCNum).MaxY = maxy
            Spectra(aSPCNum).GridMinY = GridMinimumY
            Spectra(aSPCNum).GridMaxY = GridMaximumY

        Catch ex As Exception
            Throw New Exception("AutoScaleIndex", ex)
        End Try

    End Sub

    Private Sub CalcAndDrawIndexOnChart(ByVal aGraphicContext As System.Drawing.Graphics, ByVal aSPCNum As Short)

        Dim maxel As Short
        Dim lowestel As Short
        Dim i As Short
        Dim maxnumptsselect As Short
        Dim vy() As Short
        Dim graphbaseline As Single

        Dim oldptr As Short

        Dim RealVal As Double
        Dim px As Single

        'create a pen that will be used to draw the data line segments
        Dim Pn As New Pen(Drawing.Color.Black)

        ' vy has upper bound gCurrentScanBufferID, so Spectra(aSPCNum).MaxX must not exceed it.
        ReDim vy(gCurrentScanBufferID)

        Try

            graphbaseline = Spectra(aSPCNum).LowerGridPos + (Spectra(aSPCNum).GridMinY) * Spectra(aSPCNum).YScaleFactor

            'fill the vy array with data
            For i = Spectra(aSPCNum).MinX To Spectra(aSPCNum).MaxX

                Select Case aSPCNum

                    Case eSPC.Ratio
                        RealVal = graphbaseline - gRatioArray(i) * Spectra(aSPCNum).YScaleFactor

                    Case eSPC.NormDif
                        RealVal = graphbaseline - gNormDifArray(i) * Spectra(aSPCNum).YScaleFactor

                    Case eSPC.Experimental
                        RealVal = (graphbaseline - gExperArray(i) * Spectra(aSPCNum).YScaleFactor)

                    Case eSPC.DerivKin
                        RealVal = graphbaseline - gDerivKinArray(i) * Spectra(aSPCNum).YScaleFactor

                    Case eSPC.Integral
                        RealVal = graphbaseline - gIntegralArray(i) * Spectra(aSPCNum).YScaleFactor

                    Case eSPC.Average
                        RealVal = graphbaseline - gAverageArray(i) * Spectra(aSPCNum).YScaleFactor

                    Case eSPC.ScanMin
                        RealVal = graphbaseline - (gScanMinYArray(i) * Spectra(aSPCNum).YScaleFactor)

                    Case eSPC.ScanMax
                        RealVal = graphbaseline - (gScanMaxYArray(i) * Spectra(aSPCNum).YScaleFactor)

                    Case Else
                        ' An SPC number with no index array plots at pixel 0, the top of the
                        ' picture box.
                        RealVal = 0.0

                End Select

                If Math.Abs(RealVal) < 30000 Then
                    vy(i) = CShort(RealVal)
                Else
                    If RealVal > 0 Then
                        vy(i) = 30000
                    Else
                        vy(i) = -30000
                    End If
                End If

            Next

            oldptr = Spectra(aSPCNum).LeftGridPos
            lowestel = CShort(Spectra(aSPCNum).MinX)
            maxel = CShort(Spectra(aSPCNum).MaxX)

            maxnumptsselect = CShort(maxel - lowestel)

            'Avoid divide by 0 error
            If maxnumptsselect = 0 Then maxnumptsselect = 1
            'this is the number of pixels between grid divisions
            gPixPerElement = CSng(gGridWidth / maxnumptsselect)

            ' As in DrawDataOnChart, the offset puts element lowestel on the left grid edge.
            px = CSng(lowestel * gPixPerElement)
            gLeftGridPosMinusOffset = oldptr - px

            'select the color of the pen based on SPC number to be displayed

            Pn.Color = SelectColorBySPC(aSPCNum)

            'create a line segment and draw it connecting the datapoints
            '       the datapoint i given by (X:i,vy(i)) (X:i+1,vy(i+1))
            For i = lowestel To maxel - 1
                aGraphicContext.DrawLine(Pn, CInt((i * gPixPerElement) + gLeftGridPosMinusOffset), CInt(vy(i)), CInt(((i + 1) * gPixPerElement) + gLeftGridPosMinusOffset), CInt(vy((i + 1))))
            Next i

        Catch ex As Exception

            ' Logs the element reached and the vy size before rethrowing, to locate index
            ' overruns.
            FILEUTIL.DebugLogWriteLine("CalcAndDrawIndexOnChart: j=" & i & " array siz=" & vy.GetLength(0) & " SPC=" & aSPCNum, ETrace.eBreif)
            Throw New Exception("CalcAndDrawIndexOnChart", ex)
        Finally
            If Not (IsNothing(Pn)) Then Pn.Dispose()
        End Try

    End Sub

End Module

End Namespace
