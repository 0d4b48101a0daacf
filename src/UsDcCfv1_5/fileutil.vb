Option Strict Off
Option Explicit On

Imports System.IO
Imports UsDcCfv1_5.Globals

Namespace UsDcCfv1_5
Module FILEUTIL

#Region " ReadFile"
	' *************************************************************************************************************
	' *                                                                                                           *
	' *    As the name implies, ReadFile reads the spectrum at some location (SPCNum) in the spectra array        *
	' *  from a data file, parsing each line into Wavelengths, Reflectances and References.                       *
	' *  While reading the data file, this subroutine                                                             *
	' *  looks several times at the extended ascii value of the first character of the values in the input line   *
	' *  to determine how to interpret the line.  This allows the reading of input files of almost any form: data *
	' *  values can be separated by one or more tabs, commas, parentheseses, spaces or any other non-numeric     *
	' *  character.  The header information at the top of the file is read first by ReadHeader.                  *
	' *                                                                                                           *
	' *************************************************************************************************************
#End Region

	Public Sub ReadFile(ByRef SPCNum As Short)

		Dim TestValue As Double
		Dim Pos, I As Short
		Dim MyFile As StreamReader
		Dim Line As String
		'Wavelength is not accessed directly and does not need to be cleaned.
		'DataArray, however is cleaned for foreign characters (eg. tab, )
		Dim CleanedData, CleanedReference As String
		Dim pFileInfo As System.IO.FileInfo
		Dim MsgLine As String
		Dim MsgStr As String

		' Display and processing state is reset before the file name is checked, so it stays reset
		' even when the read is refused.
		overl = 0
		donotzoom = 0
		gDerivnumber = 0
		processing = 0
		Spectra(SPCNum).ReflectanceOff = 0
		gShowStdError = 0

		' A name made entirely of 80 spaces or 80 nulls, or Nothing, is refused before any file
		' access. gnValidSpectra is 0 after every failure and -1 only once the file is found.
		If Spectra(SPCNum).FileName = Space(80) Or Spectra(SPCNum).FileName = New String(Chr(0), 80) Or IsNothing(Spectra(SPCNum).FileName) Then
            MsgLine = "Invalid File Name. " & Spectra(SPCNum).FileName
            MsgBox(MsgLine, 48 + 0, "UniSpec")
            DebugLogWriteLine("ReadFile: invalid filename. " & Spectra(SPCNum).FileName, ETrace.eBreif)
            gnValidSpectra = 0
			Exit Sub
		End If

		Try
            pFileInfo = New IO.FileInfo(Spectra(SPCNum).FileName)
            If pFileInfo.Exists Then
                gnValidSpectra = -1
            Else
                MsgLine = "File not found. " & Spectra(SPCNum).FileName
                MsgBox(MsgLine, 48 + 0, "UniSpec")
                DebugLogWriteLine("ReadFile: file not found. " & Spectra(SPCNum).FileName, ETrace.eBreif)
                gnValidSpectra = 0
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox("Error testing for existence of selected file. Please make a different selection.", 48 + 0, "UniSpec")
            DebugLogWriteLine("ReadFile: exception testing file existence. Err=" & ex.Message, ETrace.eBreif)
            gnValidSpectra = 0
            Exit Sub
        End Try

        DebugLogWriteLine("ReadFile: reading " & Spectra(SPCNum).FileName, ETrace.eBreif)
        gswDebugLog.Flush()

        'File opening
        Try
            ' Code page 1252 matches the encoding used by every writer in this module, so files
            ' round-trip byte for byte.
            MyFile = New StreamReader(Spectra(SPCNum).FileName, System.Text.Encoding.GetEncoding(1252))
            'Sub call to read file header
            ReadHeader(MyFile)
            'File reading
            Pos = 0
            Line = MyFile.ReadLine()
            'Note that readline() returns Nothing at end of file
            Do Until Line Is Nothing
                If Line = "" Then
                    Exit Do
                End If
                'first trim any spaces or non-numeric char from the beginning of the line
                Line = LTrim(Line)
                ' Characters with codes below 40 (tab, space, quote and control characters) act as
                ' field separators here and in the two scans below. A line holding only such
                ' characters is emptied by this loop, and Asc then raises on the empty string,
                ' which ends the read through the Catch below.
                Do Until Asc(Left(Line, 1)) >= 40
                    Line = Right(Line, Len(Line) - 1)
                Loop
                For I = 1 To Len(Line)
                    If Asc(Mid(Line, I, 1)) < 40 Then Exit For
                Next I
                WaveArray(SPCNum, Pos) = Val(Left(Line, I))
                I = I + 1
                Line = Mid(Line, I)
                Do While Len(Line) > 0 AndAlso Asc(Left(Line, 1)) < 40
                    Line = Mid(Line, 2)
                Loop
                For I = 1 To Len(Line)
                    If Asc(Mid(Line, I, 1)) < 40 Then Exit For
                Next I
                ' Left keeps the separator, so a zero written by the save routines as "0. "
                ' followed by a tab arrives here as exactly "0. " and matches the test below. For
                ' the line "400.0 <tab>12.3 <tab>1500.0" this gives wavelength 400, data "12.3 "
                ' and reference "1500.0".
                CleanedData = Left(Line, I)
                'Eliminate known wrong values from instrument or file.
                If CleanedData = "0. " Then
                    TestValue = 0.0#
                Else
                    TestValue = Val(CleanedData)
                End If
                DataArray(SPCNum, Pos) = TestValue
                'get the reference value
                I = I + 1
                CleanedReference = Mid(Line, I)
                Do While Len(CleanedReference) > 0 AndAlso Asc(Left(CleanedReference, 1)) < 40
                    CleanedReference = Mid(CleanedReference, 2)
                Loop
                If CleanedReference = "0. " Then
                    TestValue = 0.0#
                Else
                    TestValue = Val(CleanedReference)
                End If
                ' Row 10 of DataArray is used as scratch for the reference column and is
                ' overwritten on every file read.
                DataArray(10, Pos) = TestValue
                RefArray(SPCNum, Pos) = DataArray(10, Pos)
                'Stop reading when you read the wavelength zero, which would happen when encountering 0 0 ... in the input file
                If WaveArray(SPCNum, Pos) = 0.0# Then
                    Exit Do
                End If
                Pos = Pos + 1
                Line = MyFile.ReadLine()
            Loop
            Spectra(SPCNum).NumPoints = Pos
            If Pos > 0 Then
                'Means we read some data, so set plot flag.
                gShowSpectra = True
                Spectra(SPCNum).MinX = WaveArray(SPCNum, 0)
                Spectra(SPCNum).MaxX = WaveArray(SPCNum, Pos - 1)
            Else
                gShowSpectra = False
                gstrUserMsg = "No data found in file."
                MsgBox("No data found in file: " & Spectra(gnSPCNum).FileName, 16 + 0, "UniSpec")
                gnValidSpectra = 0
                ' On an empty file the X range falls back to the first and last channel
                ' wavelengths, which requires gChAWaves to hold at least 256 entries.
                Spectra(SPCNum).MinX = gChAWaves(0)
                Spectra(SPCNum).MaxX = gChAWaves(255)
            End If

            ' Exit Sub inside the Try still runs the Finally, so the reader is closed on success
            ' as well as on error.
            Exit Sub

        Catch ex As Exception
            MsgStr = ex.ToString()
            DebugLogWriteLine("ReadFile: " & MsgStr, ETrace.eBreif)

            ' Err is filled in by the Catch, so error 70 is reported as the file being open
            ' elsewhere. Any other error shows the full exception text.
            If Err().Number = 70 Then MsgLine = "The file" & vbCr & Spectra(SPCNum).FileName & vbCr & "is already open, perhaps by another program." Else MsgLine = "Error: " & MsgStr & " reading file: " & Spectra(SPCNum).FileName
            MsgBox(MsgLine, 48 + 0, "UniSpec")
            gnValidSpectra = 0
            gShowSpectra = False
            gstrUserMsg = "Please select a different file."
            Spectra(SPCNum).MinX = gChAWaves(0)
            Spectra(SPCNum).MaxX = gChAWaves(255)
            Exit Sub
        Finally
            Try
                If MyFile IsNot Nothing Then
                    MyFile.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("ReadFile: exception closing file", ETrace.eBreif)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Reads the header by position, not by label, in the order WriteHeader writes it: File,
    ''' Remarks, Time, Limits, Environment, Minimum, Maximum, Integration, scan count, blank. Values
    ''' go to Spectra(gnSPCNum), not to the index passed to ReadFile. Any parse error is rethrown
    ''' wrapped, so ReadFile reports it as a read failure.
    ''' </summary>
    Public Sub ReadHeader(ByRef aSR As StreamReader)
        Try
            Dim strEnvironment As String
            Dim strLine As String
            Dim strFile As String = aSR.ReadLine()
            Dim strIntegration As String
            Dim strLimits As String
            Dim strMax As String
            Dim strMin As String
            Dim strRemarks As String = aSR.ReadLine()
            Dim strScansToAverage As String
            Dim strTimestamp As String = aSR.ReadLine()
            ParseTimeStamp(strTimestamp)

            strLimits = aSR.ReadLine
            ParseLimits(strLimits)

            strEnvironment = aSR.ReadLine

            strMin = aSR.ReadLine
            ParseMinimum(strMin)
            strMax = aSR.ReadLine
            ParseMaximum(strMax)

            strIntegration = aSR.ReadLine
            ParseIntegration(strIntegration)
            strScansToAverage = aSR.ReadLine
            ParseScansToAverage(strScansToAverage)

            strLine = aSR.ReadLine   'next line is blank
        Catch ex As Exception
            Throw New Exception(" problem in header", ex)
        End Try
    End Sub
    Sub ParseLimits(ByVal aLine As String)

        Dim IndexOfColon As Integer
        Dim tmp As String
        Dim tmpFirst As String

        Try
            If aLine IsNot Nothing Then
                ' Parses   Limits:                 350-2500 nm
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    ' The first "-" after the colon splits the pair. For ' 350 - 2500"', the quote
                    ' and space trimming leaves "350" and "2500".
                    IndexOfColon = tmp.IndexOf("-")
                    If IndexOfColon <> -1 Then
                        tmpFirst = tmp.Substring(0, IndexOfColon)
                        tmp = tmp.Substring(IndexOfColon + 1)
                        tmpFirst = tmpFirst.Trim(" "c, """"c)
                        tmp = tmp.Trim(" "c, """"c)
                        Spectra(gnSPCNum).MinX = CSng(Val(tmpFirst))
                        Spectra(gnSPCNum).MaxX = CSng(Val(tmp))
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(" ParseLimits", ex)
        End Try
    End Sub
    Sub ParseMinimum(ByVal aLine As String)
        Dim IndexOfColon As Integer
        Dim tmp As String
        Dim tmpFirst As String

        Try
            If aLine IsNot Nothing Then
                ' Parses   Minimum: 375 nm  5.3
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    ' The first "m" after the colon is the one in the unit. For " 375 nm  5.3" the
                    ' text after it, "  5.3", becomes MinY. The wavelength part in tmpFirst is not
                    ' stored.
                    IndexOfColon = tmp.IndexOf("m")
                    If IndexOfColon <> -1 Then
                        tmpFirst = tmp.Substring(0, IndexOfColon - 1)
                        tmp = tmp.Substring(IndexOfColon + 1)
                        tmpFirst = tmpFirst.Trim(" "c, """"c)
                        tmp = tmp.Trim(" "c, """"c)
                        Spectra(gnSPCNum).MinY = CSng(Val(tmp))
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(" ParseMinimum", ex)
        End Try
    End Sub
    Sub ParseMaximum(ByVal aLine As String)
        Dim IndexOfColon As Integer
        Dim tmp As String
        Dim tmpFirst As String

        Try
            If aLine IsNot Nothing Then
                ' Parses  Maximum: 720 nm  32.3      
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    IndexOfColon = tmp.IndexOf("m")
                    If IndexOfColon <> -1 Then
                        tmpFirst = tmp.Substring(0, IndexOfColon - 1)
                        tmp = tmp.Substring(IndexOfColon + 1)
                        tmpFirst = tmpFirst.Trim(" "c, """"c)
                        tmp = tmp.Trim(" "c, """"c)
                        Spectra(gnSPCNum).MaxY = CSng(Val(tmp))
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(" ParseMaximum", ex)
        End Try
    End Sub
    Sub ParseIntegration(ByVal aLine As String)
        Dim IndexOfColon As Integer
        Dim tmp As String
        Dim tmpFirst As String

        Try
            If aLine IsNot Nothing Then
                'Parses   Integration:           60.0 ms
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    ' WriteHeader writes mypIT / 10 followed by " ms". For example, mypIT 600 is
                    ' written as " 60 ms" and read back here as 60.
                    IndexOfColon = tmp.IndexOf("ms")
                    If IndexOfColon <> -1 Then
                        tmpFirst = tmp.Substring(0, IndexOfColon)
                        tmpFirst = tmpFirst.Trim(" "c, """"c)
                        Spectra(gnSPCNum).IntegrationTime = CSng(Val(tmpFirst))
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(" ParseIntegration", ex)
        End Try
    End Sub
    Sub ParseScansToAverage(ByVal aLine As String)
        Dim IndexOfColon As Integer
        Dim tmp As String

        Try
            If aLine IsNot Nothing Then
                'Parses     Scans To Average:    1
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    tmp = tmp.Trim(" "c, """"c)
                    Spectra(gnSPCNum).m_SPA = CShort(Val(tmp))
                End If
            End If
        Catch ex As Exception
            Throw New Exception(" ParseSPA", ex)
        End Try
    End Sub
    Sub ParseTimeStamp(ByVal aLine As String)
        Dim IndexOfColon As Integer
        Dim tmp As String

        Try
            If aLine IsNot Nothing Then
                ' Parses   Timestamp:             Sat Jan 01 06:40:47 2000
                IndexOfColon = aLine.IndexOf(":")
                If IndexOfColon <> -1 Then
                    tmp = aLine.Substring(IndexOfColon + 1)
                    tmp = tmp.Trim(" "c, """"c)
                    Spectra(gnSPCNum).m_Date = tmp
                End If
            Else
                Spectra(gnSPCNum).m_Date = "unknown"
            End If
        Catch ex As Exception
            Throw New Exception(" ParseTStamp", ex)
        End Try
    End Sub
    ' *************************************************************************************************************
    ' *                                                                                                           *
    ' *    ReadIni    .....Where to begin. Assumes that, for the user's convenience, initialization of index      *
    ' *  values, acquisition settings, paths and debug options is done through a UniSpec.ini file, which is read  *
    ' *  line by line.  If the initialization file is absent, reasonable defaults are used.  Each line is split   *
    ' *  at the equal sign into an identifier and a value. Numeric values are converted from their string storage *
    ' *  format in the file to their variable type via the Val() function. The rather large Select statement      *
    ' *  should be thought of as the string key "Identifier" resulting in selecting the appropriate behavior      *
    ' *  for that string.                                                                                         *
    ' *                                                                                                           *
    ' *************************************************************************************************************

    Public Sub ReadIni()
        Dim sContentReader As StreamReader
        Dim sLine As String

        ' Runs once per process. Later calls return at once, even if the file has changed since.
        If ProgramInit Then
            Exit Sub
        End If
        ProgramInit = True

        Dim FileX As New IO.FileInfo(gstrAppPath & "\Unispec.ini")
        Dim Index, Pos, PL As Short
        Dim WinClr As Color

        If FileX.Exists Then

            gIniFound = True
            Try
                sContentReader = New IO.StreamReader(FileX.FullName, System.Text.Encoding.GetEncoding(1252))

                sLine = sContentReader.ReadLine()

                Do Until sLine Is Nothing
                    If InStr(sLine, "=") = 0 Then
                        ' continue to next iteration of the loop
                    Else
                        Pos = InStr(sLine, "=")    'Identifier is the text to the left of the equal sign
                        Dim Identifier As String = LTrim(RTrim(Left(sLine, Pos - 1)))
                        Dim ItemValue As String = LTrim(RTrim(Right(sLine, Len(sLine) - Pos)))

                        If Left(Identifier, 4) = "Band" Then
                            If Left(Identifier, 8) = "Band End" Then
                                ' "Band End 3" yields PL = 3 and fills gBandEndArray(2). Band
                                ' numbers in the file are 1-based.
                                PL = Val(Right(Identifier, Len(Identifier) - Len("Band End ")))
                                gBandEndArray(PL - 1) = Val(ItemValue)
                            Else
                                PL = Val(Right(Identifier, Len(Identifier) - Len("Band Start ")))
                                gBandStartArray(PL - 1) = Val(ItemValue)
                            End If
                        Else
                            'If we have an Identifier parse it 
                            Select Case Identifier
                                Case "Main Window"
                                    Index = SetWindow(ItemValue, gMainForm)

                                Case "Menu Window"
                                ' Recognised keys whose values are not applied. The same holds for
                                ' the Active flags and colors below, since colors are always reset
                                ' to black at the end.
                                Case "Index Window"
                                Case "Ratio Window"
                                Case "NormDiff Window"
                                Case "Experimental Window"
                                Case "Derivative Window"
                                Case "Integral Window"
                                Case "Average Window"
                                Case "Diagnostics Window"

                                Case "Number Of Bands"
                                    gIndexVal.NumBands = CShort(Val(ItemValue))
                                    ' ReDim without Preserve clears both band arrays. WriteIni
                                    ' writes this key before the band lines so that band values
                                    ' are not wiped when the file is read back in order.
                                    ReDim gBandStartArray(gIndexVal.NumBands)
                                    ReDim gBandEndArray(gIndexVal.NumBands)

                                Case "Ratio Use Average"
                                    gUseAverageArray(0) = CShort(Val(ItemValue))
                                Case "NormDiff Use Average"
                                    gUseAverageArray(1) = CShort(Val(ItemValue))
                                Case "Experimental Use Average"
                                    gUseAverageArray(2) = CShort(Val(ItemValue))
                                Case "Ratio Numerator"
                                    gIndexVal.RatioNumerator = CShort(Val(ItemValue))
                                Case "Ratio Denomintor"
                                    gIndexVal.RatioDenominator = CShort(Val(ItemValue))
                                Case "Norm. Diff. X"
                                    gIndexVal.NormDiffX = CShort(Val(ItemValue))
                                Case "Norm. Diff. Y"
                                    gIndexVal.NormDiffY = CShort(Val(ItemValue))
                                Case "Exp. Band 1"
                                    gIndexVal.Band1 = CShort(Val(ItemValue))
                                Case "Exp. Band 2"
                                    gIndexVal.Band2 = CShort(Val(ItemValue))
                                Case "Exp. Band 3"
                                    gIndexVal.Band3 = CShort(Val(ItemValue))
                                Case "Exp. Band 4"
                                    gIndexVal.Band4 = CShort(Val(ItemValue))
                                Case "Exp. Op 1"
                                    gIndexVal.Op1 = CShort(Val(ItemValue))
                                Case "Exp. Op 2"
                                    gIndexVal.Op2 = CShort(Val(ItemValue))
                                Case "Exp. Op 3"
                                    gIndexVal.Op3 = CShort(Val(ItemValue))
                                Case "Derivative"
                                    gIndexVal.Derivative = CShort(Val(ItemValue))
                                Case "Integral"
                                    gIndexVal.Integral = CShort(Val(ItemValue))
                                Case "Average"
                                    gIndexVal.Average = CShort(Val(ItemValue))

                                Case "Time Stamp Active"
                                Case "Ratio Active"
                                Case "Norm Diff Active"
                                Case "Experimental Active"
                                Case "Derivative Active"
                                Case "Integral Active"
                                Case "Average Active"
                                Case "Diagnostics Active"

                                Case "Auto Scale On"
                                    Pos = 1
                                    ' The first number is still parsed so that Pos moves past it.
                                    ' The next line then replaces its value with -1.
                                    gAutoScaleOnArray(0) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(0) = -1 ' this was initialized in setup(), ini not used for this one
                                    gAutoScaleOnArray(1) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(2) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(3) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(4) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(5) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(6) = CShort(GetNextNumber(ItemValue, Pos))
                                    gAutoScaleOnArray(7) = CShort(GetNextNumber(ItemValue, Pos))
                                Case "Min Grid Value"
                                    GetMinMaxValuesFromString(gManScaleMinYArray, ItemValue)
                                Case "Max Grid Value"
                                    GetMinMaxValuesFromString(gManScaleMaxYArray, ItemValue)

                                Case "Integration Time"
                                    gIntegTime = CInt(Val(ItemValue))   'Set initial Integration time to this value
                                    ' Integration times under 40 are replaced by 300.
                                    If gIntegTime < 40 Then gIntegTime = 300
                                    gReqIntTime = gIntegTime
                                Case "Number to Average"
                                    gNumToAverage = CShort(Val(ItemValue))
                                    gReqNumtoa = gNumToAverage
                                Case "AutoIntegrationPercent"
                                    gITLevel = CShort(Val(ItemValue))
                                Case "AutoIntegrationOnScan"
                                    gDoITOnScan = (Val(ItemValue) <> 0)
                                Case "View Reflectance"
                                    gViewReflectanceOn = CShort(Val(ItemValue))
                                    ' The value read is discarded and reflectance view always
                                    ' starts off.
                                    gViewReflectanceOn = 0
                                Case "Dark Correction"
                                    gDarkCorrectionOn = CShort(Val(ItemValue))
                                Case "Reference On"
                                    gReferenceFileOn = CShort(Val(ItemValue))
                                Case "Reference File Name"
                                    gstrReferenceFileName = ItemValue
                                Case "Default Path"
                                    gstrDefaultDataPath = ItemValue
                                    gstrDefaultDataFilename = "Default.spu"
                                Case "Default Path1"
                                    ' Paths are appended in file order. The list is not cleared
                                    ' first, which relies on the ProgramInit guard allowing only
                                    ' one read.
                                    gPathArrayList.Add(ItemValue)
                                Case "Default Path2"
                                    gPathArrayList.Add(ItemValue)
                                Case "Default Path3"
                                    gPathArrayList.Add(ItemValue)
                                Case "Default Path4"
                                    gPathArrayList.Add(ItemValue)
                                Case "Default Path5"
                                    gPathArrayList.Add(ItemValue)
                                Case "Cal Coeff A"
                                    gCoeffA = Val(ItemValue)
                                Case "Cal Coeff B"
                                    gCoeffB = Val(ItemValue)
                                Case "Cal Coeff C"
                                    gCoeffC = Val(ItemValue)
                                Case "Cal Coeff D"
                                    gCoeffD = Val(ItemValue)
                                Case "Cal Coeff E"
                                    gCoeffE = Val(ItemValue)
                                Case "Cal Coeff F"
                                    gCoeffF = Val(ItemValue)
                                Case "Auto Scan Delay"
                                    gAutoScanDelay = Val(ItemValue)
                                Case "Auto Save On"
                                    ' The value is ignored: the mere presence of the key turns
                                    ' auto save on. WriteIni always writes this key.
                                    gAutoSaveOn = -1
                                Case "User Supplied Name"
                                    gUserSuppliedName = CShort(Val(ItemValue))
                                Case "Auto Save Name"
                                    gAutoSaveNamePrefix = ItemValue
                                Case "Beep On"
                                    gBeepOn = CShort(Val(ItemValue))
                                Case "Serialport"
                                    gnPort = CShort(Val(ItemValue))
                                Case "ScanTimeoutMs"
                                    gScanTimeoutMs = CInt(Val(ItemValue))
                                Case "OutTriggerPulseWidthMs"
                                    gOutTriggerPulseWidthMs = CInt(Val(ItemValue))
                                Case "BinInterpolate"
                                    gBinInterpolate = CShort(Val(ItemValue))

                                Case "Text Color"
                                Case "Chart Color"
                                Case "Curve Color"

                                Case "DebugLog Level"
                                    gDebugLogLevel = CType(Val(ItemValue), ETrace)
                                Case "DebugLog Overwrite"
                                    gnDebugLogOverwrite = CInt(Val(ItemValue))

                                Case Else
                                    'Nothing to do. Only one case matches.
                            End Select
                        End If
                    End If
                    sLine = sContentReader.ReadLine()
                Loop
            Catch Excp As Exception
                'Exceptions here are reported, then allowed to fall through to the
                'configuration settings below. If those cannot complete a reasonable
                'config is acheived.
                Dim MsgStr As String

                ' sLine holds the line being parsed when the error struck. Values parsed before it
                ' are kept, and the defaults branch is not applied.
                MsgStr = String.Format("Problem reading UniSpec.ini , may be in use by another program. Err={0} Value={1}", _
                     Excp.Message, sLine)
                DebugLogWriteLine(MsgStr, ETrace.eBreif)
                MsgBox(MsgStr, 48 + 0, "UniSpec")
            Finally
                Try
                    If Not IsNothing(sContentReader) Then
                        sContentReader.Close()
                    End If
                Catch ex As Exception
                    DebugLogWriteLine("ReadIni: exception closing file", ETrace.eBreif)
                End Try
            End Try

        Else
            'The INI file was not present, so INI was not read. 
            'So do reasonable default initialization of key values.

            gIniFound = False

            Try
                gstrDefaultDataPath = gstrAppPath & "\" & "DATA"
                gstrDefaultDataFilename = "Default.spu"
                Dim DirinfoX As New DirectoryInfo(gstrDefaultDataPath)
                If DirinfoX.Exists = False Then
                    DirinfoX.Create()
                End If

            Catch exAsUnexpected As Exception
                Dim MsgStr As String
                MsgStr = String.Format("Error making default data dir {0} Error={1}", gstrDefaultDataPath, exAsUnexpected.Message)
                DebugLogWriteLine(MsgStr, ETrace.eBreif)
                MsgBox(MsgStr, 16 + 0, "UniSpec")
            End Try

            gAutoSaveNamePrefix = "pps"
            For Index = 0 To 7
                gAutoScaleOnArray(Index) = CShort(-1)
                gManScaleMinYArray(Index) = 0.0#
                gManScaleMaxYArray(Index) = 1.0#
            Next Index
            gIndexVal.Op1 = 1
            gIndexVal.Op2 = 3
            gIndexVal.Op3 = 0
            ' True stored in a Short becomes -1.
            gBeepOn = True
            gIntegTime = 2000
            gReqIntTime = 2000
            gNumToAverage = 10
            gReqNumtoa = 10
            gITLevel = 100
            gCoeffA = 303.6519101
            gCoeffB = 3.323046923
            gCoeffC = -0.000260279355
            ' Coefficients D, E and F repeat A, B and C.
            gCoeffD = 303.6519101
            gCoeffE = 3.323046923
            gCoeffF = -0.000260279355
            gnPort = 2
            gDebugLogLevel = ETrace.eBreif
            gnDebugLogOverwrite = 1
        End If


        ' Applies whether or not the file was read, so at least one scan is always averaged.
        If gNumToAverage = 0 Then gNumToAverage = 1
        ColorOf.Text = Color.Black
        ColorOf.ChartLines = Color.Black
        ColorOf.Curve = Color.Black
        WinClr = ColorOf.Text

    End Sub


    ''' <summary>
    ''' Str puts a leading space before non-negative numbers and always uses "." as the decimal
    ''' point. LTrim removes the space, so 12.5 becomes "12.5". The same holds for CleanSingle and
    ''' CleanInt.
    ''' </summary>
    Public Function CleanDouble(ByRef X As Double) As String
        Dim Temp As String
        Temp = LTrim(Str(X))
        CleanDouble = Temp
    End Function

    Public Function CleanSingle(ByRef X As Single) As String
        Dim Temp As String
        Temp = LTrim(Str(X))
        CleanSingle = Temp
    End Function
    Public Function CleanInt(ByRef X As Integer) As String
        Dim Temp As String
        Temp = LTrim(Str(X))
        CleanInt = Temp
    End Function

    'Fill the eight elements of an array with the numbers found in a string
    Public Sub GetMinMaxValuesFromString(ByRef ArrayElement() As Single, ByRef astrItem As String)
        Dim Pos As Short = 1
        ArrayElement(0) = GetNextNumber(astrItem, Pos)
        ArrayElement(1) = GetNextNumber(astrItem, Pos)
        ArrayElement(2) = GetNextNumber(astrItem, Pos)
        ArrayElement(3) = GetNextNumber(astrItem, Pos)
        ArrayElement(4) = GetNextNumber(astrItem, Pos)
        ArrayElement(5) = GetNextNumber(astrItem, Pos)
        ArrayElement(6) = GetNextNumber(astrItem, Pos)
        ArrayElement(7) = GetNextNumber(astrItem, Pos)
    End Sub

    'Parse the next number in aConfigString, starting at aPos. aPos is left just past the number.
    Public Function GetNextNumber(ByRef aConfigString As String, ByRef aPos As Short) As Single
        If aPos = 0 Then
            aPos = 1
        End If
        Dim Ch As String = Mid(aConfigString, aPos, 1)
        'Skip characters that cannot start a number
        Do While (Ch < "-" Or Ch > "9") And aPos < 80 And Not (Ch = "")
            aPos = aPos + 1
            Ch = Mid(aConfigString, aPos, 1)
        Loop
        Dim NumStr As String
        'Collect the digits and decimal point
        Do While Ch > "," And Ch < ":" And aPos < 80 And Not (Ch = "")
            NumStr = NumStr & Ch
            aPos = aPos + 1
            Ch = Mid(aConfigString, aPos, 1)
        Loop
        GetNextNumber = Val(NumStr)
    End Function

    'Split a full file name into its path prefix and the file name itself
    Public Sub MakePath(ByRef FileNameIn As String, ByRef FileNameOut As String, ByRef Prefix As String)
        ' FileNameIn is ByRef, so the caller's string is trimmed too.
        FileNameIn = LTrim(RTrim(FileNameIn))
        Dim I As Short
        Dim FirstChar, Ch As String
        Dim SecondChar As String = Mid(FileNameIn, 2, 1)
        FirstChar = Mid(FileNameIn, 1, 1)
        For I = 1 To Len(FileNameIn)
            Ch = Mid(FileNameIn, Len(FileNameIn) - I + 1, 1)
            If Ch = "\" Or Ch = ":" Then Exit For
        Next I
        Prefix = Left(FileNameIn, Len(FileNameIn) - I + 1)
        FileNameOut = Right(FileNameIn, Len(FileNameIn) - Len(Prefix))
        'Remove trailing nulls
        Do While Not (Len(FileNameOut) = 0) And Right(FileNameOut, 1) = vbNullChar
            FileNameOut = Left(FileNameOut, Len(FileNameOut) - 1)
        Loop
    End Sub

    'Returns True (-1) when the character is not allowed in a file name
    Public Function NotValidFileChar(ByRef AsciiChar As Short) As Short
        ' Allows only upper-case letters, digits, "_", "$", "~" and ".". Lower-case letters
        ' therefore count as invalid. Returns -1 for invalid and 0 otherwise.
        NotValidFileChar = CShort((AsciiChar < 65 Or AsciiChar > 90) And (AsciiChar < 48 Or AsciiChar > 57) And Not (AsciiChar = 95) And Not (AsciiChar = 36) And Not (AsciiChar = 126) And Not (AsciiChar = 46))
    End Function

	'Save Auto Scan  Data and header information in standard file format
	Public Function SaveAutoScan(ByVal aSO As ScansData.ScanObject) As Boolean
		Dim XString As String
		Dim Y As Short
		Dim FileStreamWriter As StreamWriter
		Dim dfs As OpenNETCF.IO.StorageCard.DiskFreeSpace
		Dim MyDir As String
		Dim SaveFileResult As Boolean = True

		Try
			'bug:1286 Add check for iPaq SD Cards and if they are present.
			'Check if Companion supports this query (we dont have hease to rely on our companion
			'code which might try to format a non existant disk and make a very long delay.
            MyDir = System.IO.Path.GetDirectoryName(gAutoSaveFilePath)
            dfs = OpenNETCF.IO.StorageCard.GetDiskFreeSpace(MyDir)
            ' Less than 10000 free bytes aborts before the file is created. Exit Try goes straight
            ' to the Finally with no writer open.
            If dfs.FreeBytesAvailable < 10000 Then
                gMainForm.sbMain.Text = "ERROR: check for Storage Card insertion or room in FlashFX Disk."
                SaveFileResult = False
                Exit Try
            End If
            ' The file name is set on the spectrum before WriteHeader so that the header's File
            ' line carries it. gAutoSaveFilePath must already be built, as SaveBufToFile does.
            gstrFileName = gAutoSaveFilePath
            Spectra(gnSPCNum).FileName = gstrFileName
            'Write the Data file containing scan data with 3 columns
            FileStreamWriter = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))
            'Call writeheader (see below) to write header information in file. This makes the .dat file readable by software (e.g. Excel)
            WriteHeader(gnSPCNum, FileStreamWriter, XString, aSO)

            For Y = 0 To Spectra(gnSPCNum).NumPoints - 1
                ' The trailing space after each number is the separator ReadFile looks for. Zeros
                ' are written as the literal "0. " that ReadFile maps back to 0.
                FileStreamWriter.Write(Format$(WaveArray(gnSPCNum, Y), "####.0 "))
                FileStreamWriter.Write(Chr(9))
                'Write DataArray to the .dat output file on line Y
                If DataArray(gnSPCNum, Y) = 0 Then
                    FileStreamWriter.Write("0. ")
                ElseIf processing Then
                    ' While processing is set, five decimals are kept instead of one.
                    FileStreamWriter.Write(Format$(DataArray(gnSPCNum, Y), "#####.##### "))
                Else
                    FileStreamWriter.Write(Format$(DataArray(gnSPCNum, Y), "#####.# "))
                End If
                FileStreamWriter.Write(Chr(9))
                'Write RefArray to the .dat output file on line Y
                If RefArray(gnSPCNum, Y) = 0 Then
                    FileStreamWriter.WriteLine("0. ")
                Else
                    FileStreamWriter.WriteLine(Format$(RefArray(gnSPCNum, Y), "#####.#"))
                End If
            Next Y
        Catch ExAutoScan As Exception
            Dim strMsg As String
            strMsg = String.Format("SaveAutoScan: Error saving data file={0} err={1}", gstrFileName, ExAutoScan.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gMainForm.sbMain.Text = strMsg
            SaveFileResult = False
        Finally
            Try
                If FileStreamWriter IsNot Nothing Then
                    FileStreamWriter.Close()
                End If
            Catch ExAutoScanClose As Exception
                Dim strMsg As String
                strMsg = String.Format("SaveAutoScan: Error closing data file={0} err={1}", gstrFileName, ExAutoScanClose.Message)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
                SaveFileResult = False
            End Try
        End Try
        Return SaveFileResult
    End Function   'SaveAutoScan

    ' *************************************************************************************************************
    ' *                                                                                                           *
    ' *    SaveFile, when called, displays a dialog box, gets a file name from the user and tries to save a      *
    ' *  spectrum of the form wavelength <tab> reflectance <tab> reference <cr-lf>.  Spectra without a           *
    ' *  reference get a zero reference column.  The function SaveFile returns true if the file was saved        *
    ' *  successfully.  The function SaveBufToFile adds parameter AutoSave.                                      *
    ' *                                                                                                           *
    ' *************************************************************************************************************
    '
    'Save spectra data and header information in standard file format
    'The function returns true if it thinks it saved the file.
    Public Function SaveFile(ByRef aSPCNum As Short, ByVal aSO As ScansData.ScanObject) As Boolean
        Dim XString As String
        Dim Z As Short
        Dim FileStreamWriterX As StreamWriter
        Dim dfs As OpenNETCF.IO.StorageCard.DiskFreeSpace
        Dim folder As String
        Dim SaveResult As Boolean = False
        'bug:1286 Add check for iPaq SD Cards and if they are present.
        'Check if Companion supports this query (we dont have hease to rely on our companion
        'code which might try to format a non existant disk and make a very long delay.
        If aSPCNum > 10 Then
            MsgBox("Please use 'File - Save Indices' menu to save index data.", 64 + 0, "UniSpec")
            Return SaveResult
        End If
        If Spectra(aSPCNum).NumPoints = 0 Then
            MsgBox("No data to save. Please do a scan or read a data file before saving.", 48 + 0, "UniSpec")
            Return SaveResult
        End If

        Dim FileSaveObject As New SaveFileDialog()
        With FileSaveObject
            .InitialDirectory = gstrDefaultDataPath
            .FileName = gstrDefaultDataFilename
            .Filter = "UniSpec Files (*.spu)|*.spu"
            Dim response As DialogResult = FileSaveObject.ShowDialog()
            If (response <> Windows.Forms.DialogResult.OK) Then
                gMarkerToView = aSPCNum
                Return SaveResult
            End If
            If .FileName = "" Then
                Return SaveResult
            End If
            folder = System.IO.Path.GetDirectoryName(.FileName)
            dfs = OpenNETCF.IO.StorageCard.GetDiskFreeSpace(folder)
            If dfs.FreeBytesAvailable < 10000 Then
                gMainForm.sbMain.Text = "Check Storage Card or room in FlashFX Disk."
                MsgBox("No room in " & folder & " Check for Storage Card insertion or room in FlashFX Disk.", 48 + 0, "UniSpec")
                Return SaveResult
            End If
        End With

        Try
            'Bug:1260 FileSaveObject.FileName only returns filename without path
            'when a folder is selected using the file save dialog. Please see
            'CodeWarrior for more details.
            If System.IO.Path.HasExtension(FileSaveObject.FileName) = False Then
                gstrFileName = FileSaveObject.FileName & ".spu"
            Else
                gstrFileName = FileSaveObject.FileName
            End If

            'VB files were getting saved with a trailing null.  This line solves the problem
            gstrFileName = gstrFileName.Trim()

            'Now we have a valid file name 
            Spectra(aSPCNum).FileName = gstrFileName

            FileStreamWriterX = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))

            WriteHeader(aSPCNum, FileStreamWriterX, XString, aSO)
            'Write the Data file containing scan data with 3 columns
            'Call writeheader (see below) to write header information in file. This makes the file
            'readable by many software's (e.g. Excel)
            'If a reflectance calc was done use more decimal places
            'Now write the Wavelength and reflectance values
            'Chr(9) is a Tab
            'Write reflectances (DataArray) to the dat output file on line Z
            If aSPCNum < 8 Then
                'Spectra have references
                For Z = 0 To Spectra(aSPCNum).NumPoints - 1
                    FileStreamWriterX.Write(Format$(WaveArray(aSPCNum, Z), "####.0 "))
                    FileStreamWriterX.Write(Chr(9))
                    If DataArray(aSPCNum, Z) = 0 Then
                        FileStreamWriterX.Write("0. ")
                    ElseIf processing Then
                        FileStreamWriterX.Write(Format$(DataArray(aSPCNum, Z), "#####.##### "))
                    Else
                        FileStreamWriterX.Write(Format$(DataArray(aSPCNum, Z), "#####.# "))
                    End If
                    FileStreamWriterX.Write(Chr(9))
                    'Write reference spectra to the file.
                    If RefArray(aSPCNum, Z) = 0 Then
                        FileStreamWriterX.WriteLine("0. ")
                    Else
                        'Write RefArray to the  output file on line Z
                        FileStreamWriterX.WriteLine(Format$(RefArray(aSPCNum, Z), "#####.#"))
                    End If
                Next Z
            Else
                'Spectra do not have references
                For Z = 0 To Spectra(aSPCNum).NumPoints - 1
                    FileStreamWriterX.Write(Format$(WaveArray(aSPCNum, Z), "####.0 "))
                    FileStreamWriterX.Write(Chr(9))
                    If DataArray(aSPCNum, Z) = 0 Then
                        FileStreamWriterX.Write("0. ")
                    ElseIf processing Then
                        FileStreamWriterX.Write(Format$(DataArray(aSPCNum, Z), "#####.##### "))
                    Else
                        FileStreamWriterX.Write(Format$(DataArray(aSPCNum, Z), "#####.# "))
                    End If
                    FileStreamWriterX.Write(Chr(9))
                    FileStreamWriterX.WriteLine("0. ")   'Write a zero reference to the output file on line Z
                Next Z
            End If
            gMarkerToView = aSPCNum
            SaveResult = True
        Catch ExAsUnexpected As Exception
            Dim strMsg As String
            strMsg = String.Format("SaveFile: error writing {0} err={1}", gstrFileName, ExAsUnexpected.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            strMsg = String.Format("Error saving file '{0}'. May be write protected or in use by another program.", gstrFileName)
            MsgBox(strMsg, 48 + 0, "UniSpec")
            SaveResult = False
        Finally
            Try
                If FileStreamWriterX IsNot Nothing Then
                    'If an IsClosed function were available, we'd rather
                    ' us that instead of generating an exception if
                    ' not open
                    FileStreamWriterX.Close()
                End If
            Catch ExAsFinally As Exception
                DebugLogWriteLine("SaveFile: exception closing file", ETrace.eBreif)
            End Try
        End Try
        Return SaveResult
    End Function

    'Save buffer contents to the ascii standard file format, getting a file name
    '// Updates gMarkerToView to view the stored spectrum. 
    '// Does autosave naming if aAutoSave, else calls save-file dialog. 
    Public Function SaveBufToFile(ByVal aBufID As Short, ByVal aSO As ScansData.ScanObject, ByVal aAutoSave As Boolean) As Boolean
        Dim Z, H As Short
        Dim FileStreamWriterX As StreamWriter
        Dim MyScan As ScansData.ScanObject
        Dim RcfScan As ScansData.ScanObject
        Dim Scans As System.Collections.ArrayList
        Dim Strng, HeaderString, RcfString As String
        Dim dfs As OpenNETCF.IO.StorageCard.DiskFreeSpace
        Dim Folder As String
        Dim FSaveResult As Boolean = False

        Dim FileSaveObject As New SaveFileDialog()

        Scans = gScanData.GetScansAL()
        Try
            ' Every buffer is staged in spectrum 0 before writing, so a save overwrites whatever
            ' spectrum 0 held.
            gnSPCNum = 0
            If Not aAutoSave Then
                'Call save-file dialog
                With FileSaveObject
                    .InitialDirectory = gstrDefaultDataPath
                    .FileName = gstrDefaultDataFilename
                    .Filter = "UniSpec Files (*.spu)|*.spu"
                    Dim response As DialogResult = .ShowDialog()
                    If (response <> Windows.Forms.DialogResult.OK) Then
                        gMarkerToView = gnSPCNum  'could have done data to data buffer
                        Exit Try
                    End If
                    If .FileName = "" Then Exit Try
                    'bug:1260 FileSaveObject.FileName only returns filename without path
                    ' when a folder is selected using the file save dialog. Please see
                    ' CodeWarrior for more details.
                    If System.IO.Path.HasExtension(.FileName) = False Then
                        gstrFileName = .FileName & ".spu"
                    Else
                        gstrFileName = .FileName
                    End If
                End With
                gstrFileName = gstrFileName.Trim()
            Else
                'Make sure the autosave filename building works with the current autosave name setting
                Strng = CleanInt(gAutoSaveIndex)
                H = Len(Strng)
                ' Removing the trailing "\" changes gstrDefaultDataPath itself, not just this
                ' name.
                If Right(gstrDefaultDataPath, 1) = "\" Then
                    gstrDefaultDataPath = Left(gstrDefaultDataPath, Len(gstrDefaultDataPath) - 1)
                End If
                ' Pads the index to five digits: prefix "pps" and index 42 give "pps00042.spu". An
                ' index of six or more digits makes the pad count negative, which raises and ends
                ' up in the save error path.
                gstrNameOnly = gAutoSaveNamePrefix & New String("0"c, 5 - H) & Strng & ".spu"
                gAutoSaveFilePath = gstrDefaultDataPath & "\" & gstrNameOnly
                gstrFileName = gAutoSaveFilePath
            End If

            'Now gstrFileName is either set by the file save dialog or by creating the auto save name.
            'Before attempting to save it, make sure it has a non-zero path that exists and the exists
            'space in FlashFX directory is not less than 10000.
            Folder = IO.Path.GetDirectoryName(gstrFileName)
            ' Both a missing folder and less than 10000 free bytes end the save before any
            ' spectrum data is copied or any file is created.
            If System.IO.Directory.Exists(Folder) = True Then
                dfs = OpenNETCF.IO.StorageCard.GetDiskFreeSpace(Folder)
                If dfs.FreeBytesAvailable < 10000 Then
                    gMainForm.sbMain.Text = "Error saving " & gstrFileName
                    MsgBox("Not enough free space in " & Folder, 48 + 0, "UniSpec")
                    Exit Try
                End If
            Else
                gMainForm.sbMain.Text = "Directory does not exist. Check for insertion of Storage Card."
                MsgBox("Directory does not exist. Check for insertion of Storage Card.", 48 + 0, "Unispec")
                Exit Try
            End If

            ' Buffer 0 is the dark scan. It is copied with the flag off, skips interpolation and
            ' RCF, and is labelled "DARKscan".
            If aBufID = 0 Then
                'Copy spectrum into a the dark when BufId is zero
                aSO.CopyToSpectraArrays(gnSPCNum, False)
            Else
                'Copy any spectrum to spectra array 
                aSO.CopyToSpectraArrays(gnSPCNum, True)
            End If

            Spectra(gnSPCNum).FileName = gstrFileName

            'Check bin interpolation for reflectance. If interpolation is enabled and 
            'the current scan to save is not the black scan (automatically performed in
            'dark scan), then do interpolation on the current wave and data arrays.
            If gBinInterpolate <> 0 Then
                If aBufID <> 0 Then
                    Try
                        ' An interpolation failure is only logged. The save continues with the
                        ' data as copied.
                        MATHUTIL.BinInterpolate(gnSPCNum)
                    Catch exAsUnexpected1 As Exception
                        DebugLogWriteLine("SaveBufToFile: interpolation ex=" & exAsUnexpected1.Message, ETrace.eBreif)
                    End Try
                End If
            End If
            ' The RCF scan is staged in spectrum slot 20 before ApplyRCF. The dark scan and the
            ' RCF scan itself are never corrected.
            If (gCurrentRcfID <> -1) AndAlso (gCurrentRcfID <> aBufID) AndAlso (aBufID <> 0) Then
                'apply RCF
                RcfScan = CType(Scans(gCurrentRcfID), ScansData.ScanObject)
                RcfScan.CopyToSpectraArrays(20, True)
                Call MATHUTIL.ApplyRCF()
            End If

            FileStreamWriterX = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))
            If aBufID = 0 Then
                Strng = "DARKscan"
            ElseIf aBufID = gCurrentRcfID Then
                Strng = "RCFscan"
            Else
                ' RcfScan is assigned only by the block above. These branches are reached under
                ' the same conditions (RCF selected, buffer neither dark nor the RCF), so it is
                ' set whenever they read it.
                If (gCurrentRcfID <> -1) AndAlso (gDarkCorrectionOn <> 0) Then
                    'scan with a dark and RCF applied
                    MyScan = CType(Scans(0), ScansData.ScanObject)
                    If MyScan.mypFileName <> "" Then
                        HeaderString = " Dark=" & MyScan.mypFileName
                    Else
                        HeaderString = ",DC"
                    End If
                    If RcfScan.mypFileName <> "" Then
                        RcfString = " RCF=" & RcfScan.mypFileName
                    Else
                        RcfString = ",RCF"
                    End If
                    ' For example, "Datascan Dark=d.spu RCF=r.spu". When a scan has no file name,
                    ' the short forms ",DC" and ",RCF" are used instead.
                    Strng = "Datascan" & HeaderString & RcfString
                ElseIf (gCurrentRcfID = -1) AndAlso (gDarkCorrectionOn <> 0) Then
                    MyScan = CType(Scans(0), ScansData.ScanObject)
                    If MyScan.mypFileName <> "" Then
                        Strng = "Datascan Dark=" & MyScan.mypFileName
                    Else
                        Strng = "Datascan,DC"
                    End If
                ElseIf (gCurrentRcfID <> -1) AndAlso (gDarkCorrectionOn = 0) Then
                    If RcfScan.mypFileName <> "" Then
                        Strng = "Datascan RCF=" & RcfScan.mypFileName
                    Else
                        Strng = "Datascan,RCF"
                    End If
                Else
                    'not dark, RCF is -1, dark is 0
                    Strng = "uncorrected datascan"
                End If
            End If

            'Write the Data file containing scan data with 3 columns
            'Call writeheader (see below) to write header information in file. This makes the .dat file readable by software (e.g. Excel)

            WriteHeader(gnSPCNum, FileStreamWriterX, Strng, aSO)

            For Z = 0 To Spectra(gnSPCNum).NumPoints - 1
                FileStreamWriterX.Write(Format$(WaveArray(gnSPCNum, Z), "####.0 "))
                FileStreamWriterX.Write(Chr(9))
                If DataArray(gnSPCNum, Z) = 0 Then
                    FileStreamWriterX.Write("0. ")
                ElseIf processing Then
                    FileStreamWriterX.Write(Format$(DataArray(gnSPCNum, Z), "#####.##### "))
                Else
                    FileStreamWriterX.Write(Format$(DataArray(gnSPCNum, Z), "#####.# "))
                End If
                FileStreamWriterX.Write(Chr(9))
                If RefArray(gnSPCNum, Z) = 0 Then
                    FileStreamWriterX.WriteLine("0. ")
                Else
                    'Write RefArray to the  output file on line Z
                    FileStreamWriterX.WriteLine(Format$(RefArray(gnSPCNum, Z), "#####.#"))
                End If
            Next Z
            FSaveResult = True
            gMainForm.sbMain.Text = "Saved " & gstrFileName
        Catch ExAsUnexpected2 As Exception
            Dim MsgStr As String = String.Format("Error saving file {0}. {1}.", gstrFileName, ExAsUnexpected2.Message)
            DebugLogWriteLine(MsgStr, ETrace.eBreif)
            MsgBox(MsgStr, 48 + 0, "UniSpec")
            FSaveResult = False
        Finally
            Try
                If FileStreamWriterX IsNot Nothing Then
                    'If an IsClosed function were available, we'd rather
                    ' us that instead of generating an exception if
                    ' not open
                    FileStreamWriterX.Close()
                End If
            Catch ExAsFinally As Exception
                DebugLogWriteLine("SaveFile: exception closing file", ETrace.eBreif)
            End Try
        End Try
        ' Runs on every path, including cancel and error, so the view always moves to spectrum 0.
        gMarkerToView = gnSPCNum
        Return FSaveResult
    End Function


    Public Sub SaveKineticData(ByRef aKineticFileName As String, ByRef aSW As StreamWriter)
        Dim FileX As System.IO.FileInfo

        'Flush the data in file into the disk.
        If Not IsNothing(aSW) Then
            ' Flushing first makes the file length below reflect everything written so far.
            aSW.Flush()
        End If
        FileX = New System.IO.FileInfo(gstrAppPath & "\" & aKineticFileName)

        'Return if there is no data in the file. 
        If IsNothing(aSW) OrElse (Not FileX.Exists) OrElse (FileX.Length = 0) Then
            MsgBox("No data to save. " & gstrAppPath & "\" & aKineticFileName & " does not exist or is empty.", 48 + 0, "UnisSpec")
            Exit Sub
        End If

        'Save the data in the file under a new file name
        Dim FileSaveObject As New SaveFileDialog
        With FileSaveObject
            .InitialDirectory = gstrDefaultDataPath
            .FileName = ""
            .Filter = "Kinetic Files (*.dat)|*.dat"
            If .ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            ' The comparison is case sensitive, so a name ending in ".DAT" gets ".dat" appended as
            ' well.
            If System.IO.Path.GetExtension(.FileName) <> ".dat" Then
                .FileName = .FileName & ".dat"
            End If

            Try
                ' The working file is copied with overwrite, then reopened without append, so the
                ' next run starts empty. aSW is ByRef, so the caller receives the new writer. If
                ' the copy fails, the old writer stays open and the data is kept.
                IO.File.Copy(gstrAppPath & "\" & aKineticFileName, .FileName, True)
                aSW.Close()
                aSW = New StreamWriter(gstrAppPath & "\" & aKineticFileName, False, System.Text.Encoding.GetEncoding(1252))
            Catch ExAsUnexpected As Exception
                Dim MsgStr As String = String.Format("SaveKineticData: Error saving file: {0} err={1}", .FileName, ExAsUnexpected.Message)
                DebugLogWriteLine(MsgStr, ETrace.eBreif)
                MsgStr = String.Format("Error saving file '{0}'. May be write protected or in use by another program.", .FileName)
                MsgBox(MsgStr, 48 + 0, "UniSpec")
            End Try
            gMarkerToView = -1
            'Update PD stage chart
            gMainForm.pbScanChart.Refresh()
        End With
    End Sub

    Public Function SetWindow(ByRef ItemValue As String, ByRef FormX As Form) As Short
        Dim Pos, X1, Y1, X2, Y2 As Integer
        Dim WinState As Short

        Pos = 1 'Pos is a pointer to where GetNextNumber starts parsing the argument
        ' The four position values are parsed only to move Pos past them; they are not applied.
        X1 = GetNextNumber(ItemValue, Pos)
        Y1 = GetNextNumber(ItemValue, Pos)
        X2 = GetNextNumber(ItemValue, Pos)
        Y2 = GetNextNumber(ItemValue, Pos)
        WinState = GetNextNumber(ItemValue, Pos)
        Dim idle As Short = GetNextNumber(ItemValue, Pos)


        If (X1 = 0) Or (Y1 = 0) Or (X2 = 0) Or (Y2 = 0) Then
        End If

        ' Only Normal (0) and Maximized (2) are applied. The sixth number is returned to the
        ' caller.
        If (CInt(FormX.WindowState) <> WinState) And (WinState = 0 Or WinState = 2) Then
            FormX.WindowState = WinState
        End If


        Return idle
    End Function

    ' *************************************************************************************************************
    ' *                                                                                                           *
    ' *    ShowCMDDialog() .....This function asks the user for a data file and stores the chosen file name     *
    ' *  for the current spectrum. Returns True when a file was selected.                                         *
    ' *                                                                                                           *
    ' *************************************************************************************************************

    Public Function ShowCMDDialog() As Boolean

        Dim FileOpenObject As New OpenFileDialog()

        With FileOpenObject

            .InitialDirectory = gstrDefaultDataPath
            .FileName = gstrDefaultDataFilename
            .Filter = "UniSpec Files (*.spu)|*.spu"

            Dim response As DialogResult = .ShowDialog()

            If (response = Windows.Forms.DialogResult.OK) Then
                ' The chosen name is stored on spectrum gnSPCNum, ready for ReadFile.
                Spectra(gnSPCNum).FileName = .FileName
                Return True
            Else
                Return False
            End If

        End With
    End Function

    '// Set position and dimensions of form.
    Public Sub SizeForm(ByRef FormX As Form, ByRef FormDimX As FormSizeType)
        Dim Temp As Short

        ' If any stored dimension is zero, the form keeps its current bounds.
        If FormDimX.Top <> 0 And FormDimX.Left_Renamed <> 0 And FormDimX.Height <> 0 And FormDimX.Width <> 0 Then
            FormX.Top = FormDimX.Top    'Set the form location
            FormX.Left = FormDimX.Left_Renamed
            Temp = FormDimX.Width    'Set the size of the form
            FormX.Height = FormDimX.Height
            FormX.Width = Temp
        End If

    End Sub
    Public Sub SwitchForm(ByRef FormX As Form, ByRef FormY As Form)
        FormX.Close()
    End Sub

    Public Sub WriteHeader(ByRef aSPCNum As Short, ByRef aSW As StreamWriter, ByRef astrComment As String, ByVal aSO As ScansData.ScanObject)
        Dim Z As Short
        Dim MaxPos As Short
        Dim MaxVal As Single
        Dim MinPos As Short
        Dim MinVal As Single
        Dim Units As String
        Dim MString As String
        Dim NString As String
        Dim MinPositionString As String
        Dim MaxPositionString As String
        Dim MyDate As String

        'Copy the date of the scan into the file header
        MyDate = aSO.mypDate

        'Find the Maximum and minimum reflectance before writing, then put them in the header (first part of the file)
        'Don't include data contained in the last eight elements of array (tail of file)
        MinVal = DataArray(aSPCNum, 0)
        MaxVal = DataArray(aSPCNum, 0)
        ' The last eight points are left out of the search. MinPos and MaxPos stay 0 when no later
        ' point beats the first one. The ElseIf means a point can update only one of the two.
        For Z = 0 To Spectra(aSPCNum).NumPoints - 1 - 8
            If DataArray(aSPCNum, Z) > MaxVal Then
                MaxVal = DataArray(aSPCNum, Z)
                MaxPos = Z
            ElseIf DataArray(aSPCNum, Z) < MinVal Then
                MinVal = DataArray(aSPCNum, Z)
                MinPos = Z
            End If
        Next Z

        'Set text for units in wavelength
        If WaveArray(aSPCNum, 1) < 5000 Then
            Units = "nm"
        Else
            Units = "-cm"
        End If

        ' Adding 0.05 and keeping one decimal rounds to the nearest tenth: 412.37 gives " 412.4".
        MString = Str(WaveArray(aSPCNum, MinPos) + 0.05)
        MinPositionString = Left$(MString, InStr(MString, ".") + 1) & Units  '1nd decimal place only

        NString = Str(WaveArray(aSPCNum, MaxPos) + 0.05)
        MaxPositionString = Left$(NString, InStr(NString, ".") + 1) & Units

        Try
            'Write the file information such as Sample name, Timestamp, Scan limits in wavelength, Minimum and Maximum valued points
            '(therefore limits of reflectance) then Integration time and Scans averaged at run time
            'Write these to the .dat output file on respective lines
            aSW.WriteLine("""File:       " & Spectra(aSPCNum).FileName & """")
            aSW.WriteLine("""Remarks:    " _
                                 & "SW=UnispecDCcf" & " Version=" & "1.5" & " Comment=" & astrComment _
                                 & """")
            aSW.WriteLine("""Time:       " & MyDate & """")
            aSW.WriteLine("""Limits:    " & Str$(Spectra(aSPCNum).MinX) & " -" & Str$(Spectra(aSPCNum).MaxX) & """")
            aSW.WriteLine("""Environment:   " & "DegreesC=" & aSO.mypTemperature & " BattV=" & aSO.mypBattery _
                                 & " A1=" & aSO.mypAux1 & " A2=" & aSO.mypAux2 _
                                           & " A3=" & aSO.mypAux3 & " A4=" & aSO.mypAux4 _
                                           & """")
            aSW.WriteLine("""Minimum:   " & MinPositionString & " " & Str$(MinVal) & """")
            aSW.WriteLine("""Maximum:   " & MaxPositionString & " " & Str$(MaxVal) & """")
            ' mypIT is divided by 10 for display in ms.
            aSW.WriteLine("""Integration: " & Str(CDbl(aSO.mypIT) / 10) & " ms""")
            aSW.WriteLine("""Number Scans: " & aSO.mypSPA & """")
            aSW.WriteLine()
        Catch ExAsUnexpected As Exception
            ' Header errors are only logged. The caller goes on to write the data rows.
            DebugLogWriteLine("Error writing INI header: " + ExAsUnexpected.ToString(), ETrace.eBreif)
        End Try
    End Sub
    ' *************************************************************************************************************
    ' *                                                                                                           *
    ' *    Sub WriteIni() uses a hopefully self defining list of variable's current values in WriteIni          *
    ' *  logic to create appropriate file information. A line feed is automatically appended to each            *
    ' *  WriteLine call.  Again there is presumably self defining logic as in ReadIni.                            *
    ' *                                                                                                           *
    ' *************************************************************************************************************
    Public Sub WriteIni()
        If Not (gSimulation) Then
        End If

        Dim I As Short
        Dim FileNumber As StreamWriter
        Dim MsgStr As String

        Try
            'The resulting file will be read into a series of unique strings with each numeric string
            'holding an decimal integer until the reading code converts the value to the variable type
            'Note that all names should be unique
            If Right(gstrAppPath, 1) = "\" Then
                FileNumber = New StreamWriter(gstrAppPath & "Unispec.ini", False, System.Text.Encoding.GetEncoding(1252))
            Else
                FileNumber = New StreamWriter(gstrAppPath & "\Unispec.ini", False, System.Text.Encoding.GetEncoding(1252))
            End If

            FileNumber.WriteLine("[Windows]")
            FileNumber.WriteLine()
            FileNumber.WriteLine("[Index]")
            ' Must come before the band lines; see the ReDim in ReadIni.
            FileNumber.WriteLine("Number Of Bands=" & CleanInt(gIndexVal.NumBands))
            For I = 0 To gIndexVal.NumBands - 1
                FileNumber.WriteLine("Band Start " & CleanInt(I + 1) & "=" & CleanSingle(gBandStartArray(I)))
                FileNumber.WriteLine("Band End " & CleanInt(I + 1) & "=" & CleanSingle(gBandEndArray(I)))
            Next I
            FileNumber.WriteLine("Ratio Use Average=" & CleanInt(gUseAverageArray(0)))
            FileNumber.WriteLine("NormDiff Use Average=" & CleanInt(gUseAverageArray(1)))
            FileNumber.WriteLine("Experimental Use Average=" & CleanInt(gUseAverageArray(2)))
            FileNumber.WriteLine("Ratio Numerator=" & CleanInt(gIndexVal.RatioNumerator))
            FileNumber.WriteLine("Ratio Denomintor=" & CleanInt(gIndexVal.RatioDenominator))
            FileNumber.WriteLine("Norm. Diff. X=" & CleanInt(gIndexVal.NormDiffX))
            FileNumber.WriteLine("Norm. Diff. Y=" & CleanInt(gIndexVal.NormDiffY))
            FileNumber.WriteLine("Exp. Band 1=" & CleanInt(gIndexVal.Band1))
            FileNumber.WriteLine("Exp. Band 2=" & CleanInt(gIndexVal.Band2))
            FileNumber.WriteLine("Exp. Band 3=" & CleanInt(gIndexVal.Band3))
            FileNumber.WriteLine("Exp. Band 4=" & CleanInt(gIndexVal.Band4))
            FileNumber.WriteLine("Exp. Op 1=" & CleanInt(gIndexVal.Op1))
            FileNumber.WriteLine("Exp. Op 2=" & CleanInt(gIndexVal.Op2))
            FileNumber.WriteLine("Exp. Op 3=" & CleanInt(gIndexVal.Op3))
            FileNumber.WriteLine("Derivative=" & CleanInt(gIndexVal.Derivative))
            FileNumber.WriteLine("Integral=" & CleanInt(gIndexVal.Integral))
            FileNumber.WriteLine("Average=" & CleanInt(gIndexVal.Average))
            FileNumber.WriteLine("Time Stamp Active=" & CleanInt(-1))
            FileNumber.WriteLine("Ratio Active=" & CleanInt(-1))
            FileNumber.WriteLine("Norm Diff Active=" & CleanInt(-1))
            FileNumber.WriteLine("Experimental Active=" & CleanInt(-1))
            FileNumber.WriteLine("Derivative Active=" & CleanInt(-1))
            FileNumber.WriteLine("Integral Active=" & CleanInt(-1))
            FileNumber.WriteLine("Average Active=" & CleanInt(-1))
            FileNumber.WriteLine("Diagnostics Active=" & CleanInt(-1))
            FileNumber.WriteLine()
            FileNumber.WriteLine("[Acquisition]")
            ' Key spellings, including "Ratio Denomintor", must match the Case labels in ReadIni
            ' exactly, or the value is silently ignored on the next read.
            FileNumber.WriteLine("Auto Scale On=" & CleanInt(gAutoScaleOnArray(0)) & " " & CleanInt(gAutoScaleOnArray(1)) & " " & CleanInt(gAutoScaleOnArray(2)) & " " & CleanInt(gAutoScaleOnArray(3)) & " " & CleanInt(gAutoScaleOnArray(4)) & " " & CleanInt(gAutoScaleOnArray(5)) & " " & CleanInt(gAutoScaleOnArray(6)) & " " & CleanInt(gAutoScaleOnArray(7)))
            FileNumber.WriteLine("Min Grid Value=" & CleanSingle(gManScaleMinYArray(0)) & " " & CleanSingle(gManScaleMinYArray(1)) & " " & CleanSingle(gManScaleMinYArray(2)) & " " & CleanSingle(gManScaleMinYArray(3)) & " " & CleanSingle(gManScaleMinYArray(4)) & " " & CleanSingle(gManScaleMinYArray(5)) & " " & CleanSingle(gManScaleMinYArray(6)) & " " & CleanSingle(gManScaleMinYArray(7)))
            FileNumber.WriteLine("Max Grid Value=" & CleanSingle(gManScaleMaxYArray(0)) & " " & CleanSingle(gManScaleMaxYArray(1)) & " " & CleanSingle(gManScaleMaxYArray(2)) & " " & CleanSingle(gManScaleMaxYArray(3)) & " " & CleanSingle(gManScaleMaxYArray(4)) & " " & CleanSingle(gManScaleMaxYArray(5)) & " " & CleanSingle(gManScaleMaxYArray(6)) & " " & CleanSingle(gManScaleMaxYArray(7)))
            FileNumber.WriteLine("Integration Time=" & LTrim(Str(gIntegTime)))
            FileNumber.WriteLine("Number to Average=" & CleanInt(gNumToAverage))
            FileNumber.WriteLine("AutoIntegrationPercent=" & CleanInt(gITLevel))
            FileNumber.WriteLine("AutoIntegrationOnScan=" & CleanInt(gDoITOnScan))
            FileNumber.WriteLine("View Reflectance=" & CleanInt(gViewReflectanceOn))
            FileNumber.WriteLine("Dark Correction=" & CleanInt(gDarkCorrectionOn))
            FileNumber.WriteLine("Reference On=" & CStr(gReferenceFileOn))
            FileNumber.WriteLine("Reference File Name=" & gstrReferenceFileName)

            FileNumber.WriteLine("Default Path=" & gstrDefaultDataPath)
            Dim NumPathX As Short
            NumPathX = CShort(gPathArrayList.Count)
            If NumPathX > 0 Then
                ' Only Default Path1 to Default Path5 are recognised by ReadIni, so extra list
                ' entries are not written.
                If NumPathX > 5 Then NumPathX = 5
                For I = 1 To NumPathX
                    FileNumber.WriteLine("Default Path" & CStr(I) & "=" & gPathArrayList.Item(I - 1))
                Next
            End If
            FileNumber.WriteLine("Cal Coeff A=" & CleanDouble(gCoeffA))
            FileNumber.WriteLine("Cal Coeff B=" & CleanDouble(gCoeffB))
            FileNumber.WriteLine("Cal Coeff C=" & CleanDouble(gCoeffC))
            FileNumber.WriteLine("Cal Coeff D=" & CleanDouble(gCoeffD))
            FileNumber.WriteLine("Cal Coeff E=" & CleanDouble(gCoeffE))
            FileNumber.WriteLine("Cal Coeff F=" & CleanDouble(gCoeffF))
            FileNumber.WriteLine("Auto Scan Delay=" & CleanSingle(gAutoScanDelay))
            FileNumber.WriteLine("Auto Save On=" & CleanInt(gAutoSaveOn))
            FileNumber.WriteLine("User Supplied Name=" & CleanInt(gUserSuppliedName))
            FileNumber.WriteLine("Auto Save Name=" & gAutoSaveNamePrefix)
            FileNumber.WriteLine("Beep On=" & CleanInt(gBeepOn))
            FileNumber.WriteLine("Serialport=" & CleanInt(gnPort))
            FileNumber.WriteLine("ScanTimeoutMs=" & CleanInt(gScanTimeoutMs))
            FileNumber.WriteLine("OutTriggerPulseWidthMs=" & CleanInt(gOutTriggerPulseWidthMs))
            FileNumber.WriteLine("BinInterpolate=" & CleanInt(gBinInterpolate))
            FileNumber.WriteLine()

            FileNumber.WriteLine("[Colors]")
            FileNumber.WriteLine("Text Color=" & ColorOf.Text.ToString())
            FileNumber.WriteLine("Chart Color=" & ColorOf.ChartLines.ToString())
            FileNumber.WriteLine("Curve Color=" & ColorOf.Curve.ToString())
            FileNumber.WriteLine()

            FileNumber.WriteLine("[Debug]")
            FileNumber.WriteLine("DebugLog Level=" & CStr(gDebugLogLevel))
            FileNumber.WriteLine("DebugLog Overwrite=" & gnDebugLogOverwrite)

        Catch excp As Exception

            ' Err.Description is filled in by the Catch, so it carries the same error as excp.
            MsgStr = String.Format("Error writing ini file. Err={0}", Err.Description)
            MsgBox(MsgStr, 48 + 0, "UniSpec")
            DebugLogWriteLine(MsgStr, ETrace.eBreif)
        Finally
            Try
                If Not IsNothing(FileNumber) Then
                    FileNumber.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("WriteIni: exception closing file", ETrace.eBreif)
            End Try
        End Try
    End Sub

    Public Sub XShowMyFileDialog(ByRef MathOp As Short)
    End Sub

    Public Sub DebugLogWriteLine(ByVal aMsg As String, _
        Optional ByVal aLevel As ETrace = ETrace.eNone)
        ' After the first write failure, logging stops for the rest of the process. Each line is
        ' flushed so that the file is current even if the program ends abruptly.
        Static sDebugWriteLineException As Boolean = False

        If Not sDebugWriteLineException Then
            Try
                If Not IsNothing(gswDebugLog) Then
                    'If an IsClosed function were available, we'd rather
                    ' us that instead of generating an exception if
                    ' not open

                    If aLevel <= gDebugLogLevel Then
                        gswDebugLog.WriteLine(aMsg)
                        gswDebugLog.Flush()
                    End If
                End If
            Catch ex As Exception
                sDebugWriteLineException = True
            End Try
        End If

    End Sub

    Public Sub DebugLogWriteLineTS(ByVal aMsg As String, _
        Optional ByVal aLevel As ETrace = ETrace.eNone)

        Dim sCTime As String
        Dim sTS As String
        ' Milliseconds since gStartTickCount, written in parentheses after the clock time.
        Dim tc As Integer = Environment.TickCount - gStartTickCount

        ' This flag is separate from the one in DebugLogWriteLine, so a failure in one routine
        ' does not silence the other.
        Static sDebugWriteLineException As Boolean = False

        If Not sDebugWriteLineException Then
            Try
                If Not IsNothing(gswDebugLog) Then

                    If aLevel <= gDebugLogLevel Then
                        sCTime = Format$(Now(), "yyyy/MM/dd HH:mm:ss")
                        sTS = String.Format("{0}({1})  {2}", sCTime, tc, aMsg)
                        gswDebugLog.WriteLine(sTS)
                        gswDebugLog.Flush()
                    End If
                End If
            Catch ex As Exception
                sDebugWriteLineException = True
            End Try
        End If

    End Sub

End Module
End Namespace
