' Performs spectral math on shared global buffers. DataArray, RefArray and WaveArray are indexed
' by buffer number and then point, and Spectra(buffer) holds each buffer's point count and X
' range. ProcessMathFiles loads two scans into buffers 1 and 2, can resample them with
' BinInterpolate, and can rescale their reference rows with ApplyRCF from buffer 20. One of the
' DoOperation routines then writes the result into buffer 0, chosen by gMathOp and the two spectra
' types. AverageBuffers averages many scans into buffer 2, with optional deviation curves, and
' both routines save global view flags, show a modal GraphDlg and restore the flags. Integrate and
' CalcDerivBand snap band edges to the nearest samples, using a sentinel written just past the
' last point to stop their searches.
Option Explicit On


Namespace UsDcCfv1_6
Module MATHUTIL
    ' Where XDoMath takes an operand from: the data arrays, or a new result.
    Private Const SOURCE_DATA As Short = 0
    Private Const SOURCE_NEW As Short = 1
    ''' <summary>
    ''' Returns the mean slope of buffer SPCNum over points WavSt..WavEnd and fills gDerivArray for
    ''' those points as a side effect. WavSt must be at least 1 and WavEnd+1 must be a valid point,
    ''' because each point reads both neighbours. For y = 2x on unit spacing with WavSt=5 and
    ''' WavEnd=7, each derivative is 2 and D sums to 12. After halving, D is 6, W1 is 2+0.5+0.5 = 3,
    ''' and the result is 2.
    ''' </summary>
    Public Function CalcDerivative(ByRef SPCNum As Short, ByRef WavSt As Short, ByRef WavEnd As Short) As Single
        '*****************************************************
        Dim WaveNum As Short
        Dim DeltaY1, DeltaY2, W1, W2, D As Single

        D = 0.0
        For WaveNum = WavSt To WavEnd
            ' The slope at each point is the average of the backward and forward difference
            ' quotients, so unequal spacing on either side still gives a central estimate.
            DeltaY1 = (DataArray(SPCNum, WaveNum) - DataArray(SPCNum, WaveNum - 1)) / (WaveArray(SPCNum, WaveNum) - WaveArray(SPCNum, WaveNum - 1))
            DeltaY2 = (DataArray(SPCNum, WaveNum + 1) - DataArray(SPCNum, WaveNum)) / (WaveArray(SPCNum, WaveNum + 1) - WaveArray(SPCNum, WaveNum))
            gDerivArray(WaveNum) = (DeltaY1 + DeltaY2) / 2.0
            ' Each slope is weighted by the span between its two neighbours; halving that span
            ' later gives the width of the point's cell, which runs from midpoint to midpoint.
            D = D + gDerivArray(WaveNum) * (WaveArray(SPCNum, WaveNum + 1) - WaveArray(SPCNum, WaveNum - 1))
        Next WaveNum
        D = D / 2.0
        ' The total width runs from the midpoint below WavSt to the midpoint above WavEnd, the
        ' same cells that weighted D, so D / W1 is a width-weighted average slope.
        W1 = WaveArray(SPCNum, WavEnd) - WaveArray(SPCNum, WavSt) + (WaveArray(SPCNum, WavEnd + 1) - WaveArray(SPCNum, WavEnd)) / 2.0 + (WaveArray(SPCNum, WavSt) - WaveArray(SPCNum, WavSt - 1)) / 2.0
        W2 = D / W1
        CalcDerivative = W2
    End Function

    ''' <summary>
    ''' Turns the derivative band, entry gIndexVal.Derivative - 1 of the band arrays, into
    ''' nearest-sample indexes and passes them to CalcDerivative. The band arrays are reordered in
    ''' place, so start ends up no greater than end.
    ''' </summary>
    Public Function CalcDerivBand(ByRef SPCNum As Short) As Single
        If gBandStartArray(gIndexVal.Derivative - 1) > gBandEndArray(gIndexVal.Derivative - 1) Then SwapSng(gBandStartArray(gIndexVal.Derivative - 1), gBandEndArray(gIndexVal.Derivative - 1))
        Dim WaveIndexSt, WaveIndexEnd As Short
        ' The search starts at 2, so after a possible step back the start is at least 1, which
        ' leaves a lower neighbour for CalcDerivative.
        WaveIndexSt = 2
        ' A huge wavelength is placed one past the last point (points run 0..NumPoints-1), so the
        ' While loops below stop there even when the band lies beyond the data. This overwrites
        ' that slot of WaveArray.
        WaveArray(SPCNum, Spectra(SPCNum).NumPoints) = 900000.0
        While gBandStartArray(gIndexVal.Derivative - 1) > WaveArray(SPCNum, WaveIndexSt)
            WaveIndexSt = WaveIndexSt + 1
        End While
        ' Snaps to whichever of the two bracketing samples is nearer. With samples 401 and 402 and
        ' a start of 401.3, 0.7 > 0.3, so the start moves back to 401. An exact match is never
        ' moved back.
        If WaveArray(SPCNum, WaveIndexSt) - gBandStartArray(gIndexVal.Derivative - 1) > gBandStartArray(gIndexVal.Derivative - 1) - WaveArray(SPCNum, WaveIndexSt - 1) Then WaveIndexSt = WaveIndexSt - 1
        WaveIndexEnd = WaveIndexSt
        While gBandEndArray(gIndexVal.Derivative - 1) > WaveArray(SPCNum, WaveIndexEnd)
            WaveIndexEnd = WaveIndexEnd + 1
        End While
        If WaveArray(SPCNum, WaveIndexEnd) - gBandEndArray(gIndexVal.Derivative - 1) > gBandEndArray(gIndexVal.Derivative - 1) - WaveArray(SPCNum, WaveIndexEnd - 1) Then WaveIndexEnd = WaveIndexEnd - 1
        ' When the end snaps to the sample just below the start, the band falls between two
        ' samples; both are used, so the span is two points wide.
        If WaveIndexEnd = WaveIndexSt - 1 Then
            WaveIndexSt = WaveIndexEnd
            WaveIndexEnd = WaveIndexSt + 1
        End If
        If WaveIndexEnd < WaveIndexSt Then WaveIndexEnd = WaveIndexSt
        CalcDerivBand = CalcDerivative(SPCNum, WaveIndexSt, WaveIndexEnd)
    End Function

    ''' <summary>
    ''' Splits the value into its quotient and remainder by 16 and writes them as the tens and units
    ''' of a decimal number. For 37: 37 / 16 gives 2 remainder 5, so the result is 25.
    ''' </summary>
    Public Function DecToHex(ByRef Decimal_Renamed As Object) As Short
        Dim ZeroCount, ByteValue As Short
        ZeroCount = CShort(Int(Decimal_Renamed / 16))
        ByteValue = CShort(Decimal_Renamed - ZeroCount * 16)
        DecToHex = CShort(ZeroCount * 10 + ByteValue)
    End Function

    ''' <summary>
    ''' Returns the sample standard deviation of column ElementNumber over rows 0..NumSamples-1 of
    ''' aSampleArray, using sqrt((sum of x^2 - n*mean^2)/(n-1)). For the samples 2 and 4: sum 6, sum
    ''' of squares 20, mean 3, n*mean^2 = 18, so (20-18)/1 = 2 and the result is about 1.414.
    ''' </summary>
    Public Function Deviation(ByRef ElementNumber As Short, ByRef aSampleArray(,) As Single, ByRef NumSamples As Short) As Single
        Dim Sample As Short
        Dim vA As Double
        Dim vB As Double
        Dim Sum As Double
        Dim st As Double = 0.0
        Dim SumSquared As Double
        Sum = 0.0
        SumSquared = 0.0
        For Sample = 0 To NumSamples - 1
            Sum = Sum + aSampleArray(Sample, ElementNumber)
            SumSquared = SumSquared + aSampleArray(Sample, ElementNumber) ^ 2.0
        Next
        vA = Sum / NumSamples
        vB = NumSamples * vA ^ 2.0
        ' Rounding can make the sum of squares no larger than n*mean^2 when the values are equal,
        ' and with a single sample the two are exactly equal. Such cases return 0 instead of
        ' taking the root of a non-positive number.
        If SumSquared > vB Then
            st = ((SumSquared - vB) / (NumSamples - 1)) ^ 0.5
        Else
            st = 0.0
        End If
        Deviation = CSng(st)
    End Function

    '*****************************************************************************
    '   Procedure: DoMath()
    '
    '****************************************************************************
    Public Sub DoMath(ByRef aOp As Short)
        ' Records the chosen operation for the later DoOperation routines, and clears the valid
        ' flag and the names of both operand buffers so that a new pair must be chosen.
        gMathOp = aOp
        gnValidSpectra = 0
        Spectra(1).FileName = ""
        Spectra(2).FileName = ""
    End Sub

    ''' <summary>
    ''' Chooses a tick or grid step from a range size. Small ranges map to 1, 2, 5 or 10; ranges
    ''' above 100 take the step of the highest threshold they exceed. For example, 750 exceeds 600
    ''' but not 1000, so the step is 100.
    ''' </summary>
    Public Function FindInterval(ByRef WaveNos As Single) As Single
        Dim wn As Single
        wn = WaveNos
        If wn < 2.0 Then
            FindInterval = 1.0
        ElseIf wn <= 10.0 Then
            FindInterval = 2.0
        ElseIf wn <= 50.0 Then
            FindInterval = 5.0
        ElseIf wn <= 100.0 Then
            FindInterval = 10.0
        ElseIf wn > 60000.0 Then
            FindInterval = 36000.0
        ElseIf wn > 40000.0 Then
            FindInterval = 18000.0
        ElseIf wn > 20000.0 Then
            FindInterval = 9000.0
        ElseIf wn > 10000.0 Then
            FindInterval = 4000.0
        ElseIf wn > 6000.0 Then
            FindInterval = 2500.0
        ElseIf wn > 2000.0 Then
            FindInterval = 400.0
        ElseIf wn > 1000.0 Then
            FindInterval = 200.0
        ElseIf wn > 600.0 Then
            FindInterval = 100.0
        ElseIf wn > 250.0 Then
            FindInterval = 50.0
        ElseIf wn > 100.0 Then
            FindInterval = 25.0
        Else
            ' This branch is reached only when none of the comparisons above hold, as with a NaN
            ' input.
            FindInterval = 200.0
        End If
    End Function

    ''' <summary>
    ''' Maps buffers 1..10 to 0 and buffers 11..17 to SPCNum - 10. Any other number leaves the
    ''' function's default Short value, 0.
    ''' </summary>
    Public Function FormFromSPCNum(ByRef SPCNum As Short) As Short
        Select Case SPCNum
            Case 1 To 10
                FormFromSPCNum = 0
            Case 11 To 11
                FormFromSPCNum = 1
            Case 12 To 12
                FormFromSPCNum = 2
            Case 13 To 13
                FormFromSPCNum = 3
            Case 14 To 14
                FormFromSPCNum = 4
            Case 15 To 15
                FormFromSPCNum = 5
            Case 16 To 16
                FormFromSPCNum = 6
            Case 17 To 17
                FormFromSPCNum = 7
        End Select
    End Function

    ''' <summary>
    ''' Builds the wavelength tables of both 256-pixel channels from quadratic coefficients. The low
    ''' and high limits are taken from the two ends of channel A.
    ''' </summary>
    Public Sub UseZeissCoeffs()
        Dim PixelCount As Short
        For PixelCount = 0 To 255
            ' The polynomial uses the 1-based pixel number, so array slot 0 evaluates at pixel 1,
            ' giving gCoeffA + gCoeffB + gCoeffC.
            gChAWaves(PixelCount) = CSng(gCoeffA + gCoeffB * (PixelCount + 1) + gCoeffC * (PixelCount + 1) * (PixelCount + 1))
            gChBWaves(PixelCount) = CSng(gCoeffD + gCoeffE * (PixelCount + 1) + gCoeffF * (PixelCount + 1) * (PixelCount + 1))
        Next PixelCount
        gLowWavelength = gChAWaves(0)
        gHighWavelength = gChAWaves(255)
    End Sub

    ''' <summary>
    ''' Sums the sample values of buffer SPCNum across band BandNumber, scaling the two edge points
    ''' by the part of their cell that lies inside the band. No wavelength spacing is multiplied in.
    ''' AverageVal receives the plain mean of the summed points, without the edge scaling. A
    ''' BandNumber of -1 returns 0 and leaves AverageVal unchanged.
    ''' </summary>
    Public Function Integrate(ByRef BandNumber As Short, ByRef AverageVal As Single, ByRef SPCNum As Short) As Single
        Dim WaveIndexSt, WaveIndexEnd, i, NumPoints As Short
        Dim Integral, SubTotal, BandTemp As Single
        If BandNumber <> -1 Then
            SubTotal = 0.0
            If gBandStartArray(BandNumber) > gBandEndArray(BandNumber) Then SwapSng(gBandStartArray(BandNumber), gBandEndArray(BandNumber))
            ' A band narrower than 0.01 is widened by 0.01. It widens upward, unless its end is
            ' within 0.01 of the top channel A wavelength, in which case it widens downward. The
            ' band arrays are changed in place.
            If gBandEndArray(BandNumber) - gBandStartArray(BandNumber) < 0.01 Then
                If gBandEndArray(BandNumber) > gChAWaves(255) - 0.01 Then
                    gBandStartArray(BandNumber) = CSng(gBandStartArray(BandNumber) - 0.01)
                Else
                    gBandEndArray(BandNumber) = CSng(gBandEndArray(BandNumber) + 0.01)
                End If
            End If
            WaveIndexSt = 2
            ' The same sentinel and nearest-sample snapping as CalcDerivBand; see the comments
            ' there.
            WaveArray(SPCNum, Spectra(SPCNum).NumPoints) = 900000.0
            While gBandStartArray(BandNumber) > WaveArray(SPCNum, WaveIndexSt)
                WaveIndexSt = WaveIndexSt + 1
            End While
            If WaveArray(SPCNum, WaveIndexSt) - gBandStartArray(BandNumber) > gBandStartArray(BandNumber) - WaveArray(SPCNum, WaveIndexSt - 1) Then WaveIndexSt = WaveIndexSt - 1
            WaveIndexEnd = WaveIndexSt
            While gBandEndArray(BandNumber) > WaveArray(SPCNum, WaveIndexEnd)
                WaveIndexEnd = WaveIndexEnd + 1
            End While
            If WaveArray(SPCNum, WaveIndexEnd) - gBandEndArray(BandNumber) > gBandEndArray(BandNumber) - WaveArray(SPCNum, WaveIndexEnd - 1) Then WaveIndexEnd = WaveIndexEnd - 1
            If WaveIndexEnd = WaveIndexSt - 1 Then
                WaveIndexSt = WaveIndexEnd
                WaveIndexEnd = WaveIndexSt + 1
            End If
            If WaveIndexEnd < WaveIndexSt Then WaveIndexEnd = WaveIndexSt
            For i = WaveIndexSt To WaveIndexEnd
                SubTotal = SubTotal + DataArray(SPCNum, i)
            Next i
            Integral = SubTotal
            ' For the start edge with samples 400, 401 and 402, a snapped start at 401 and a band
            ' start of 400.8: the cell begins at 400.5, and (0.3 / 2) * 2 = 0.3, so 0.3 of the
            ' first point's value is subtracted. The end edge mirrors this, using the gap from the
            ' band end up to the upper midpoint.
            BandTemp = gBandStartArray(BandNumber)
            ' Each edge correction divides by the full span to the neighbours of its own edge
            ' point.
            Integral = Integral - ((BandTemp - (WaveArray(SPCNum, WaveIndexSt) + WaveArray(SPCNum, WaveIndexSt - 1)) / 2.0) / (WaveArray(SPCNum, WaveIndexSt + 1) - WaveArray(SPCNum, WaveIndexSt - 1))) * 2.0 * DataArray(SPCNum, WaveIndexSt)
            Integral = Integral - (((WaveArray(SPCNum, WaveIndexEnd) + WaveArray(SPCNum, WaveIndexEnd + 1)) / 2.0 - gBandEndArray(BandNumber)) / (WaveArray(SPCNum, WaveIndexEnd + 1) - WaveArray(SPCNum, WaveIndexEnd - 1))) * 2.0 * DataArray(SPCNum, WaveIndexEnd)
            ' The end index is never below the start index here, so the count is at least 1.
            NumPoints = CShort(WaveIndexEnd - WaveIndexSt + 1)
            If NumPoints > 0 Then
                AverageVal = SubTotal / NumPoints
            Else
                AverageVal = 0.0
            End If
            Integrate = Integral
        Else
            Integrate = 0.0
        End If
    End Function

    ''' <summary>
    ''' Base-10 logarithm by change of base. Zero and negative inputs return 0 instead of failing.
    ''' </summary>
    Public Function LOG10(ByRef X As Single) As Single
        If X > 0.0 Then
            LOG10 = CSng(Math.Log(X) / Math.Log(10.0))
        Else
            LOG10 = 0.0
        End If
    End Function

    ''' <summary>
    ''' Rounds to a few significant digits by finding a power-of-ten scale Inc, then computing
    ''' Int(X*Inc + 0.5001)/Inc. Str(1.23456) gives " 1.23456": the point is at position 3 and the
    ''' third significant digit at position 5, so Inc = 100 and the result is 1.23.
    ''' </summary>
    Public Function Round(ByRef X As Single) As Single
        Dim sd, currentChar, Mid_Renamed, Len_Renamed As Short
        Dim foundSigDigit, exponent, loc As Short
        Dim Inc As Single
        Dim XTemp As String
        ' Str puts a sign position in front of the number, so character positions count from that
        ' extra leading character.
        XTemp = Str(X)
        Mid_Renamed = CShort(InStr(XTemp, "E"))
        If Mid_Renamed <> 0 Then
            ' In exponent form the scale is 10^(3 - exponent). For 12345678, written with E+07,
            ' Inc is 1E-4, and Int(1234.5678 + 0.5001) / 1E-4 gives 12350000.
            exponent = CShort(Val(Mid(XTemp, Mid_Renamed + 1)))
            Inc = CSng(10.0 ^ (3 - exponent))
        Else
            Len_Renamed = CShort(Len(XTemp))
            loc = CShort(InStr(XTemp, "."))
            If loc = 0 Then loc = Len_Renamed
            foundSigDigit = 0
            sd = 0
            For currentChar = 1 To Len_Renamed
                Mid_Renamed = CShort(Asc(Mid(XTemp, currentChar, 1)))
                ' Before the first significant digit only 1-9 count (code above 48); after it,
                ' foundSigDigit lowers the bound, so 0 also counts. The point and the sign
                ' position never count.
                If Mid_Renamed > 48 - foundSigDigit And Mid_Renamed < 58 Then
                    foundSigDigit = 1
                    sd = sd + 1
                    If sd > 2 Then Exit For
                End If
            Next currentChar
            ' After an Exit For, currentChar is the position of the third significant digit. If
            ' the loop runs out first, currentChar is one past the end of the string.
            Inc = CSng(10.0 ^ (currentChar - loc))
        End If
        Round = CSng(Int(X * Inc + 0.5001) / Inc)
    End Function

    ''' <summary>
    ''' Splits a path into a drive such as "C:", a directory ending in a backslash, and the name
    ''' after it. For "C:\data\a.spc": Drive is "C:", Directory is "\data\" and FileName is "a.spc".
    ''' Directory and FileName are assigned only when a backslash is found, so otherwise the
    ''' caller's values stay as they were.
    ''' </summary>
    Public Sub SeparatePath(ByRef Path As String, ByRef Drive As String, ByRef Directory As String, ByRef FileName As String)
        Dim StrLen As Short
        Dim XPath As String = Path
        ' A colon in the second position marks a drive prefix, which is removed before the
        ' directory search.
        If Mid(XPath, 2, 1) = ":" Then
            Drive = Left(XPath, 2)
            XPath = Mid(XPath, 3)
        Else
            Drive = ""
        End If
        StrLen = CShort(Len(XPath))
        If StrLen > 0 Then
            ' Walks back from the end to the last backslash, stopping at the first character, so a
            ' single leading backslash still splits.
            While StrLen > 1 And Mid(XPath, StrLen, 1) <> "\"
                StrLen = StrLen - 1
            End While
            If Mid(XPath, StrLen, 1) = "\" Then
                Directory = Left(XPath, StrLen)
                FileName = Mid(XPath, StrLen + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exchanges two caller variables through ByRef. SwapSng is the Single version that
    ''' CalcDerivBand and Integrate use to put a band's start before its end.
    ''' </summary>
    Public Sub SwapInt(ByRef X As Short, ByRef Y As Short)
        Dim i As Short
        i = X
        X = Y
        Y = i
    End Sub

    Public Sub SwapSng(ByRef X As Single, ByRef Y As Single)
        Dim i As Single
        i = X
        X = Y
        Y = i
    End Sub

    ''' <summary>
    ''' Validates the operands for a math operation, zeroes the first 257 points of buffers 1 and 2,
    ''' and writes the result of MathOp into buffer 0, using buffer 1's point count and X range.
    ''' Operand B is rescaled by the ratio of the two reference rows so that it shares A's
    ''' reference.
    ''' </summary>
    Public Sub XDoMath(ByRef MathOp As Short)
        Dim wv1, wv2, alpha, theta As Single
        Dim Index, WaveNumber, IntegTime, Spc1Start, Spc2Start, MathSource1, MathSource2, MathSource, NewOp As Short
        Dim HeaderText As String
        gnValidSpectra = 0
        Select Case MathOp
            Case 4
                MathSource1 = SOURCE_DATA
                MathSource2 = SOURCE_DATA
            Case 5
                If gTransFormA <> 0.0 Then
                    MathSource1 = SOURCE_NEW
                    MathSource2 = SOURCE_NEW
                End If
        End Select
        gnSPCNum = 1
        ' Execution continues only for MathOp 5 with gTransFormA equal to 0; every other
        ' combination shows a message and returns.
        If MathOp <> 5 Or gTransFormA <> 0.0 Then
            MsgBox("Invalid File Name!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "UniSpec")
            Exit Sub
        End If
        For WaveNumber = 0 To 256
            DataArray(gnSPCNum, WaveNumber) = 0.0
        Next WaveNumber
        Select Case MathOp
            Case 4
                MathSource1 = SOURCE_DATA
                MathSource2 = SOURCE_DATA
            Case 5
                If gTransFormB <> 0.0 Then
                    MathSource1 = SOURCE_NEW
                    MathSource2 = SOURCE_NEW
                End If
        End Select
        gnSPCNum = 2

        If MathOp <> 5 Or gTransFormA <> 0.0 Then
            MsgBox("Invalid File Name!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "UniSpec")
            Exit Sub
        End If
        For WaveNumber = 0 To 256
            DataArray(gnSPCNum, WaveNumber) = 0.0
        Next WaveNumber
        gnValidSpectra = 0
        If gnValidSpectra <> -1 Then
            MsgBox("File Error!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "UniSpec")
            Exit Sub
        End If
        gnValidSpectra = 0
        If gnValidSpectra <> -1 Then
            MsgBox("File Error!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "UniSpec")
            Exit Sub
        End If
        gnSPCNum = 0
        Spectra(gnSPCNum).NumPoints = Spectra(1).NumPoints
        Spectra(gnSPCNum).MaxX = Spectra(1).MaxX
        Spectra(gnSPCNum).MinX = Spectra(1).MinX
        Spectra(gnSPCNum).IntegrationTime = Spectra(1).IntegrationTime
        For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
            ' A zero reference is replaced by 1 in both operand buffers, so the divisions by
            ' RefArray below cannot divide by zero.
            If RefArray(1, Index) = 0.0 Then RefArray(1, Index) = 1.0
            If RefArray(2, Index) = 0.0 Then RefArray(2, Index) = 1.0
        Next Index

        Select Case MathOp
            Case 1 ' A + B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' B * Ref1 / Ref2 puts B on A's reference. For example, B=50, Ref1=200 and
                    ' Ref2=100 add 100 to A.
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) + (DataArray(2, Index) * RefArray(1, Index)) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = RefArray(1, Index)
                Next Index
            Case 2 ' A - B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) - ((DataArray(2, Index) * RefArray(1, Index)) / RefArray(2, Index))
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = RefArray(1, Index)
                Next Index
            Case 3 ' A * B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' Multiplication and division use B divided by its own reference, giving a
                    ' ratio, while A keeps its raw value.
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) * (DataArray(2, Index) / RefArray(2, Index))
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = RefArray(1, Index)
                Next Index
            Case 4 ' A / B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' When B is zero the quotient is replaced by 1.0 instead of dividing.
                    If DataArray(2, Index) <> 0.0 Then
                        DataArray(gnSPCNum, Index) = DataArray(1, Index) / (DataArray(2, Index) / RefArray(2, Index))
                    Else
                        DataArray(gnSPCNum, Index) = 1.0
                    End If
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = RefArray(1, Index)
                Next Index
            Case 5 ' Ax + By + C
                ' With no A or B term, the result spans the 256 channel A wavelengths, and those
                ' wavelengths are first copied into buffer 1 so that the loop below can take them
                ' from there.
                If gTransFormA = 0.0 And gTransFormB = 0.0 Then 'No Ax or By term
                    'Set intercept = numerator
                    Spectra(gnSPCNum).NumPoints = 256
                    gnValidSpectra = -1
                    Spectra(gnSPCNum).MinX = gChAWaves(0)
                    Spectra(gnSPCNum).MaxX = gChAWaves(255)
                    For WaveNumber = 0 To 255
                        WaveArray(1, WaveNumber) = gChAWaves(WaveNumber)
                    Next WaveNumber
                End If
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' The constant C is multiplied by buffer 1's reference row, so it is scaled
                    ' like the other terms.
                    DataArray(gnSPCNum, Index) = gTransFormA * DataArray(1, Index) + gTransFormB * DataArray(2, Index) * RefArray(1, Index) / RefArray(2, Index) + gTransFormC * RefArray(1, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = RefArray(1, Index)
                Next Index
        End Select

        If gnValidSpectra = -1 Then
            NumOverlays = 0
            gStartSPCNum = gnSPCNum
            HeaderText = "Wavelength (nm)"
            gMainForm.pbScanChart.Refresh()
            If gBeepOn <> 0 Then gSoundPlayer.Play()
            NumOverlays = 1
            If gAutoSaveOn <> 0 Then
            End If
        End If
    End Sub

    '****************************************************************************
    '   Function: ARCSIN(X As Double)  As Double
    '
    '   Purpose:  Calculates the arcsin of X. Only works for |X| <= 1.0
    '****************************************************************************
    Public Function ARCSIN(ByRef X As Double) As Double
        Select Case X
            Case 1.0
                ARCSIN = 1.5707963267949
            Case -1.0
                ARCSIN = -1.5707963267949
            Case Else
                ' Uses atan(x / sqrt(1 - x^2)). The two exact cases above return ±pi/2 and avoid
                ' dividing by zero. For X = 0.5: 0.5 / sqrt(0.75) is about 0.577, whose arctangent
                ' is about 0.5236.
                ARCSIN = Math.Atan(X / (1.0 - X ^ 2) ^ 0.5)
        End Select
    End Function

    '****************************************************************************
    '   Procedure: AverageBuffers()
    '
    '   Purpose:   Renamed from AverageFiles and modified for release 3.1.
    '
    '****************************************************************************
    Public Sub AverageBuffers(ByVal aSourceArray() As String, ByVal aDestBufID As Short)
        ' Averages the scans named in aSourceArray as Data/Ref ratios into buffer 2, optionally
        ' with mean-minus and mean-plus deviation curves in buffers 1 and 0. It then shows them in
        ' a modal graph. The view and marker globals are captured here and restored after the
        ' dialog closes.
        Dim index, mNameLen As Short
        Dim ptrEquals As Short
        Dim ptrComma As Short
        Dim sID As String
        Dim ID As Short
        Dim mScans As ScansData.ScanObject
        Dim lScans As System.Collections.ArrayList
        lScans = gScanData.GetScansAL()
        Dim scanForm As GraphDlg
        Dim viewReflectanceOn As Short = gViewReflectanceOn
        Dim viewAbsorbanceOn As Short = gViewAbsorbanceOn
        Dim viewCh1 As Boolean = gViewCh1
        Dim MarkValue As Short = gMarkerActive
        Dim curInterval As Single
        Dim DestBufferArray, Slot1, SourceBufID As Short
        Dim Slot2, LastNumPts As Short
        Dim DataSample As Short
        Dim XBarArray(,) As Single
        Dim BufNum1, BufNum2, BufNum3 As Short
        ' Buffer 3 accumulates the sum of the ratios, buffer 4 receives each scan in turn, and
        ' buffer 5 keeps the first scan's reference row for the deviation curves.
        gnValidSpectra = -1
        DestBufferArray = 3
        BufNum3 = 4
        BufNum1 = 5

        gShowStdError = gDlgShowStdError
        '.....See if user wants deviation
        If gShowStdError Then
            BufNum2 = 0
            Slot1 = 1
            Slot2 = 2
        Else
            Slot2 = 2
        End If
        '.....(Re)set number points to max for new set of spectra
        LastNumPts = 257
        '.....Zero out arrays
        For DataSample = 0 To 256
            DataArray(DestBufferArray, DataSample) = 0.0
            RefArray(DestBufferArray, DataSample) = 0.0
        Next
        ' Holds one row of ratios per scan. It has gFilesToAverage rows, so aSourceArray must not
        ' hold more entries than that.
        ReDim XBarArray(gFilesToAverage - 1, 257)
        For SourceBufID = 0 To (aSourceArray.Length - 1)
            ' The scan index is the text between the first colon and the first comma. For
            ' "Scan:3,x", the colon is at 4 and the comma at 6, so Substring(5, 1) yields "3".
            ptrEquals = CShort(aSourceArray(SourceBufID).IndexOf(":"))
            ptrComma = CShort(aSourceArray(SourceBufID).IndexOf(","))
            mNameLen = ptrComma - ptrEquals
            sID = aSourceArray(SourceBufID).Substring((ptrEquals + 1), mNameLen - 1)
            ID = CShort(sID)
            mScans = CType(lScans.Item(ID), ScansData.ScanObject)
            gnSPCNum = BufNum3
            mScans.CopyToSpectraArrays(BufNum3, True)
            ' An interpolation failure is only logged, and the scan is averaged as loaded.
            If gBinInterpolate <> 0 Then
                Try
                    BinInterpolate(BufNum3)
                Catch ex As Exception
                    DebugLogWriteLine("AverageBuffers: interpolation ex=" & ex.Message, ETrace.eBreif)
                End Try
            End If
            ' The correction scan is loaded into buffer 20 because ApplyRCF reads it from there.
            ' gnSPCNum must point at buffer 4 first, since ApplyRCF rescales the reference of
            ' buffer gnSPCNum.
            If gCurrentRcfID <> -1 Then
                mScans = CType(lScans.Item(gCurrentRcfID), ScansData.ScanObject)
                mScans.CopyToSpectraArrays(20, True)
                gnSPCNum = BufNum3
                ApplyRCF()
            End If

            'check for zero reference
            For index = 0 To Spectra(BufNum3).NumPoints - 1
                If RefArray(BufNum3, index) = 0.0 Then RefArray(BufNum3, index) = 1.0
            Next index
            If SourceBufID = 0 Then
                For index = 0 To Spectra(BufNum3).NumPoints - 1
                    RefArray(BufNum1, index) = RefArray(BufNum3, index)
                Next index
            End If
            gShowStdError = gDlgShowStdError
            For index = 0 To Spectra(BufNum3).NumPoints - 1
                ' Each scan contributes its point-wise Data/Ref ratio, so scans with different
                ' references are averaged on a common footing.
                DataArray(DestBufferArray, index) = DataArray(DestBufferArray, index) + DataArray(BufNum3, index) / RefArray(BufNum3, index)
                '.....if user wants deviation, save value in a big array
                If gShowStdError Then XBarArray(SourceBufID, index) = DataArray(BufNum3, index) / RefArray(BufNum3, index)
            Next index
            If LastNumPts > Spectra(BufNum3).NumPoints Then LastNumPts = Spectra(BufNum3).NumPoints
        Next SourceBufID
        Spectra(Slot2).NumPoints = LastNumPts
        For DataSample = 0 To Spectra(Slot2).NumPoints - 1
            ' The sum is divided by the number of source strings, giving the mean ratio.
            DataArray(Slot2, DataSample) = DataArray(DestBufferArray, DataSample) / aSourceArray.Length
            WaveArray(Slot2, DataSample) = WaveArray(BufNum3, DataSample)
        Next
        Spectra(Slot2).m_Date = ""
        Spectra(Slot2).FileName = ""
        Spectra(Slot2).IntegrationTime = 0.0
        Spectra(Slot2).m_SPA = 0

        '.....Do we need to calc error bars?
        If gShowStdError Then
            For index = 0 To Spectra(Slot2).NumPoints - 1
                ' Deviation reads gFilesToAverage rows of the per-scan ratios for this point, and
                ' the result is subtracted to give buffer 1 and added to give buffer 0.
                curInterval = Deviation(index, XBarArray, gFilesToAverage)
                DataArray(Slot1, index) = DataArray(Slot2, index) - curInterval
                DataArray(BufNum2, index) = DataArray(Slot2, index) + curInterval
                WaveArray(Slot1, index) = WaveArray(BufNum3, index)
                WaveArray(BufNum2, index) = WaveArray(BufNum3, index)
                RefArray(Slot1, index) = RefArray(BufNum1, index)
                RefArray(BufNum2, index) = RefArray(BufNum1, index)
            Next index
            CopySpectraTypeExcludeData(BufNum3, BufNum2)
            CopySpectraTypeExcludeData(BufNum3, Slot1)
            CopySpectraTypeExcludeData(BufNum3, Slot2)
        End If
        ' With error bars, the three curves sit in buffers 0, 1 and 2 and display starts at 0;
        ' otherwise only buffer 2 is shown. The increment below makes the overlay count 3 or 1.
        If gShowStdError Then
            NumOverlays = 2
            gStartSPCNum = BufNum2
        Else
            NumOverlays = 0
            gStartSPCNum = Slot2
        End If

        Spectra(Slot2).MinX = Spectra(BufNum3).MinX
        Spectra(Slot2).MaxX = Spectra(BufNum3).MaxX
        gnSPCNum = Slot2
        gnMainViewSpectraNumber = Slot2
        gstrMainViewXLabel = ""
        ' These globals are set only while the modal dialog is open; the saved values are put back
        ' right after ShowDialog returns.
        processing = -1
        gViewReflectanceOn = 0
        gViewAbsorbanceOn = 0
        gViewCh1 = False
        gMathOp = 7
        NumOverlays = NumOverlays + 1

        If gBeepOn <> 0 Then gSoundPlayer.Play()
        scanForm = New GraphDlg
        scanForm.Text = "Average Reflectance"
        scanForm.ShowDialog()
        processing = 0
        gMainForm.pbScanChart.Invalidate()
        gViewReflectanceOn = viewReflectanceOn
        gViewAbsorbanceOn = viewAbsorbanceOn
        gViewCh1 = viewCh1
        gMarkerActive = MarkValue
    End Sub

    ''' <summary>
    ''' Loads the two operands named in gBiMathNameArray, second into buffer 2 and first into buffer
    ''' 1, then computes gMathOp into buffer 0 and shows it in a modal graph. Any exception in the
    ''' computation or display is logged and shown as a message. Nothing is displayed unless
    ''' gnValidSpectra is -1.
    ''' </summary>
    Public Sub ProcessMathFiles()
        Dim mScans As ScansData.ScanObject
        Dim lScans As System.Collections.ArrayList
        lScans = gScanData.GetScansAL()

        Dim scanForm As GraphDlg
        Dim viewReflectanceOn As Short = gViewReflectanceOn
        Dim viewAbsorbanceOn As Short = gViewAbsorbanceOn
        Dim viewCh1 As Boolean = gViewCh1
        Dim Index, mNameLen, ptrEquals, ptrComma As Short
        Dim sID As String
        Dim ID As Short

        ' Buffer 2 is loaded first because its step also loads the correction scan into buffer 20;
        ' buffer 1's ApplyRCF reuses that scan.
        gnSPCNum = 2
        ptrEquals = CShort(gBiMathNameArray(1).IndexOf(":"))
        ptrComma = CShort(gBiMathNameArray(1).IndexOf(","))
        mNameLen = ptrComma - ptrEquals
        sID = gBiMathNameArray(1).Substring((ptrEquals + 1), mNameLen - 1)
        ID = CShort(sID)
        mScans = CType(lScans.Item(ID), ScansData.ScanObject)
        mScans.CopyToSpectraArrays(gnSPCNum, True)
        If gBinInterpolate <> 0 Then
            Try
                BinInterpolate(gnSPCNum)
            Catch ex As Exception
                DebugLogWriteLine("ProcessMathFiles: interpolation ex=" & ex.Message, ETrace.eBreif)
            End Try
        End If
        ' ApplyRCF acts on buffer gnSPCNum, which is 2 at this point.
        If gCurrentRcfID <> -1 Then
            mScans = CType(lScans.Item(gCurrentRcfID), ScansData.ScanObject)
            mScans.CopyToSpectraArrays(20, True)
            ApplyRCF()
        End If

        gnSPCNum = 1
        ptrEquals = CShort(gBiMathNameArray(0).IndexOf(":"))
        ptrComma = CShort(gBiMathNameArray(0).IndexOf(","))
        mNameLen = ptrComma - ptrEquals
        sID = gBiMathNameArray(0).Substring((ptrEquals + 1), mNameLen - 1)
        ID = CShort(sID)
        mScans = CType(lScans.Item(ID), ScansData.ScanObject)
        mScans.CopyToSpectraArrays(gnSPCNum, True)


        If gBinInterpolate <> 0 Then
            Try
                BinInterpolate(gnSPCNum)
            Catch ex As Exception
                DebugLogWriteLine("ProcessMathFiles: interpolation ex=" & ex.Message, ETrace.eBreif)
            End Try
        End If
        ' gnSPCNum is now 1, so the correction already in buffer 20 is applied to the first
        ' operand.
        If gCurrentRcfID <> -1 Then
            ApplyRCF()
        End If
        '.....Perform operation
        Try
            gnValidSpectra = -1
            '.....Data is stored in DataArray(gnSPCNum,i) so do defaults
            gnSPCNum = 0
            Spectra(gnSPCNum).NumPoints = Spectra(1).NumPoints
            Spectra(gnSPCNum).MaxX = Spectra(1).MaxX
            Spectra(gnSPCNum).MinX = Spectra(1).MinX
            Spectra(gnSPCNum).IntegrationTime = Spectra(1).IntegrationTime
            Spectra(gnSPCNum).FileName = ""
            ' A zero reference becomes 1 so that the reflectance forms can divide by it.
            For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                If RefArray(1, Index) = 0.0 Then RefArray(1, Index) = 1.0
                If RefArray(2, Index) = 0.0 Then RefArray(2, Index) = 1.0
            Next Index
            '.....Do actual math
            Select Case Spectra(1).SpectraType
                ' The first type chooses how operand A is read and the second how operand B is
                ' read. Type 1 is read as Data/Ref, type 2 as raw Data, and other types as the
                ' RefArray row.
                Case 1
                    Select Case Spectra(2).SpectraType
                        Case 1
                            DoOperationRefl(DataArray, DataArray)
                        Case 2
                            DoOperationReflFirstOp(DataArray, DataArray)
                        Case Else    'ABSORBANCE or TRANSMISSION
                            DoOperationReflFirstOp(DataArray, RefArray)
                    End Select
                Case 2
                    Select Case Spectra(2).SpectraType
                        Case 1
                            DoOperationReflSecondOp(DataArray, DataArray)
                        Case 2
                            DoOperation(DataArray, DataArray)
                        Case Else    'ABSORBANCE or TRANSMISSION
                            DoOperation(DataArray, RefArray)
                    End Select
                Case Else    'ABSORBANCE or TRANSMISSION
                    Select Case Spectra(2).SpectraType
                        Case 1
                            DoOperationReflSecondOp(RefArray, DataArray)
                        Case 2
                            DoOperation(RefArray, DataArray)
                        Case Else    'ABSORBANCE or TRANSMISSION
                            DoOperation(RefArray, RefArray)
                    End Select
            End Select
            '.....If valid spectra is true then display
            If gnValidSpectra = -1 Then
                NumOverlays = 0
                gStartSPCNum = gnSPCNum
                gnMainViewSpectraNumber = gnSPCNum
                gMarkerToView = gnSPCNum
                gstrMainViewXLabel = "Wavelength (nm)"

                processing = -1
                gViewReflectanceOn = 0
                gViewAbsorbanceOn = 0
                gViewCh1 = False

                If gBeepOn <> 0 Then gSoundPlayer.Play()
                scanForm = New GraphDlg
                scanForm.Text = "Math operation result"
                scanForm.ShowDialog()
                processing = 0
                gMainForm.pbScanChart.Invalidate()
                gViewReflectanceOn = viewReflectanceOn
                gViewAbsorbanceOn = viewAbsorbanceOn
                gViewCh1 = viewCh1
                NumOverlays = 1
            End If
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            Dim msg As String = String.Format("{0} Error processing selected files.", ex.Message)
            DebugLogWriteLine(msg, ETrace.eBreif)
            MsgBox(msg, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    ''' <summary>
    ''' Combines row 1 of Array1 with row 2 of Array2 as given, without any reference division,
    ''' writes the result into buffer 0, and sets its reference row to 1 so the values stand as
    ''' final.
    ''' </summary>
    Private Sub DoOperation(ByRef Array1(,) As Single, ByRef Array2(,) As Single)
        Dim Index As Short

        gnSPCNum = 0
        Select Case gMathOp
            Case 1 ' A + B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) + Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    If Spectra(2).SpectraType = 3 Then RefArray(gnSPCNum, Index) = 1.0 Else RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 2 ' A - B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) - Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    If Spectra(2).SpectraType = 3 Then RefArray(gnSPCNum, Index) = 1.0 Else RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 3 ' A * B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) * Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    If Spectra(2).SpectraType = 3 Then RefArray(gnSPCNum, Index) = 1.0 Else RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 4 ' A / B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' A zero divisor produces 1.0 instead of a division.
                    If Array2(2, Index) <> 0.0 Then
                        DataArray(gnSPCNum, Index) = Array1(1, Index) / Array2(2, Index)
                    Else
                        DataArray(gnSPCNum, Index) = 1.0
                    End If
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    If Spectra(2).SpectraType = 3 Then RefArray(gnSPCNum, Index) = 1.0 Else RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 5 ' Ax + By + C
                ' With no A or B term, the result spans the 256 channel A wavelengths; those are
                ' written into buffer 1 first so the loop below copies them into buffer 0.
                If gTransFormA = 0.0 And gTransFormB = 0.0 Then
                    Spectra(gnSPCNum).NumPoints = 256
                    gnValidSpectra = -1
                    Spectra(gnSPCNum).MinX = gChAWaves(0)
                    Spectra(gnSPCNum).MaxX = gChAWaves(255)
                    For Index = 0 To 255
                        WaveArray(1, Index) = gChAWaves(Index)
                    Next Index
                End If
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' For example, with A=2, B=0.5, C=1, x=10 and y=4, the result is 20 + 2 + 1 =
                    ' 23.
                    DataArray(gnSPCNum, Index) = (gTransFormA * Array1(1, Index)) + gTransFormB * Array2(2, Index) + gTransFormC
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    If Spectra(2).SpectraType = 3 Then RefArray(gnSPCNum, Index) = 1.0 Else RefArray(gnSPCNum, Index) = 1.0
                Next Index
        End Select
    End Sub

    ''' <summary>
    ''' Both operands are read as Data/Ref ratios taken straight from rows 1 and 2 of DataArray and
    ''' RefArray. The two array arguments are not read. The result's reference row is 1.
    ''' </summary>
    Private Sub DoOperationRefl(ByRef Array1(,) As Single, ByRef Array2(,) As Single)
        Dim Index As Short

        gnSPCNum = 0
        Select Case gMathOp
            Case 1 ' A + B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) / RefArray(1, Index) + DataArray(2, Index) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 2 ' A - B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) / RefArray(1, Index) - DataArray(2, Index) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 3 ' A * B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = DataArray(1, Index) / RefArray(1, Index) * (DataArray(2, Index) / RefArray(2, Index))
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 4 ' A / B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    ' The guard tests B's raw data for zero. Because references were made non-zero
                    ' earlier, the ratio in the divisor is then non-zero as well.
                    If DataArray(2, Index) <> 0.0 Then
                        DataArray(gnSPCNum, Index) = DataArray(1, Index) / RefArray(1, Index) / (DataArray(2, Index) / RefArray(2, Index))
                    Else
                        DataArray(gnSPCNum, Index) = 1.0
                    End If
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 5 ' Ax + By + C
                If gTransFormA = 0.0 And gTransFormB = 0.0 Then
                    Spectra(gnSPCNum).NumPoints = 256
                    gnValidSpectra = -1
                    Spectra(gnSPCNum).MinX = gChAWaves(0)
                    Spectra(gnSPCNum).MaxX = gChAWaves(255)
                    For Index = 0 To 255
                        WaveArray(1, Index) = gChAWaves(Index)
                    Next Index
                End If
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = gTransFormA * DataArray(1, Index) / RefArray(1, Index) + gTransFormB * DataArray(2, Index) / RefArray(2, Index) + gTransFormC
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
        End Select
    End Sub


    ''' <summary>
    ''' Operand A is read as Array1 row 1 divided by buffer 1's reference; operand B is taken as
    ''' Array2 row 2 unchanged. The result goes to buffer 0 with a reference of 1.
    ''' </summary>
    Private Sub DoOperationReflFirstOp(ByRef Array1(,) As Single, ByRef Array2(,) As Single)
        Dim Index As Short

        gnSPCNum = 0
        Select Case gMathOp
            Case 1 ' A + B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) / RefArray(1, Index) + Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 2 ' A - B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) / RefArray(1, Index) - Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 3 ' A * B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) / RefArray(1, Index) * Array2(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 4 ' A / B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    If Array2(2, Index) <> 0.0 Then
                        DataArray(gnSPCNum, Index) = Array1(1, Index) / RefArray(1, Index) / Array2(2, Index)
                    Else
                        DataArray(gnSPCNum, Index) = 1.0
                    End If
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 5 ' Ax + By + C
                If gTransFormA = 0.0 And gTransFormB = 0.0 Then
                    Spectra(gnSPCNum).NumPoints = 256
                    gnValidSpectra = -1
                    Spectra(gnSPCNum).MinX = gChAWaves(0)
                    Spectra(gnSPCNum).MaxX = gChAWaves(255)
                    For Index = 0 To 255
                        WaveArray(1, Index) = gChAWaves(Index)
                    Next Index
                End If
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = gTransFormA * Array1(1, Index) / RefArray(1, Index) + gTransFormB * Array2(2, Index) + gTransFormC
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
        End Select
    End Sub


    ''' <summary>
    ''' Operand A is taken as Array1 row 1 unchanged; operand B is read as Array2 row 2 divided by
    ''' buffer 2's reference. The result goes to buffer 0 with a reference of 1.
    ''' </summary>
    Private Sub DoOperationReflSecondOp(ByRef Array1(,) As Single, ByRef Array2(,) As Single)
        Dim Index As Short

        gnSPCNum = 0
        Select Case gMathOp
            Case 1 ' A + B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) + Array2(2, Index) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 2 ' A - B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) - Array2(2, Index) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 3 ' A * B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = Array1(1, Index) * Array2(2, Index) / RefArray(2, Index)
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 4 ' A / B
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    If Array2(2, Index) <> 0.0 Then
                        DataArray(gnSPCNum, Index) = Array1(1, Index) / (Array2(2, Index) / RefArray(2, Index))
                    Else
                        DataArray(gnSPCNum, Index) = 1.0
                    End If
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
            Case 5 ' Ax + By + C
                If gTransFormA = 0.0 And gTransFormB = 0.0 Then
                    Spectra(gnSPCNum).NumPoints = 256
                    gnValidSpectra = -1
                    Spectra(gnSPCNum).MinX = gChAWaves(0)
                    Spectra(gnSPCNum).MaxX = gChAWaves(255)
                    For Index = 0 To 255
                        WaveArray(1, Index) = gChAWaves(Index)
                    Next Index
                End If
                For Index = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(gnSPCNum, Index) = gTransFormA * Array1(1, Index) + gTransFormB * Array2(2, Index) / RefArray(2, Index) + gTransFormC
                    WaveArray(gnSPCNum, Index) = WaveArray(1, Index)
                    RefArray(gnSPCNum, Index) = 1.0
                Next Index
        End Select
    End Sub

    ''' <summary>
    ''' Resamples points 0..247 of buffer aSPC, indexed by channel B pixel, onto the channel A
    ''' wavelengths by linear interpolation between neighbouring channel B pixels. Then it clamps
    ''' each value. Points whose wavelength lies outside the channel B range keep their original
    ''' value.
    ''' </summary>
    Public Sub BinInterpolate(aSPC As Short)
        '*****************************************************************
        '.....if binned to interpolated then interpolate result
        Dim mChARange As String
        ' A copy of the original values is kept because DataArray is overwritten in place, while
        ' later points still need the original neighbours.
        Dim origData(247) As Single
        For k As Short = 0 To 247
            origData(k) = DataArray(aSPC, k)
        Next k
        For i As Short = 0 To 247
            ' The search for a bracketing pair assumes gChBWaves rises with pixel number.
            If gChAWaves(i) <= gChBWaves(0) Then
                mChARange = "A range less than B range"
            ElseIf gChAWaves(i) >= gChBWaves(247) Then
                mChARange = "A range greater than B range"
            Else
                ' need this counter
                Dim pixel As Short
                ' assume failed search and succeed if in range
                Dim found As Boolean = False
                For pixel = 1 To 247
                    ' Stops at the first channel B wavelength above the target. Since the target
                    ' exceeds gChBWaves(0), stepping back one pixel gives a lower neighbour at
                    ' index 0 or above. With B wavelengths 500 and 502 and a target of 501, the
                    ' value is the midpoint of the two original samples.
                    If gChBWaves(pixel) > gChAWaves(i) Then
                        found = True
                        Exit For
                    End If
                Next pixel
                If Not found Then
                    mChARange = "could not find B wave above " & CStr(gChAWaves(i))
                Else
                    ' push counter back one
                    pixel = pixel - 1
                    'calc interpolated data pt
                    DataArray(aSPC, i) = (gChAWaves(i) - gChBWaves(pixel)) _
                                       / (gChBWaves(pixel + 1) - gChBWaves(pixel)) _
                                       * (origData(pixel + 1) - origData(pixel)) _
                                       + origData(pixel)
                End If
            End If
            ' Negative results become 0, results between 0 and 0.1 also become 0, and results
            ' above 65534 are capped at 65535.
            If DataArray(aSPC, i) < 0.0 Then
                DataArray(aSPC, i) = 0.0
                DebugLogWriteLine("BinInterpolate: calc value less than zero", ETrace.eVerbose)
            End If
            If DataArray(aSPC, i) > 0.0 And DataArray(aSPC, i) < 0.1 Then
                DataArray(aSPC, i) = 0.0
                DebugLogWriteLine("BinInterpolate: calc value tween 0 and .1", ETrace.eVerbose)
            End If
            If DataArray(aSPC, i) > 65534.0 Then
                DataArray(aSPC, i) = 65535.0
                DebugLogWriteLine("BinInterpolate: calc value over 65k", ETrace.eVerbose)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Rescales the reference row of buffer gnSPCNum by the correction scan in buffer 20, point by
    ''' point. The caller must set gnSPCNum and load buffer 20 first. Each corrected reference is
    ''' also copied into data buffer 10.
    ''' </summary>
    Public Sub ApplyRCF()
        Dim WaveNumber As Short
        Dim rcfFactor As Single
        For WaveNumber = 0 To Spectra(gnSPCNum).NumPoints - 1
            ' The factor is the correction scan's own Data/Ref ratio. For data 50 and reference
            ' 100 the factor is 0.5, so a reference of 2000 becomes 1000.
            If RefArray(20, WaveNumber) <> 0.0 Then
                rcfFactor = DataArray(20, WaveNumber) / RefArray(20, WaveNumber)
                RefArray(gnSPCNum, WaveNumber) = RefArray(gnSPCNum, WaveNumber) * rcfFactor
            Else
                ' Where the correction reference is zero, no factor can be formed, and the
                ' reference is set to the 65535 ceiling.
                RefArray(gnSPCNum, WaveNumber) = 65535
            End If
            If RefArray(gnSPCNum, WaveNumber) > 65535 Then
                RefArray(gnSPCNum, WaveNumber) = 65535
            End If
            ' Buffer 10's data row ends up holding the corrected reference of buffer gnSPCNum.
            DataArray(10, WaveNumber) = RefArray(gnSPCNum, WaveNumber)
        Next WaveNumber
    End Sub

End Module
End Namespace
