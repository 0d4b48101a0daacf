' Computes spectral index values and draws and moves a marker bar on spectrum graphs, all through
' shared global state: the Spectra records, the WaveArray/DataArray/RefArray rows and gIndexVal.
' CalculateIndexValues reads one spectrum row and fills the result fields of gIndexVal. The marker
' routines share one method: turn a wavelength window into a visible index range
' StartPos..LowLimit, then map an index linearly onto the pixels between LeftGridPos and
' RightGridPos. They keep the selected index in Spectra(n).DatPoint and the last drawn one in
' OldDatPoint, and CalcYPixPos supplies the matching y pixel. ShowIndexChart appends samples to a
' rolling buffer of at most 200 points, and CalcNewSPCNum/RotateSPCNum change which spectrum a
' form shows by stepping the entry in gFormSPCArray for gnOnFormX.
Option Strict Off
Option Explicit On 
Namespace UsDcCfv1_6
Module GraphUtils
    Dim Max, Experimental As Single


    ''' <summary>
    ''' Results go into the fields of gIndexVal rather than a return value; aID is used only in the
    ''' error message. sCurrIndex is updated before each stage, so a caught exception is reported
    ''' with the name of the stage that was running when it failed.
    ''' </summary>
    Public Sub CalculateIndexValues(ByVal aID As Int16)
        '*
        '* This routine calculates the Ratio,Normalized Difference,Experimental,
        '* Integral, and Derivative index values.
        '*
        '****************************************************************************

        Dim Data1, Data2, Data3, Data4 As Single
        Dim Data7 As Single
        Dim Ratio1, Ratio2, Nd1, Nd2 As Single
        Dim nd3, nd4, TmpRatio, TmpNd As Single
        Dim ExperD1, ExperD2, ExperD3, ExperD4 As Single
        Dim ExperD5, ExperD6, ExperD7, ExperD8 As Single
        Dim iX As Int16
        Dim TmpRatio2, TmpNd2 As Single
        Dim OpSPCNum, idx As Int16
        Dim MinVal, MaxVal As Single
        Dim sCurrIndex As String = "Index"

        Try
            ' All results are cleared first, so an early exit or a skipped index leaves that
            ' result at 0 rather than a value from the previous call.
            gIndexVal.RatioResult = 0
            gIndexVal.NDResult = 0
            gIndexVal.ExperResult = 0
            gIndexVal.DerivResult = 0
            gIndexVal.IntegralResult = 0
            gIndexVal.AverageResult = 0
            gIndexVal.Diagnostics = 0


            gIndexVal.MinY = 0
            gIndexVal.MaxY = 0

            ' With no bands configured the routine returns here, leaving every result at the 0
            ' just set and the status bar text unchanged.
            If gIndexVal.NumBands = 0 Then
                Exit Sub
            End If

            ' In reflectance mode, row 20 of DataArray/WaveArray is rebuilt on every call as the
            ' sample divided by its reference, point by point. A zero reference yields 1.0, so
            ' there is no division by zero. Every later stage then reads row 20 instead of the raw
            ' row gnSPCNum.
            If gMainForm.rbReflIndices.Checked Then
                For iX = 0 To Spectra(gnSPCNum).NumPoints - 1
                    If RefArray(gnSPCNum, iX) <> 0 Then
                        DataArray(20, iX) = DataArray(gnSPCNum, iX) / _
                        RefArray(gnSPCNum, iX)
                    Else
                        DataArray(20, iX) = 1.0
                    End If
                    WaveArray(20, iX) = WaveArray(gnSPCNum, iX)
                Next
                OpSPCNum = 20
            Else
                OpSPCNum = gnSPCNum
            End If

            sCurrIndex = "Ratio Index"

            ' The band settings are 1-based, and 0 means not set, hence the "- 1" passed to
            ' Integrate. For example, RatioNumerator = 3 integrates band index 2.
            If (gIndexVal.RatioNumerator <> 0) And (gIndexVal.RatioDenominator <> 0) Then
                TmpRatio = Integrate((gIndexVal.RatioNumerator - 1), Ratio1, OpSPCNum)
                TmpRatio2 = Integrate((gIndexVal.RatioDenominator - 1), Ratio2, OpSPCNum)

                ' Each gUseAverageArray flag chooses between the value Integrate returns and the
                ' value it leaves in its second argument. Flag 0 controls the ratio, 1 the
                ' normalized difference and 2 the experimental index.
                If gUseAverageArray(0) Then
                    nd3 = Ratio1
                    nd4 = Ratio2
                Else
                    nd3 = TmpRatio
                    nd4 = TmpRatio2
                End If

                ' A zero denominator leaves RatioResult at the 0 set at the start.
                If nd4 = 0 Then
                Else
                    gIndexVal.RatioResult = nd3 / nd4
                End If
            Else
                gIndexVal.RatioResult = 0
            End If

            sCurrIndex = "Normalized Defference Index"
            If (gIndexVal.NormDiffX <> 0) And (gIndexVal.NormDiffY <> 0) Then

                TmpNd = Integrate(gIndexVal.NormDiffX - 1, Nd1, OpSPCNum)
                TmpNd2 = Integrate(gIndexVal.NormDiffY - 1, Nd2, OpSPCNum)
                If gUseAverageArray(1) Then
                    Data1 = Nd1
                    Data2 = Nd2
                Else
                    Data1 = TmpNd
                    Data2 = TmpNd2
                End If

                ' Computes (a - b) / (a + b). For example, a = 3 and b = 1 give 2 / 4 = 0.5. A
                ' zero sum leaves NDResult at 0.
                If Data1 + Data2 = 0 Then

                Else
                    gIndexVal.NDResult = (Data1 - Data2) / (Data1 + Data2)
                End If
            Else
                gIndexVal.NDResult = 0
            End If

            sCurrIndex = "Experimental Index"
            ' The experimental index is (Band1 Op1 Band2) Op2 (Band3 Op3 Band4). Each operator
            ' code maps 0 to add, 1 to subtract, 2 to multiply, and any other value to divide.
            If True Then
                TmpNd = Integrate(gIndexVal.Band1 - 1, ExperD1, OpSPCNum)
                TmpNd2 = Integrate(gIndexVal.Band2 - 1, ExperD2, OpSPCNum)
                ExperD7 = Integrate(gIndexVal.Band3 - 1, ExperD3, OpSPCNum)
                ExperD8 = Integrate(gIndexVal.Band4 - 1, ExperD4, OpSPCNum)

                If gUseAverageArray(2) Then
                    ExperD5 = ExperD1
                    ExperD6 = ExperD2
                    Data3 = ExperD3
                    Data4 = ExperD4
                Else
                    ExperD5 = TmpNd
                    ExperD6 = TmpNd2
                    Data3 = ExperD7
                    Data4 = ExperD8
                End If
                nd3 = 0
                nd4 = 0
                ' Any operator code above 2 divides. A zero divisor leaves the partial result at
                ' the 0 assigned just above, instead of raising an error.
                Select Case gIndexVal.Op1
                    Case 0
                        nd3 = ExperD5 + ExperD6
                    Case 1
                        nd3 = ExperD5 - ExperD6
                    Case 2
                        nd3 = ExperD5 * ExperD6
                    Case Else
                        If ExperD6 = 0 Then

                        Else
                            nd3 = ExperD5 / ExperD6
                        End If
                End Select

                Select Case gIndexVal.Op3
                    Case 0
                        nd4 = Data3 + Data4
                    Case 1
                        nd4 = Data3 - Data4
                    Case 2
                        nd4 = Data3 * Data4
                    Case Else
                        If Data4 = 0 Then

                        Else
                            nd4 = Data3 / Data4
                        End If
                End Select

                ' For example, Op1 = 3, Op3 = 3 and Op2 = 1 give Band1/Band2 - Band3/Band4.
                Select Case gIndexVal.Op2
                    Case 0
                        gIndexVal.ExperResult = nd3 + nd4
                    Case 1
                        gIndexVal.ExperResult = nd3 - nd4
                    Case 2
                        gIndexVal.ExperResult = nd3 * nd4
                    Case Else
                        If nd4 = 0 Then

                        Else
                            gIndexVal.ExperResult = nd3 / nd4
                        End If
                End Select
            Else
                gIndexVal.ExperResult = 0
            End If

            sCurrIndex = "Derivative Index"
            If gIndexVal.Derivative Then
                gIndexVal.DerivResult = CalcDerivBand(OpSPCNum)
            Else
                gIndexVal.DerivResult = 0
            End If

            sCurrIndex = "Integral Index"
            ' gIndexVal.Integral is both the on/off flag (nonzero) and the 1-based band number.
            If gIndexVal.Integral Then
                gIndexVal.IntegralResult = Integrate(gIndexVal.Integral - 1, Data7, OpSPCNum)
            Else
                gIndexVal.IntegralResult = 0
            End If

            sCurrIndex = "Average Index"
            If gIndexVal.Average Then
                ' Here the roles are swapped. The average comes from the value Integrate leaves in
                ' its second argument, written straight into AverageResult, and the return value
                ' is dropped into Data7.
                Data7 = Integrate(gIndexVal.Average - 1, gIndexVal.AverageResult, OpSPCNum)
            Else
                gIndexVal.AverageResult = 0
            End If

            sCurrIndex = "MinMax Index"
            ' MinY/MaxY come from a fixed scan of elements 0 through 247 of the chosen row,
            ' starting from element 0 as both the minimum and the maximum.
            MinVal = DataArray(OpSPCNum, 0)
            MaxVal = DataArray(OpSPCNum, 0)

            For idx = 0 To 247
                If MinVal > DataArray(OpSPCNum, idx) Then
                    MinVal = DataArray(OpSPCNum, idx)
                End If
                If MaxVal < DataArray(OpSPCNum, idx) Then
                    MaxVal = DataArray(OpSPCNum, idx)
                End If
            Next


            gIndexVal.MaxY = MaxVal
            gIndexVal.MinY = MinVal


            sCurrIndex = ""
            ' On success the status bar goes back to showing the selected port; any earlier error
            ' text is overwritten.
            gMainForm.sbMain.Text = "COM" & gnPort & ": selected"
        Catch ex As Exception
            ' Errors are logged and shown in the status bar, not rethrown, so callers continue
            ' with whatever results were set before the failure.
            Dim sMsg As String = String.Format("Error calculating {0} for ID={1} error={2}", sCurrIndex, aID, ex.Message)
            DebugLogWriteLine(sMsg, ETrace.eBreif)
            gMainForm.sbMain.Text = sMsg
        End Try
    End Sub

    ''' <summary>
    ''' Returns y = LowerGridPos + GridMinY*YScaleFactor - value*YScaleFactor. For example,
    ''' LowerGridPos 400, GridMinY 0, scale 100 and value 0.5 give pixel 350. Which array supplies
    ''' the value depends on the spectrum number and the view flags.
    ''' </summary>
    Public Function CalcYPixPos(ByRef aValIndex As Int16, ByRef aSPC As Int16) As Int16
        '*
        '* This function calculates the Y Pixel Position given the index into the
        '* Data array to extract from.
        '*
        '******************************************************************************
        Dim ybottom As Single
        Dim tmpYPos As Int32
        Dim canPosY As Int16
        Dim absval As Single

        ybottom = Spectra(aSPC).LowerGridPos + (Spectra(aSPC).GridMinY * Spectra(aSPC).YScaleFactor)

        ' Reflectance view applies only to spectra 0 to 7 that have not opted out: the value
        ' becomes data divided by reference, or 1.0 when the reference is 0.
        If (gViewReflectanceOn = True) And (aSPC <= 7) And Not Spectra(aSPC).ReflectanceOff Then
            If RefArray(aSPC, aValIndex) <> 0 Then
                absval = DataArray(aSPC, aValIndex) / RefArray(aSPC, aValIndex)
            Else
                absval = 1.0
            End If
            tmpYPos = ybottom - (absval * Spectra(aSPC).YScaleFactor)
            ' The result is clamped to plus or minus 30000 so it fits the Int16 return type.
            ' Extreme values are pinned near the limits rather than overflowing.
            If Math.Abs(tmpYPos) < 30000 Then
                canPosY = tmpYPos
            Else
                If tmpYPos > 0 Then canPosY = 30000 Else canPosY = -30000
            End If

        Else
            ' search for the spectra by indexing through SpectraArray.
            If aSPC < 11 Then
                ' For raw spectra below 11, gViewCh1 switches the plot to the RefArray row instead
                ' of the DataArray row.
                If gViewCh1 Then
                    tmpYPos = ybottom - (RefArray(aSPC, aValIndex) * Spectra(aSPC).YScaleFactor)
                Else
                    tmpYPos = ybottom - (DataArray(aSPC, aValIndex) * Spectra(aSPC).YScaleFactor)
                End If
            Else
                ' Spectrum numbers 11 and up are index charts, each backed by its own global
                ' array. Numbers with no case, such as 17, are drawn at the baseline ybottom.
                Select Case aSPC
                    Case 11
                        tmpYPos = ybottom - (gRatioArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 12
                        tmpYPos = ybottom - (gNormDifArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 13
                        tmpYPos = ybottom - (gExperArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 14
                        tmpYPos = ybottom - (gDerivKinArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 15
                        tmpYPos = ybottom - (gIntegralArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 16
                        tmpYPos = ybottom - (gAverageArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 18
                        tmpYPos = ybottom - (gScanMaxYArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case 19
                        tmpYPos = ybottom - (gScanMinYArray(aValIndex) * Spectra(aSPC).YScaleFactor)
                    Case Else
                        tmpYPos = ybottom
                End Select
            End If

            If Math.Abs(tmpYPos) < 30000 Then
                canPosY = tmpYPos
            Else
                If tmpYPos > 0 Then canPosY = 30000 Else canPosY = -30000
            End If

        End If

        CalcYPixPos = canPosY
    End Function

    ''' <summary>
    ''' Draws a blue X whose diagonals run 10 pixels each way from (X, Y), making a 20 by 20 pixel
    ''' cross. The pen is disposed once both lines are drawn.
    ''' </summary>
    Public Sub CrossHair(ByRef aGraphicContext As Graphics, ByRef X As Int16, ByRef Y As Int16)
        Dim myPen As System.Drawing.Pen

        myPen = New System.Drawing.Pen(System.Drawing.Color.Blue)
        aGraphicContext.DrawLine(myPen, X - 10, Y - 10, X + 10, Y + 10)
        aGraphicContext.DrawLine(myPen, X - 10, Y + 10, X + 10, Y - 10)
        myPen.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the global marker flag and resets the marker of each of spectra 0 through 17 that has
    ''' one active. Its index and last drawn index go back to 0.
    ''' </summary>
    Public Sub DeactivateMarker()
        '*
        '* This routine makes the marker go to the inactive state.
        '*
        '***************************************************************************
        Dim Count As Int16

        gMarkerActive = False
        For Count = 0 To 17 'You want to deactivate the markers for the data views
            If Spectra(Count).MarkerActive Then
                Spectra(Count).DatPoint = 0
                Spectra(Count).OldDatPoint = 0
                Spectra(Count).MarkerActive = False
            End If
        Next
    End Sub



    ''' <summary>
    ''' Draws the marker bar, cross and label for the current DatPoint of spectrum aSPC. It also
    ''' writes back OldDatPoint and, when DatPoint lies past the visible range, clamps DatPoint to
    ''' LowLimit.
    ''' </summary>
    Public Sub ShowMarker(ByVal aSPC As Int16, ByVal aG As Graphics)
        '*
        '* This routine redisplays the old graph when a new marker is requested
        '*
        '****************************************************************************
        Dim yTextSize, yPos, GridTotalWidth, LowLimit As Int16
        Dim MarkerYValue, ScaleWidth As Single
        Dim DatPointText As String
        Dim LowPosX, newstartpos As Single
        Dim LeftValPos As Int16
        Dim xtext As Int16
        Dim xsize As Int32
        Dim StartPos, Wpixels As Int16
        Dim MinX As Single
        Dim MaxX As Single
        Dim fCalcX As Single

        Dim myPen As New Pen(System.Drawing.Color.Blue)
        ' MakeDummyTextOut needs a font to calculate a string length. This is 'tot'-font.
        Dim tot As New System.Drawing.Font("Arial", 9, FontStyle.Regular)
        Dim fontBrush As New SolidBrush(Color.Black)
        Try
            ' With fewer than two points there is no range to map. The Finally block below still
            ' disposes the pen, brush and font on this early exit.
            If Spectra(aSPC).NumPoints < 2 Then
                gMarkerToView = True
                Exit Sub
            End If

            ' When zoomed, raw spectra 0 to 7 use the global zoom wavelengths as their window.
            ' Every other spectrum uses its own MinX/MaxX.
            If zoomon And (aSPC < 8) Then
                MaxX = gHighWavelength
                MinX = gLowWavelength
            Else
                MinX = Spectra(aSPC).MinX
                MaxX = Spectra(aSPC).MaxX
            End If

            StartPos = 0
            ' StartPos becomes the first index whose wavelength is at least MinX. The loop stops
            ' only on such a value, so the row must contain one.
            Do While WaveArray(aSPC, StartPos) < MinX
                StartPos = StartPos + 1
            Loop

            LowLimit = Spectra(aSPC).NumPoints - 1
            ' Only spectra below 11 trim LowLimit to the wavelength window. Index charts keep
            ' every point up to NumPoints - 1.
            If aSPC < 11 Then
                Do While MaxX < WaveArray(aSPC, LowLimit)
                    LowLimit = LowLimit - 1
                Loop
            End If

            ' Wpixels is the number of index steps across the visible range, and it is forced to 1
            ' so a single-point window cannot divide by zero below.
            Wpixels = LowLimit - StartPos   ' This is the size of the interval
            If Wpixels = 0 Then Wpixels = 1
            gGridWidth = Spectra(aSPC).RightGridPos - Spectra(aSPC).LeftGridPos
            ScaleWidth = gGridWidth / Wpixels
            LowPosX = StartPos * ScaleWidth
            LeftValPos = Spectra(aSPC).LeftGridPos
            newstartpos = LeftValPos - LowPosX
            If Spectra(aSPC).DatPoint > LowLimit Then
                Spectra(aSPC).DatPoint = LowLimit
            End If
            ' Maps the index to x linearly. For example, with StartPos 10, LowLimit 110 (Wpixels
            ' 100), LeftGridPos 50 and a grid width of 400, DatPoint 60 gives fraction 0.5 and x =
            ' 250.
            fCalcX = (Spectra(aSPC).DatPoint - StartPos) / Wpixels
            xtext = (fCalcX * gGridWidth) + LeftValPos
            yPos = CalcYPixPos(Spectra(aSPC).DatPoint, aSPC)
            aG.DrawLine(myPen, CInt(xtext), CInt(Spectra(aSPC).UpperGridPos), CInt(xtext), CInt(Spectra(aSPC).LowerGridPos))
            CrossHair(aG, xtext, yPos)
            'calculate OldDataPoint from xtext:
            Spectra(aSPC).OldDatPoint = ((xtext - LeftValPos) / gGridWidth) * Wpixels + StartPos

            GridTotalWidth = (Spectra(aSPC).LeftGridPos + (gGridWidth - xsize) / 2)   '  Left Position
            yTextSize = 0

            ' Raw spectra are labelled "wavelength nm, value, Pixel=n". Index charts are labelled
            ' "Buffer n, value". Each piece is drawn at y 0, and the next x is advanced by the
            ' measured width of the piece just drawn.
            If aSPC < 11 Then
                xsize = CInt(aG.MeasureString("000.0 nm, 0.000, pixel=100", tot).Width)
                DatPointText = (String.Format("{0:F1} ", WaveArray(aSPC, Spectra(aSPC).DatPoint)))
                'Draw the text to the screen.
                aG.DrawString(DatPointText, tot, fontBrush, _
                              GridTotalWidth, yTextSize)
                GridTotalWidth = GridTotalWidth + aG.MeasureString(DatPointText, tot).Width
                DatPointText = ("nm, ")

                aG.DrawString(DatPointText, tot, fontBrush, _
                              GridTotalWidth, yTextSize)
                GridTotalWidth = GridTotalWidth + aG.MeasureString(DatPointText, tot).Width
            Else
                xsize = CInt(aG.MeasureString("Buffer 0000, 0.000", tot).Width)
                DatPointText = (String.Format("Buffer {0}, ", Spectra(aSPC).DatPoint))
                aG.DrawString(DatPointText, tot, fontBrush, _
                              GridTotalWidth, yTextSize)
                GridTotalWidth = GridTotalWidth + aG.MeasureString(DatPointText, tot).Width
            End If

            '  Determine if reflectance and/or absorbence is turned on.
            If (gViewReflectanceOn = True) And (aSPC <= 7) _
            And Not Spectra(aSPC).ReflectanceOff Then
                ' In reflectance view the marker value is the sample divided by DataArray row 10
                ' at the same index, or 1.0 when that entry is 0.
                If DataArray(10, Spectra(aSPC).DatPoint) <> 0 Then
                    MarkerYValue = DataArray(aSPC, Spectra(aSPC).DatPoint) / DataArray(10, Spectra(aSPC).DatPoint)
                Else
                    MarkerYValue = 1.0
                End If

                ' In absorbance view the ratio r is replaced by LOG10(1 / r). A non-positive ratio
                ' shows 0 so the log is never taken of it.
                If gViewAbsorbanceOn Then
                    If MarkerYValue > 0 Then
                        MarkerYValue = LOG10(1 / MarkerYValue)
                    Else
                        MarkerYValue = 0
                    End If
                End If
            Else
                If aSPC < 11 Then
                    If gViewCh1 Then
                        MarkerYValue = RefArray(aSPC, Spectra(aSPC).DatPoint)
                    Else
                        MarkerYValue = DataArray(aSPC, Spectra(aSPC).DatPoint)
                    End If
                Else
                    Select Case aSPC
                        Case 11
                            MarkerYValue = gRatioArray(Spectra(aSPC).DatPoint)
                        Case 12
                            MarkerYValue = gNormDifArray(Spectra(aSPC).DatPoint)
                        Case 13
                            MarkerYValue = gExperArray(Spectra(aSPC).DatPoint)
                        Case 14
                            MarkerYValue = gDerivKinArray(Spectra(aSPC).DatPoint)
                        Case 15
                            MarkerYValue = gIntegralArray(Spectra(aSPC).DatPoint)
                        Case 16
                            MarkerYValue = gAverageArray(Spectra(aSPC).DatPoint)
                        Case 18
                            MarkerYValue = gScanMaxYArray(Spectra(aSPC).DatPoint)
                        Case 19
                            MarkerYValue = gScanMinYArray(Spectra(aSPC).DatPoint)
                        Case Else
                            MarkerYValue = 0
                    End Select
                End If
            End If

            DatPointText = ""
            DatPointText = FormatNumber(MarkerYValue, DatPointText)
            aG.DrawString(DatPointText, tot, fontBrush, _
                          GridTotalWidth, yTextSize)
            GridTotalWidth = GridTotalWidth + aG.MeasureString(DatPointText, tot).Width
            '  Add Pixel Info

            If aSPC < 11 Then

                ' The pixel number shown is 1-based, so DatPoint 0 is labelled Pixel=1.
                DatPointText = (", Pixel=" & CleanInt(Spectra(aSPC).DatPoint + 1))
                aG.DrawString(DatPointText, tot, fontBrush, _
                              GridTotalWidth, yTextSize)
                GridTotalWidth = GridTotalWidth + aG.MeasureString(DatPointText, tot).Width
            End If
            gMarkerToView = True

        Catch ex As Exception
            ' Any failure is rethrown wrapped with the routine name, so callers must handle it.
            ' The Finally still releases the drawing objects.
            Throw New Exception("ShowMarker", ex)
        Finally
            If Not IsNothing(myPen) Then
                myPen.Dispose()
            End If
            If Not IsNothing(fontBrush) Then
                fontBrush.Dispose()
            End If

            If Not IsNothing(tot) Then
                tot.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Steps DatPoint by key. Left/Right move by 1 and PageUp/Up or PageDown/Down move by 20; Home
    ''' jumps to StartPos and End to the middle of the range. Running off either end wraps around.
    ''' </summary>
    Public Sub MoveMarkerKey(ByVal aSPC As Int16, ByVal aKeyCode As Keys)
        '*
        '* This module moves the marker using keys.
        '*
        '****************************************************************************
        Dim Wpixels, LowLimit, StartPos As Int16
        Dim MinX, MaxX As Single

        ' Too few points or an unhandled key returns without setting gMarkerToView, so no redraw
        ' is requested.
        If Spectra(aSPC).NumPoints < 2 Then
            Exit Sub
        End If

        If zoomon And (aSPC < 8) Then
            MaxX = gHighWavelength
            MinX = gLowWavelength
        Else
            MinX = Spectra(aSPC).MinX
            MaxX = Spectra(aSPC).MaxX
        End If

        StartPos = 0
        Do While WaveArray(aSPC, StartPos) < MinX
            StartPos = StartPos + 1
        Loop

        ' Unlike ShowMarker and MoveMarkerMouse, this routine trims LowLimit to MaxX for every
        ' spectrum number, not only those below 11.
        LowLimit = Spectra(aSPC).NumPoints - 1

        Do While MaxX < WaveArray(aSPC, LowLimit)
            LowLimit = LowLimit - 1
        Loop

        Wpixels = LowLimit - StartPos      '  This is the size of the interval
        If Wpixels = 0 Then
            Wpixels = 1
        End If

        ' A marker that was not active is first placed at StartPos, and the key step is applied
        ' from there.
        If Not Spectra(aSPC).MarkerActive = True Then
            Spectra(aSPC).MarkerActive = True
            Spectra(aSPC).DatPoint = StartPos
        End If

        Select Case aKeyCode
            Case Keys.Left
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint - 1

            Case Keys.PageUp
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint - 20

            Case Keys.Up
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint - 20

            Case Keys.Right
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint + 1

            Case Keys.PageDown
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint + 20

            Case Keys.Down
                Spectra(aSPC).DatPoint = Spectra(aSPC).DatPoint + 20

            Case Keys.Home
                Spectra(aSPC).DatPoint = StartPos

            Case Keys.End
                ' Wpixels / 2 is a floating division rounded on assignment to the Int16 DatPoint.
                ' For example, StartPos 10 and Wpixels 101 give 10 + 50.5 = 60.5, stored as 60.
                Spectra(aSPC).DatPoint = StartPos + Wpixels / 2

            Case Else
                Exit Sub
        End Select

        ' Wrap-around: moving past LowLimit lands on StartPos, and moving below StartPos lands on
        ' LowLimit. For example, Left from StartPos goes to the last visible point.
        If Spectra(aSPC).DatPoint > LowLimit Then
            Spectra(aSPC).DatPoint = StartPos
        End If

        If Spectra(aSPC).DatPoint < StartPos Then
            Spectra(aSPC).DatPoint = LowLimit
        End If

        gMarkerToView = True
    End Sub

    ''' <summary>
    ''' Converts the mouse x coordinate aPos into a data index using the same range and linear
    ''' mapping as ShowMarker.
    ''' </summary>
    Public Sub MoveMarkerMouse(ByVal aSPC As Int16, ByVal aPos As Single)
        '*
        '* This routines moves the marker to the mouse unless the mouse is past the
        '* end of the graphing field.
        '*
        '*****************************************************************************
        Dim Wpixels, LowLimit, StartPos As Int16
        Dim MinX, MaxX As Single

        If Spectra(aSPC).NumPoints < 2 Then
            Exit Sub
        End If

        If zoomon And (aSPC < 8) Then
            MaxX = gHighWavelength
            MinX = gLowWavelength
        Else
            MinX = Spectra(aSPC).MinX
            MaxX = Spectra(aSPC).MaxX
        End If

        StartPos = 0
        Do While WaveArray(aSPC, StartPos) < MinX
            StartPos = StartPos + 1
        Loop

        LowLimit = Spectra(aSPC).NumPoints - 1
        If aSPC < 11 Then
            Do While MaxX < WaveArray(aSPC, LowLimit)
                LowLimit = LowLimit - 1
            Loop
        End If

        Wpixels = LowLimit - StartPos ' This is the size of the interval
        If Wpixels = 0 Then
            Wpixels = 1
        End If

        If Not Spectra(aSPC).MarkerActive = True Then
            Spectra(aSPC).MarkerActive = True
            Spectra(aSPC).DatPoint = StartPos
        End If

        ' Positions outside the grid leave DatPoint where it was. For example, with aPos 150,
        ' LeftGridPos 50, width 400, Wpixels 100 and StartPos 10, the index is 10 + 100/400*100 =
        ' 35.
        If aPos >= Spectra(aSPC).LeftGridPos And aPos <= Spectra(aSPC).RightGridPos Then
            gGridWidth = Spectra(aSPC).RightGridPos - Spectra(aSPC).LeftGridPos
            Spectra(aSPC).DatPoint = StartPos + ((aPos - Spectra(aSPC).LeftGridPos) / gGridWidth * Wpixels)
        End If

        ' The same wrap rules as MoveMarkerKey keep DatPoint within StartPos..LowLimit.
        If Spectra(aSPC).DatPoint > LowLimit Then
            Spectra(aSPC).DatPoint = StartPos
        End If

        If Spectra(aSPC).DatPoint < StartPos Then
            Spectra(aSPC).DatPoint = LowLimit
        End If

        gMarkerToView = True
    End Sub

    '--- This procedure moves the Marker (Bar) to a new position or creates it.
    Public Sub MoveMarker(ByRef aGraphicContext As Graphics, ByRef SPCNum As Int16, _
    ByRef Inkey As Int16, ByRef X As Single)
        ' X is ByRef and doubles as a mode switch: -1 returns after the setup, -2 draws without
        ' recording OldDatPoint, and other values are a mouse x coordinate. The routine later
        ' overwrites X with a measured label width, changing the caller's variable.
        Dim Wpixels, StartPos, yTextSize, xPos, yPos, GridTotalWidth, LowLimit As Int16
        Dim MarkerYValue As Single
        Dim DatPointText As String
        Dim LowPosX, ScaleWid, newstartpos As Single
        Dim LeftValPos As Int16
        Dim xtext As Int16
        Dim XPosIndex As Int16
        Dim tmpHei As Int16
        Dim myPen As Pen = New System.Drawing.Pen(System.Drawing.Color.Black)
        ' MakeDummyTextOut needs a font to calculate a string length. This is 'tot'-font.
        Dim tot As New System.Drawing.Font("Arial", 8, FontStyle.Regular)
        Dim fontBrush As New SolidBrush(Color.Black)
        Dim MinX, MaxX, XLength As Single
        Dim fCalcDatPoint As Single
        Dim CalcX As Int16

        ' The range Keys.PageUp..Keys.Down covers PageUp, PageDown, End, Home and the four arrow
        ' keys. Up and Down pass this check but reach Case Else below and exit. Inkey -1 means a
        ' mouse move.
        If ((Inkey >= Keys.PageUp) And (Inkey <= Keys.Down)) Or (Inkey = -1) Or (X = -1) _
            Then
            ' valid command therefore Edit Marker Form can be activated
        Else
            ' Every early exit disposes the pen, brush and font itself, since this routine has no
            ' Finally block.
            myPen.Dispose()
            fontBrush.Dispose()
            tot.Dispose()
            Exit Sub
        End If

        If Spectra(SPCNum).NumPoints < 2 Then myPen.Dispose() : fontBrush.Dispose() : tot.Dispose() : Exit Sub

        If zoomon And (SPCNum < 8) Then
            MaxX = gHighWavelength
            MinX = gLowWavelength
        Else
            MinX = Spectra(SPCNum).MinX
            MaxX = Spectra(SPCNum).MaxX
        End If
        XLength = MaxX - MinX

        StartPos = 0
        Do While WaveArray(SPCNum, StartPos) < MinX
            StartPos = StartPos + 1
        Loop

        LowLimit = Spectra(SPCNum).NumPoints - 1
        Do While MaxX < WaveArray(SPCNum, LowLimit)
            LowLimit = LowLimit - 1
        Loop
        Wpixels = LowLimit - StartPos      '  This is the size of the interval
        If Wpixels = 0 Then
            Wpixels = 1
        End If

        '----- get width, keep in module level var for other marker routines
        ' width could change due to buffer overlays
        gGridWidth = Spectra(SPCNum).RightGridPos - Spectra(SPCNum).LeftGridPos
        ScaleWid = gGridWidth / Wpixels
        LowPosX = StartPos * ScaleWid
        LeftValPos = Spectra(SPCNum).LeftGridPos
        newstartpos = LeftValPos - LowPosX

        ' The previous position OldDatPoint is mapped to x. Anything outside the visible range is
        ' reset to the left edge, fraction 0.
        fCalcDatPoint = (Spectra(SPCNum).OldDatPoint - StartPos) / Wpixels
        If fCalcDatPoint < 0 Or fCalcDatPoint > 1 Then
            fCalcDatPoint = 0
        End If
        xtext = fCalcDatPoint * gGridWidth + LeftValPos
        yPos = CalcYPixPos(Spectra(SPCNum).OldDatPoint, SPCNum)

        ' On first activation the bar and cross are drawn at the left edge, DatPoint starts at
        ' StartPos, and OldDatPoint is left as it was.
        If Not Spectra(SPCNum).MarkerActive = True Then

            ' First time needs to add bar to chart without changing the old values.
            If X = -2 Then
                X = 0
            End If
            Spectra(SPCNum).MarkerActive = True
            Spectra(SPCNum).DatPoint = StartPos
            xtext = LeftValPos
            aGraphicContext.DrawLine(myPen, CInt(xtext), CInt(Spectra(SPCNum).UpperGridPos), CInt(xtext), _
                        CInt(Spectra(SPCNum).LowerGridPos))

            CrossHair(aGraphicContext, xtext, yPos)
        End If

        If Spectra(SPCNum).OldDatPoint = 0 Then xtext = LeftValPos

        ' With X = -1 the call ends here. It has refreshed gGridWidth and, for an inactive marker,
        ' activated it, but it never moves DatPoint.
        If X = -1 Then
            xPos = 10   ' hardcode no mas.
            myPen.Dispose()
            fontBrush.Dispose()
            tot.Dispose()
            Exit Sub
        End If

        Select Case Inkey
            Case Keys.Left
                Spectra(SPCNum).DatPoint = Spectra(SPCNum).DatPoint - 1

            Case Keys.Right
                Spectra(SPCNum).DatPoint = Spectra(SPCNum).DatPoint + 1

            Case Keys.PageUp
                Spectra(SPCNum).DatPoint = Spectra(SPCNum).DatPoint - 20

            Case Keys.PageDown
                Spectra(SPCNum).DatPoint = Spectra(SPCNum).DatPoint + 20

            Case Keys.Home
                Spectra(SPCNum).DatPoint = StartPos

            Case Keys.End
                Spectra(SPCNum).DatPoint = StartPos + Wpixels / 2

            Case -1

                ' activated by mouse movement...
                If (X >= Spectra(SPCNum).LeftGridPos) And (X <= Spectra(SPCNum).RightGridPos) Then
                    ' The same linear mapping as MoveMarkerMouse is used, but X is first converted
                    ' to an integer pixel.
                    XPosIndex = CInt(X)
                    Spectra(SPCNum).DatPoint = StartPos + (XPosIndex - _
                    Spectra(SPCNum).LeftGridPos) / gGridWidth * Wpixels
                End If
            Case Else
                myPen.Dispose()
                fontBrush.Dispose()
                tot.Dispose()
                Exit Sub
        End Select

        ' Wraps out-of-range indices the same way as the other marker movers.
        If Spectra(SPCNum).DatPoint > LowLimit Then
            Spectra(SPCNum).DatPoint = StartPos
        End If

        If Spectra(SPCNum).DatPoint < StartPos Then
            Spectra(SPCNum).DatPoint = LowLimit
        End If

        fCalcDatPoint = (Spectra(SPCNum).DatPoint - StartPos) / Wpixels
        CalcX = fCalcDatPoint * gGridWidth + LeftValPos
        ' yTextSize holds the cross's y pixel here; it is reused for the label's y position
        ' further down.
        yTextSize = CalcYPixPos(Spectra(SPCNum).DatPoint, SPCNum)

        ' In the X = -2 mode the bar is drawn at the new index but OldDatPoint is not recomputed.
        ' In the other branch, OldDatPoint is set back from the drawn x.
        If X = -2 Then
            aGraphicContext.DrawLine(myPen, CInt(CalcX), CInt((Spectra(SPCNum).UpperGridPos)), CInt(CalcX), _
                     CInt(Spectra(SPCNum).LowerGridPos))
            CrossHair(aGraphicContext, CalcX, yTextSize)
            If SPCNum < 8 Then
                X = (aGraphicContext.MeasureString("000.0 nm, 0.000, pixel=100", tot).Width)
            Else
                X = (aGraphicContext.MeasureString("000.0 Seconds, 0.000", tot).Width)
            End If
            tmpHei = CInt(aGraphicContext.MeasureString("0", tot).Height)
            ' This must be the for view chart type of marker line
            LeftValPos = (Spectra(SPCNum).LeftGridPos + ((Spectra(SPCNum).RightGridPos - Spectra(SPCNum).LeftGridPos - X) / 2))
            xPos = 10
        Else
            aGraphicContext.DrawLine(myPen, CInt(CalcX), CInt(Spectra(SPCNum).UpperGridPos), CInt(CalcX), CInt(Spectra(SPCNum).LowerGridPos))
            CrossHair(aGraphicContext, CalcX, yTextSize)
            Spectra(SPCNum).OldDatPoint = ((CalcX - LeftValPos) / gGridWidth) * Wpixels + StartPos
        End If

        ' The label is centred using the measured width of a sample string. Raw spectra below 8
        ' use a wavelength template and the others a seconds template. The result is stored in the
        ' ByRef X.
        If SPCNum < 8 Then
            X = (aGraphicContext.MeasureString("000.0 nm, 0.000, pixel=100", tot).Width)
        Else
            X = (aGraphicContext.MeasureString("000.0 Seconds, 0.000", tot).Width)
        End If
        tmpHei = CInt(aGraphicContext.MeasureString("0", tot).Height)
        ' This must be the for view chart type of marker line
        LeftValPos = (Spectra(SPCNum).LeftGridPos + ((Spectra(SPCNum).RightGridPos - _
            Spectra(SPCNum).LeftGridPos - X) / 2))
        xPos = 0

        GridTotalWidth = LeftValPos '  Left Position
        yTextSize = xPos
        ' The x value is shown unformatted. Then comes "nm, " for spectra below 11 or "Seconds, "
        ' otherwise, and then the y value.
        DatPointText = CStr(WaveArray(SPCNum, Spectra(SPCNum).DatPoint))
        aGraphicContext.DrawString(DatPointText, tot, fontBrush, _
                                    GridTotalWidth, yTextSize)
        GridTotalWidth = GridTotalWidth + aGraphicContext.MeasureString(DatPointText, tot).Width

        If SPCNum < 11 Then
            DatPointText = ("nm, ")
        Else
            DatPointText = ("Seconds, ")
        End If

        aGraphicContext.DrawString(DatPointText, tot, fontBrush, _
                                    GridTotalWidth, yTextSize)
        GridTotalWidth = GridTotalWidth + aGraphicContext.MeasureString(DatPointText, tot).Width

        '  Determine if reflectance and/or absorbence is turned on.
        If (gViewReflectanceOn = True) And (SPCNum <= 7) _
            And Not Spectra(SPCNum).ReflectanceOff Then
            ' The reflectance and absorbance value is derived as in ShowMarker. Outside
            ' reflectance view, this label always reads DataArray, even for index charts and with
            ' gViewCh1 set.
            If DataArray(10, Spectra(SPCNum).DatPoint) <> 0 Then
                MarkerYValue = DataArray(SPCNum, Spectra(SPCNum).DatPoint) / DataArray(10, Spectra(SPCNum).DatPoint)
            Else
                MarkerYValue = 1.0
            End If

            If gViewAbsorbanceOn Then
                If MarkerYValue > 0 Then
                    MarkerYValue = LOG10(1 / MarkerYValue)
                Else
                    MarkerYValue = 0
                End If

            End If
        Else
            MarkerYValue = DataArray(SPCNum, Spectra(SPCNum).DatPoint)
        End If

        DatPointText = ""
        DatPointText = FormatNumber(MarkerYValue, DatPointText)
        aGraphicContext.DrawString(DatPointText, tot, fontBrush, GridTotalWidth, yTextSize)
        GridTotalWidth = GridTotalWidth + aGraphicContext.MeasureString(DatPointText, tot).Width
        '  Add Pixel Info
        If SPCNum < 11 Then
            ' The pixel number is again shown 1-based for spectra below 11.
            DatPointText = (", Pixel=" & CleanInt(Spectra(SPCNum).DatPoint + 1))
            aGraphicContext.DrawString(DatPointText, tot, fontBrush, GridTotalWidth, yTextSize)
            GridTotalWidth = GridTotalWidth + aGraphicContext.MeasureString(DatPointText, tot).Width
        End If
        gMarkerToView = True

        myPen.Dispose()
        fontBrush.Dispose()
        tot.Dispose()
    End Sub

    Public Sub PickForm(ByRef KeyCode As Int16)
    End Sub

    '--- This procedure calculates the New SPC Number (Normal View, Bird-eye View)
    Public Sub CalcNewSPCNum(ByVal NewSPCNum As Int16, ByVal OldSPCNum As _
        Int16)

        Dim formnum As Int16   ' Used in Rotate
        Dim minval, maxval As Int16 ' Used in Rotate

        formnum = FormFromSPCNum(gnSPCNum)
        Select Case gnOnFormX
            Case 0 'FRM0: ' This is the graph, either normal or bigsequences chart/

                ' When the start spectrum is below gnSPCNum, the choice cycles downward through
                ' gStartSPCNum..gnSPCNum and wraps to gnSPCNum.
                If gStartSPCNum < gnSPCNum Then
                    minval = gStartSPCNum
                    maxval = gnSPCNum
                    RotateSPCNum(OldSPCNum, NewSPCNum, minval, maxval)
                Else


                    ' Otherwise it steps down, wrapping below 0 to NumOverlays, and skips the gap
                    ' between gnSPCNum and gStartSPCNum. For example, with gStartSPCNum 8,
                    ' gnSPCNum 3 and current 8, the step gives 7, which lies in the gap, so the
                    ' result is 3.
                    OldSPCNum = gFormSPCArray(gnOnFormX)
                    NewSPCNum = OldSPCNum - 1
                    If NewSPCNum < 0 Then NewSPCNum = NumOverlays
                    If (NewSPCNum < gStartSPCNum) And (NewSPCNum > gnSPCNum) Then
                        NewSPCNum = gnSPCNum
                    End If
                    gFormSPCArray(gnOnFormX) = NewSPCNum
                End If
            Case 2 'FRM2: ' This is the index chart.
                ' index chart is not a multiple view so no changing.
            Case 5 'FRM5: ' This is the reflectance index chart thats says (4) but is actually (5).
                ' A range of 16 to 16 always yields 16: 16 steps to 15, which is below the minimum
                ' and so wraps back to 16.
                minval = 16
                maxval = 16
                RotateSPCNum(OldSPCNum, NewSPCNum, minval, maxval)
        End Select
    End Sub

    '--- This Procedure Rotates Through Active Spectrums
    Public Sub RotateSPCNum(ByVal oldspcnum As Int16, ByVal newspcnum As Int16, ByVal minimumspcnum As Int16, ByVal maximumspcnum As Int16)
        oldspcnum = gFormSPCArray(gnOnFormX)
        newspcnum = oldspcnum - 1
        If newspcnum < minimumspcnum Then newspcnum = maximumspcnum
        gFormSPCArray(gnOnFormX) = newspcnum
    End Sub

    '--- This procedure sets the look of the Ratio, Normdiff, Experimental,
    '    Derivative and integral forms
    Public Sub ShowIndexChart(ByRef aYValue As Single, ByRef aSPCNum As Int16, _
    ByRef aArrayIndex As Int16, ByRef aXValue As Single)
        Dim units As String
        Dim i, J As Int16

        ' gMarkerToView is set to the spectrum number only while it still holds -1.
        If gMarkerToView = -1 Then gMarkerToView = aSPCNum

        ' Rows hold at most 200 points, indices 0 to 199. Once the index reaches 200, the caller's
        ' ByRef index is decremented and every row is shifted left by one, dropping the oldest
        ' sample. For example, index 200 becomes 199, elements 1..199 move to 0..198, and the new
        ' sample goes to 199.
        If aArrayIndex + 1 <= 200 Then
            ' don't need to cycle thru
            ' normal runs
        Else
            aArrayIndex = aArrayIndex - 1
            For i = gStartSPCNum To aSPCNum
                For J = 0 To aArrayIndex - 1
                    WaveArray(i, J) = WaveArray(i, J + 1)
                    DataArray(i, J) = DataArray(i, J + 1)
                Next
            Next
        End If

        For i = gStartSPCNum To aSPCNum
            WaveArray(i, aArrayIndex) = aXValue
            ' Row 13 stores the current experimental index result instead of aYValue.
            Select Case i
                Case 13
                    DataArray(i, aArrayIndex) = gIndexVal.ExperResult
                Case Else
                    DataArray(i, aArrayIndex) = aYValue
            End Select
            ' NumPoints counts through the new sample. MaxX is the newest x, and MinX is the
            ' oldest x still in the buffer.
            Spectra(i).NumPoints = aArrayIndex + 1
            Spectra(i).MaxX = aXValue
            Spectra(i).MinX = WaveArray(i, 0)
        Next
        units = "Time (s)"
    End Sub

    '--- This procedure swaps the active chart if a new spectra is bought up.
    Public Sub SwapActiveChart(ByRef FormX As Form, ByRef NewSPCNum As Int16, ByRef OldSPCNum As Int16)
        ' With a marker showing, the marker position moves from the old spectrum to the new one
        ' and the old one is cleared. The marker is then redrawn on the new spectrum in
        ' MoveMarker's X = -2 mode. The first call, with X = -1, only refreshes the shared grid
        ' width.
        If gMarkerActive Then
            MoveMarker(gGrfx, OldSPCNum, -1, -1)
            Spectra(NewSPCNum).DatPoint = Spectra(OldSPCNum).DatPoint
            Spectra(NewSPCNum).OldDatPoint = Spectra(OldSPCNum).OldDatPoint
            Spectra(NewSPCNum).MarkerActive = True
            Spectra(OldSPCNum).DatPoint = 0
            Spectra(OldSPCNum).OldDatPoint = 0
            Spectra(OldSPCNum).MarkerActive = False
            MoveMarker(gGrfx, NewSPCNum, -1, -2)
        Else
            ' Without an active marker the new spectrum starts with its marker reset.
            Spectra(NewSPCNum).DatPoint = 0
            Spectra(NewSPCNum).OldDatPoint = 0
            Spectra(NewSPCNum).MarkerActive = False
        End If
    End Sub

    '--- This procedure updates the size of each form for resizing
    Public Sub UpdateFormSize(ByRef FormX As Form, ByRef FormDimX As FormSizeType)
        ' Only a normal window's bounds are recorded, so minimizing or maximizing does not
        ' overwrite the stored size and position.
        If FormX.WindowState = FormWindowState.Normal Then
            FormDimX.Top = FormX.Top
            FormDimX.Left_Renamed = FormX.Left
            FormDimX.Width = FormX.Width
            FormDimX.Height = FormX.Height
        End If
    End Sub

End Module
End Namespace
