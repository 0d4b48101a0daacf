' Reads and writes the spectrum text files, the Unispec.ini settings file and the debug log,
' moving values between them and shared global state: the Spectra records, the WaveArray,
' DataArray and RefArray tables indexed by spectrum slot, and many g-prefixed settings. A spectrum
' file has ten quoted header lines, then one tab-separated row per point holding wavelength, value
' and reflectance. ReadFile lets ReadHeader and the Parse routines fill the header fields of
' Spectra(gnSPCNum) before it reads the rows. Every save routine calls WriteHeader and then writes
' rows in that same layout. WriteIni writes the keys that ReadIni later matches by exact text.
Imports System.IO
Imports System.Text

Namespace UsDcCfv1_6
Module FILEUTIL

    Public Function CleanDouble(ByRef X As Double) As String
        'this routine is used to clean up a double to a string, incase the
        'str function returns something like ".5". The str function does this
        'for positive numbers and if X<=0 adds a blank for a sign ie " -0.575"

        Dim mystr As String
        ' Str puts a blank in front of a non-negative number to stand for its sign, and LTrim
        ' removes it. Str(0.5) gives " .5" and the result is ".5". A negative value already starts
        ' with "-" and comes back unchanged.
        mystr = LTrim(Str(X))

        Return mystr

    End Function

    Public Function CleanInt(ByRef X As Integer) As String
        'this routine is used to clean up an integer to a string, incase the
        'str function adds a blank for a sign

        Dim mystr As String
        ' This is the same trim for integers: Str(42) is " 42" and comes back as "42", while
        ' Str(-7) is "-7" and is unchanged. WriteIni uses it for its integer settings, so lines
        ' read "Beep On=-1" and not "Beep On= -1".
        mystr = LTrim(Str(X))

        Return mystr

    End Function

    Public Function CleanSingle(ByRef X As Single) As String
        'this routine is used to clean up a single to a string, incase the
        'str function returns something like ".5". The str function does this
        'for positive numbers and if X<=0 adds a blank for a sign ie " -0.575"

        Dim mystr As String
        ' This is the Single form of the same trim. Str(1.5) gives " 1.5" and the stored text is
        ' "1.5", which GetNextNumber and Val read back in ReadIni.
        mystr = LTrim(Str(X))

        Return mystr

    End Function

    ''' <summary>
    ''' Fills elements 0 through 7 of ArrayElement with the next eight numbers in astrItem, in
    ''' order. It passes one shared position to GetNextNumber, so each call resumes after the
    ''' previous number. ArrayElement needs at least eight elements. Numbers missing from the string
    ''' come back as 0, so "0 1.5" fills 0, 1.5 and six zeros. ReadIni uses it for the
    ''' space-separated "Min Grid Value" and "Max Grid Value" lines that WriteIni writes.
    ''' </summary>
    Public Sub GetMinMaxValuesFromString(ByRef ArrayElement() As Single, ByRef astrItem As String)
        Dim nPos As Short

        nPos = 1
        ArrayElement(0) = GetNextNumber(astrItem, nPos)
        ArrayElement(1) = GetNextNumber(astrItem, nPos)
        ArrayElement(2) = GetNextNumber(astrItem, nPos)
        ArrayElement(3) = GetNextNumber(astrItem, nPos)
        ArrayElement(4) = GetNextNumber(astrItem, nPos)
        ArrayElement(5) = GetNextNumber(astrItem, nPos)
        ArrayElement(6) = GetNextNumber(astrItem, nPos)
        ArrayElement(7) = GetNextNumber(astrItem, nPos)

    End Sub
    '==================================================================
    Public Function GetNextNumber(ByRef aConfigString As String, ByRef aPos As Short) As Single
        ' Returns the next number in aConfigString starting at aPos, and leaves aPos just past it,
        ' so repeated calls walk through a list. Characters in the ordinal range "-" to "9" (the
        ' digits, the minus sign, the point and the slash) count as part of a number, and
        ' everything else separates. For "12 -3.5" starting at 1, the first call returns 12 and
        ' leaves aPos at 3. The second call skips the blank and returns -3.5 with aPos at 8.
        Dim achar As String
        Dim myresult As String = ""

        ' Mid needs a start of at least 1, so a caller passing 0 gets position 1.
        If aPos = 0 Then aPos = 1
        achar = Mid(aConfigString, aPos, 1)

        ' This loop skips separators. Scanning stops at position 80. Past the end of the string
        ' Mid returns an empty string, which ends both loops.
        Do While (achar < "-" Or achar > "9") And aPos < 80 And achar <> ""
            aPos = aPos + 1
            achar = Mid(aConfigString, aPos, 1)
        Loop

        ' This loop collects the number's characters. The exclusive bounds "," and ":" give the
        ' same "-" to "9" range as the skip loop.
        Do While achar > "," And achar < ":" And aPos < 80 And achar <> ""
            myresult = myresult & achar
            aPos = aPos + 1
            achar = Mid(aConfigString, aPos, 1)
        Loop

        ' Val reads the collected text as a number. When no digits were collected the result is 0,
        ' so a missing number reads as 0 and does not raise an error.
        GetNextNumber = Val(myresult)
    End Function
    ''' <summary>
    ''' Splits a path into its folder part (Prefix, which keeps its trailing "\" or ":") and the
    ''' file name (FileNameOut). FileNameIn is trimmed in place because it is passed ByRef, so the
    ''' caller's variable changes too.
    ''' </summary>
    Public Sub MakePath(ByRef FileNameIn As String, ByRef FileNameOut As String, ByRef Prefix As String)
        Dim i As Short
        Dim CUT As String
        Dim CUT2 As String
        Dim acharbefore As String

        FileNameIn = LTrim(RTrim(FileNameIn))
        CUT2 = Mid(FileNameIn, 2, 1)
        acharbefore = Mid(FileNameIn, 1, 1)
        ' Walks back from the last character until a "\" or ":" is found, with i counting steps
        ' from the end. For "C:\data\a.spu" (13 characters) the "\" is hit at i = 6. Prefix then
        ' takes the first 13 - 6 + 1 = 8 characters, "C:\data\", and FileNameOut gets the last 5,
        ' "a.spu". With no separator the loop leaves i at Len + 1, Prefix becomes empty and
        ' FileNameOut is the whole name.
        For i = 1 To Len(FileNameIn)
            CUT = Mid(FileNameIn, Len(FileNameIn) - i + 1, 1)
            If CUT = "\" Or CUT = ":" Then Exit For
        Next i
        Prefix = Left(FileNameIn, Len(FileNameIn) - i + 1)
        FileNameOut = Right(FileNameIn, Len(FileNameIn) - Len(Prefix))
        'remove trailing nulls
        Do While Len(FileNameOut) <> 0 And Right(FileNameOut, 1) = Chr(0)
            FileNameOut = Left(FileNameOut, Len(FileNameOut) - 1)
        Loop

    End Sub

    ''' <summary>
    ''' Returns -1 for a character code outside the allowed set and 0 for a code inside it, because
    ''' the Boolean expression is converted to Short and True becomes -1. So 65 gives 0 and 32
    ''' (blank) gives -1.
    ''' </summary>
    Public Function NotValidFileChar(ByRef AsciiChar As Short) As Short

        NotValidFileChar = ((AsciiChar < 65 Or AsciiChar > 90) And (AsciiChar < 48 Or AsciiChar > 57) And _
            AsciiChar <> 95 And AsciiChar <> 36 And AsciiChar <> 126 And AsciiChar <> 46)
        ' 65-90 A-Z 48-57 0-9 95 _ 36 $ 126 ~ 46 .
        '47 / 58 :
    End Function

    ''' <summary>
    ''' Drops the column separators (any character below code 40) at the start of aText, one or
    ''' more, as ReadFile counts them.
    ''' </summary>
    Private Function DropSeparators(ByVal aText As String) As String
        ' AndAlso keeps Asc from being called on an empty string, and text made only of separators
        ' comes back empty. Codes below 40 include the tab and the blank, so a tab, a blank and
        ' then "12.3" becomes "12.3".
        Do While Len(aText) > 0 AndAlso Asc(Left(aText, 1)) < 40
            aText = Mid(aText, 2)
        Loop
        Return aText
    End Function
    '-------------------------------------------------------------------
    ' Method ReadFile
    ' Return ValueType
    '-------------------------------------------------------------------
    Public Sub ReadFile(ByRef SPCNum As Short, ByRef aSO As ScansData.ScanObject)
        ' Loads the file named in Spectra(SPCNum).FileName into slot SPCNum of WaveArray,
        ' DataArray and RefArray, and sets NumPoints, MinX and MaxX. gnValidSpectra is left at -1
        ' only when the file exists, at least one row is read and no exception occurs. Each
        ' failure path sets it to 0 and reports the problem through a message box, the debug log,
        ' or both.
        Dim i As Short
        Dim k As Short
        Dim strMsg As String
        Dim sType As String
        Dim value As Double

        ' The display and processing flags are cleared first, so they are reset even when the file
        ' name then turns out to be invalid.
        overl = 0
        donotzoom = 0
        gDerivnumber = 0
        processing = 0 'processing is the flag for g/Absorbance >0 or CR<0
        Spectra(SPCNum).ReflectanceOff = 0
        gShowStdError = 0

        ' A name of 80 blanks or 80 null characters is treated as unset, the same as Nothing.
        If Spectra(SPCNum).FileName = Space(80) Or Spectra(SPCNum).FileName = New String(Chr(0), 80) Or IsNothing(Spectra(SPCNum).FileName) Then
            MsgBox("Invalid File Name. " & Spectra(SPCNum).FileName, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            DebugLogWriteLine("ReadFile: invalid filename. " & Spectra(SPCNum).FileName, ETrace.eBreif)
            gnValidSpectra = 0
            Exit Sub
        End If

        Dim fileX As System.IO.FileInfo
        Try
            ' FileInfo can throw for a badly formed path, which is why the existence test has its
            ' own handler.
            fileX = New System.IO.FileInfo(Spectra(SPCNum).FileName)
            If fileX.Exists Then
                gnValidSpectra = -1
            Else
                MsgBox("File not found. " & Spectra(SPCNum).FileName, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
                DebugLogWriteLine("ReadFile: file not found. " & Spectra(SPCNum).FileName, ETrace.eBreif)
                gnValidSpectra = 0
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Error testing for existence of selected file. Please make a different selection.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            DebugLogWriteLine("ReadFile: exception testing file existence. Err=" & ex.Message, ETrace.eBreif)
            gnValidSpectra = 0
            Exit Sub
        End Try

        DebugLogWriteLine("ReadFile: reading " & Spectra(SPCNum).FileName, ETrace.eBreif)
        ' DebugLogWriteLine flushes only when the entry passes its level filter. This flush runs
        ' whenever the log is open.
        If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()

        Dim sr As StreamReader = Nothing
        Dim myline As String

        Try
            ' Code page 1252 is the same encoding every writer in this module uses, so saved files
            ' read back character for character.
            sr = New System.IO.StreamReader(Spectra(SPCNum).FileName, System.Text.Encoding.GetEncoding(1252))

            ' ReadHeader consumes exactly ten lines, so the first ReadLine below returns the first
            ' data row.
            ReadHeader(sr, aSO)

            i = 0
            myline = sr.ReadLine()
            ' Rows are stored at index i until one of three things happens: a blank line, the end
            ' of the stream, or a row whose wavelength reads as 0.
            Do While Not myline Is Nothing
                If myline = "" Then Exit Do
                myline = LTrim(myline)
                ' Leading separators (any code below 40) are removed one character at a time
                ' before the first column is read.
                Do While Asc(Left(myline, 1)) < 40
                    myline = Right(myline, Len(myline) - 1)
                Loop
                ' Finds the first separator. If there is none, k ends at Len + 1 and Left returns
                ' the whole line.
                For k = 1 To Len(myline)
                    If Asc(Mid(myline, k, 1)) < 40 Then Exit For
                Next k
                ' Left(myline, k) still includes the separator, which Val ignores. Example: "400.0
                ' <tab>12.3 <tab>45.6" stops at k = 6 and gives 400. Dropping the separators
                ' after it, one or more, then leaves "12.3 <tab>45.6".
                WaveArray(SPCNum, i) = Val(Left(myline, k))
                ' Mid(myline, k + 1) starts just after the separator that ended the first column.
                myline = DropSeparators(Mid(myline, k + 1))

                ' The same search marks the end of the second column.
                For k = 1 To Len(myline)
                    If Asc(Mid(myline, k, 1)) < 40 Then Exit For
                Next k

                sType = Left(myline, k)
                ' The save routines write a zero value as "0. ". Val reads only the leading
                ' number, so anything after it, such as a trailing separator, does not change the
                ' value.
                If sType = "0. " Then
                    value = 0.0#
                Else
                    value = Val(sType)
                End If
                DataArray(SPCNum, i) = value


                ' Whatever follows the second column is the third. Val stops at its first
                ' character that is not part of a number.
                sType = DropSeparators(Mid(myline, k + 1))
                If sType = "0. " Then
                    value = 0.0
                Else
                    value = Val(sType)
                End If
                'just in case there is no reflectance column in the file
                DataArray(10, i) = value
                ' Row 10 of DataArray receives the third column before it is copied into RefArray.
                ' When the line has no third column, sType is empty and the stored value is 0.
                RefArray(SPCNum, i) = DataArray(10, i)

                ' A zero wavelength ends the read. That row's values are already stored at index
                ' i, but i is not advanced, so NumPoints leaves the row out.
                If WaveArray(SPCNum, i) = 0.0 Then Exit Do
                i = i + 1
                myline = sr.ReadLine()
            Loop

            ' NumPoints is the count of rows kept. MinX and MaxX come from the first and last
            ' wavelengths read, so the range reflects the rows actually loaded.
            Spectra(SPCNum).NumPoints = i
            If i > 0 Then
                gShowSpectra = True
                Spectra(SPCNum).MinX = WaveArray(SPCNum, 0)
                Spectra(SPCNum).MaxX = WaveArray(SPCNum, i - 1)
            Else
                gShowSpectra = False
                gstrUserMsg = "No data found in file."
                MsgBox("No data found in file: " & Spectra(gnSPCNum).FileName, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "UniSpec")
                gnValidSpectra = 0
                ' With no rows, the X range falls back to the first and 256th entries of
                ' gChAWaves.
                Spectra(SPCNum).MinX = gChAWaves(0)
                Spectra(SPCNum).MaxX = gChAWaves(255)
            End If

        Catch ex As Exception
            strMsg = ex.ToString
            DebugLogWriteLine("ReadFile: " & strMsg, ETrace.eBreif)
            ' Err.Number 70 gets a message saying the file is open elsewhere. Any other exception
            ' shows its full text along with the file name.
            If Err.Number = 70 Then
                sType = "The file" & vbCr & Spectra(SPCNum).FileName & vbCr & _
                      "is already open, perhaps by another program."
            Else
                sType = "Error: " & strMsg & " reading file: " & Spectra(SPCNum).FileName
            End If
            MsgBox(sType, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            gnValidSpectra = 0
            gShowSpectra = False
            gstrUserMsg = "Please select a different file."
            Spectra(SPCNum).MinX = gChAWaves(0)
            Spectra(SPCNum).MaxX = gChAWaves(255)
        Finally

            ' Closing has its own handler, so a failure to close is only logged and does not
            ' replace the outcome above.
            Try
                If Not sr Is Nothing Then
                    sr.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("ReadFile: exception closing file", ETrace.eBreif)

            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Reads the ten header lines in the fixed order that WriteHeader writes them. The time,
    ''' limits, minimum, maximum, integration and scan-count lines go to the Parse routines. The
    ''' file, remarks and environment lines are read only to move past them. Any exception is
    ''' wrapped with the text " problem in header" and rethrown, so ReadFile's handler reports it
    ''' and the data rows are not read.
    ''' </summary>
    Public Sub ReadHeader(ByRef aSR As StreamReader, ByRef aSO As ScansData.ScanObject)
        Dim line As String
        Dim strDate As String
        Dim strLimits As String
        Dim strIT As String
        Dim strMinY As String
        Dim strMaxY As String
        Dim strSPA As String
        Dim strRemarks As String

        Try

            'Line 0 File
            line = aSR.ReadLine()

            'line 1 Remarks
            strRemarks = aSR.ReadLine()
            'Line 2 date/time
            strDate = aSR.ReadLine()
            ' Each Parse routine writes into Spectra(gnSPCNum), the global current slot, not into
            ' a slot passed in.
            ParseTimeStamp(strDate)

            'line 3 limits
            strLimits = aSR.ReadLine()
            ParseLimits(strLimits)

            'line 4 environment
            line = aSR.ReadLine()

            'line 5 minimum
            strMinY = aSR.ReadLine()
            ParseMinimum(strMinY)

            'line 6 maximum
            strMaxY = aSR.ReadLine()
            ParseMaximum(strMaxY)

            'line 7 integration
            strIT = aSR.ReadLine()
            ParseIntegration(strIT)

            'line 8 SPA
            strSPA = aSR.ReadLine()
            ParseScansToAverage(strSPA)

            ' line 9 GPS
            ' NOTE: tab delimited, so split using '\t'
            line = aSR.ReadLine()
            ' A file with fewer than ten header lines reaches here with line set to Nothing.
            ' Reading Length then throws, and the wrapper below reports a header problem.
            If line.Length > 0 Then
                Dim delimiter As Char() = {ControlChars.Tab}
                Dim GPS_arr As String() = line.Split(delimiter)
                Dim index As Integer
                ' Each tab-separated field is tested for the tags in turn, and the value is
                ' everything after the tag, untrimmed. WriteHeader writes a field as "LAT= " &
                ' value & " ", so a latitude of 45.1 comes back as " 45.1 " with its blanks. The
                ' Updated value keeps the closing quote of the line. The leading "GPS:" field
                ' matches no tag and is ignored.
                For Each gps As String In GPS_arr
                    index = gps.IndexOf("LAT=")
                    If index <> -1 Then
                        aSO.mypLat = gps.Substring(index + 4)
                    Else
                        index = gps.IndexOf("LON=")
                        If index <> -1 Then
                            aSO.mypLon = gps.Substring(index + 4)
                        Else
                            index = gps.IndexOf("ALT=")
                            If index <> -1 Then
                                aSO.mypAlt = gps.Substring(index + 4)
                            Else
                                index = gps.IndexOf("Updated=")
                                If index <> -1 Then
                                    aSO.mypGpsDT = gps.Substring(index + 8)
                                End If
                            End If
                        End If
                    End If
                Next gps
            End If


        Catch ex As Exception
            Throw New System.Exception(" problem in header", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the text after the first ":" and splits it at the first "-". WriteHeader writes
    ''' Str(MinX) &amp; " -" &amp; Str(MaxX), so "Limits:     400.5 - 1100.2" gives " 400.5 " and "
    ''' 1100.2". These trim of blanks and quotes to 400.5 for MinX and 1100.2 for MaxX. A line
    ''' without ":" or "-" leaves both values unchanged.
    ''' </summary>
    Public Sub ParseLimits(ByVal aLine As String)

        Dim posi As Integer
        Dim str1 As String
        Dim end1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    posi = str1.IndexOf("-")
                    If posi <> -1 Then
                        end1 = str1.Substring(0, posi)
                        str1 = str1.Substring(posi + 1)
                        end1 = end1.Trim(New Char() {" "c, """"c})
                        str1 = str1.Trim(New Char() {" "c, """"c})
                        Spectra(gnSPCNum).MinX = Val(end1)
                        Spectra(gnSPCNum).MaxX = Val(str1)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are wrapped with the routine's name and rethrown, and ReadHeader then
            ' wraps them again.
            Throw New System.Exception(" ParseLimits", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the value that follows the unit. WriteHeader writes "Minimum:", then the wavelength
    ''' with its unit, then Str(mMin), for example "Minimum:    450.1nm  .0123". The first "m" after
    ''' the colon is the one in "nm" (or in "-cm"). The text after it trims to ".0123", and Val
    ''' gives 0.0123 for MinY. end1, the wavelength part before the unit, is cut out but not stored.
    ''' </summary>
    Public Sub ParseMinimum(ByVal aLine As String)

        Dim posi As Integer
        Dim str1 As String
        Dim end1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    posi = str1.IndexOf("m")
                    If posi <> -1 Then
                        end1 = str1.Substring(0, posi - 1)
                        str1 = str1.Substring(posi + 1)
                        end1 = end1.Trim(New Char() {" "c, """"c})
                        str1 = str1.Trim(New Char() {" "c, """"c})
                        Spectra(gnSPCNum).MinY = Val(str1)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(" ParseMinimum", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same layout as ParseMinimum, applied to the "Maximum:" line, and stores the result
    ''' in MaxY.
    ''' </summary>
    Public Sub ParseMaximum(ByVal aLine As String)

        Dim posi As Integer
        Dim str1 As String
        Dim end1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    posi = str1.IndexOf("m")
                    If posi <> -1 Then
                        end1 = str1.Substring(0, posi - 1)
                        str1 = str1.Substring(posi + 1)
                        end1 = end1.Trim(New Char() {" "c, """"c})
                        str1 = str1.Trim(New Char() {" "c, """"c})
                        Spectra(gnSPCNum).MaxY = Val(str1)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(" ParseMaximum", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the number between the colon and "ms". WriteHeader writes Str(mypIT / 10) &amp; " ms",
    ''' so "Integration:  200 ms" gives " 200 ", which trims to 200 for IntegrationTime. The value
    ''' is stored as written and is not multiplied back by 10.
    ''' </summary>
    Public Sub ParseIntegration(ByVal aLine As String)
        Dim posi As Integer
        Dim str1 As String
        Dim end1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    posi = str1.IndexOf("ms")
                    If posi <> -1 Then
                        end1 = str1.Substring(0, posi)
                        end1 = end1.Trim(New Char() {" "c, """"c})
                        Spectra(gnSPCNum).IntegrationTime = Val(end1)
                    End If
                End If
            End If

        Catch ex As Exception
            Throw New System.Exception(" ParseIntegration", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Everything after the first colon, trimmed of blanks and quotes, is read by Val, so "Number
    ''' Scans: 10" sets m_SPA to 10.
    ''' </summary>
    Public Sub ParseScansToAverage(ByVal aLine As String)

        Dim posi As Integer
        Dim str1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    str1 = str1.Trim(New Char() {" "c, """"c})
                    Spectra(gnSPCNum).m_SPA = Val(str1)
                End If
            End If

        Catch ex As Exception
            Throw New System.Exception(" ParseSPA", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the first colon splits the line, so colons inside the time value stay part of m_Date. A
    ''' Nothing line stores "unknown", and a line without a colon leaves m_Date as it was.
    ''' </summary>
    Public Sub ParseTimeStamp(ByVal aLine As String)
        Dim posi As Integer
        Dim str1 As String

        Try
            If Not (aLine Is Nothing) Then
                posi = aLine.IndexOf(":")
                If posi <> -1 Then
                    str1 = aLine.Substring(posi + 1)
                    str1 = str1.Trim(New Char() {" "c, """"c})
                    Spectra(gnSPCNum).m_Date = str1
                End If
            Else
                Spectra(gnSPCNum).m_Date = "unknown"
            End If
        Catch ex As Exception
            Throw New System.Exception(" ParseTStamp", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Loads settings from Unispec.ini in the application folder. When the file is absent, it sets
    ''' built-in defaults and creates a DATA folder instead. ProgramInit is set before reading, so
    ''' later calls return at once while it stays nonzero, even if this read failed.
    ''' </summary>
    Public Sub ReadIni()
        Dim gstrResult As String
        Dim pos As Short

        Dim i As Short
        Dim T As Short
        Dim strKey As String
        Dim strValue As String
        Dim strMsg As String
        Dim objColor As Color

        Dim Band As Short
        Dim strMyline As String = ""
        Dim sr As StreamReader = Nothing

        If ProgramInit Then Exit Sub

        ProgramInit = -1

        Dim uniIni As System.IO.FileInfo
        uniIni = New System.IO.FileInfo(gstrAppPath & "\Unispec.ini")
        If uniIni.Exists Then
            gIniFound = True
            Try
                sr = New System.IO.StreamReader(uniIni.FullName, System.Text.Encoding.GetEncoding(1252))
                strMyline = sr.ReadLine()
                Do While Not strMyline Is Nothing
                    ' Each line containing "=" is split at the first one and both parts are
                    ' trimmed, so "Integration Time=300" gives the key "Integration Time" and the
                    ' value "300". Lines without "=" (section headers and blank lines) are
                    ' skipped. A key that appears twice keeps its last value.
                    If InStr(strMyline, "=") Then
                        pos = InStr(strMyline, "=")
                        strKey = LTrim(RTrim(Left(strMyline, pos - 1)))
                        strValue = LTrim(RTrim(Right(strMyline, Len(strMyline) - pos)))
                        ' Band keys carry a 1-based number after the prefix. For "Band End 3" the
                        ' text after "Band End " is "3", stored at index 2, and "Band Start 12"
                        ' gives index 11. The ReDim under "Number Of Bands" clears these arrays,
                        ' so that key has to come before the band keys, as WriteIni writes it.
                        If Left(strKey, 4) = "Band" Then
                            If Left(strKey, Len("Band End")) = "Band End" Then
                                Band = Val(Right(strKey, Len(strKey) - Len("Band End ")))
                                gBandEndArray(Band - 1) = Val(strValue)
                            Else
                                Band = Val(Right(strKey, Len(strKey) - Len("Band Start ")))
                                gBandStartArray(Band - 1) = Val(strValue)
                            End If

                            GoTo Label3
                        End If


                        ' Keys are matched by exact text, including the spelling "Ratio
                        ' Denomintor" that WriteIni also writes, and unknown keys fall through
                        ' without effect. The Window, Active and Color keys jump straight to
                        ' Label3 and are ignored. The one exception is "Main Window", which goes
                        ' to SetWindow.
                        Select Case strKey

                            'Windows
                            Case "Main Window"
                                T = SetWindow(strValue, gMainForm) : GoTo Label3
                            Case "Menu Window"
                                GoTo Label3
                            Case "Index Window"
                                GoTo Label3
                            Case "Ratio Window"
                                GoTo Label3
                            Case "NormDiff Window"
                                GoTo Label3
                            Case "Experimental Window"
                                GoTo Label3
                            Case "Derivative Window"
                                GoTo Label3
                            Case "Integral Window"
                                GoTo Label3
                            Case "Average Window"
                                GoTo Label3
                            Case "Diagnostics Window"
                                GoTo Label3
                                'Index
                            Case "Number Of Bands"
                                gIndexVal.NumBands = CShort(Val(strValue))
                                ' ReDim without Preserve resets both arrays to zeros, each with
                                ' NumBands + 1 elements.
                                ReDim gBandStartArray(gIndexVal.NumBands)
                                ReDim gBandEndArray(gIndexVal.NumBands)
                            Case "Ratio Use Average"
                                gUseAverageArray(0) = Val(strValue)
                            Case "NormDiff Use Average"
                                gUseAverageArray(1) = Val(strValue)
                            Case "Experimental Use Average"
                                gUseAverageArray(2) = Val(strValue)
                            Case "Ratio Numerator"
                                gIndexVal.RatioNumerator = CShort(Val(strValue))
                            Case "Ratio Denomintor"
                                gIndexVal.RatioDenominator = CShort(Val(strValue))
                            Case "Norm. Diff. X"
                                gIndexVal.NormDiffX = CShort(Val(strValue))
                            Case "Norm. Diff. Y"
                                gIndexVal.NormDiffY = CShort(Val(strValue))
                            Case "Exp. Band 1"
                                gIndexVal.Band1 = CShort(Val(strValue))
                            Case "Exp. Band 2"
                                gIndexVal.Band2 = CShort(Val(strValue))
                            Case "Exp. Band 3"
                                gIndexVal.Band3 = CShort(Val(strValue))
                            Case "Exp. Band 4"
                                gIndexVal.Band4 = CShort(Val(strValue))
                            Case "Exp. Op 1"
                                gIndexVal.Op1 = CShort(Val(strValue))
                            Case "Exp. Op 2"
                                gIndexVal.Op2 = CShort(Val(strValue))
                            Case "Exp. Op 3"
                                gIndexVal.Op3 = CShort(Val(strValue))
                            Case "Derivative"
                                gIndexVal.Derivative = CShort(Val(strValue))
                            Case "Integral"
                                gIndexVal.Integral = CShort(Val(strValue))
                            Case "Average"
                                gIndexVal.Average = CShort(Val(strValue))

                                'Index Active
                            Case "Time Stamp Active"
                                GoTo Label3
                            Case "Ratio Active"
                                GoTo Label3
                            Case "Norm Diff Active"
                                GoTo Label3
                            Case "Experimental Active"
                                GoTo Label3
                            Case "Derivative Active"
                                GoTo Label3
                            Case "Integral Active"
                                GoTo Label3
                            Case "Average Active"
                                GoTo Label3
                            Case "Diagnostics Active"
                                GoTo Label3

                            Case "Auto Scale On"
                                ' T tracks the position in strValue. The first number is read only
                                ' so that T moves past it, and element 0 is then set to -1
                                ' whatever the file says.
                                T = 1
                                gAutoScaleOnArray(0) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(0) = -1
                                gAutoScaleOnArray(1) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(2) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(3) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(4) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(5) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(6) = GetNextNumber(strValue, T)
                                gAutoScaleOnArray(7) = GetNextNumber(strValue, T)

                            Case "Min Grid Value"
                                GetMinMaxValuesFromString(gManScaleMinYArray, strValue)

                            Case "Max Grid Value"
                                GetMinMaxValuesFromString(gManScaleMaxYArray, strValue)

                            Case "Integration Time"
                                gIntegTime = CInt(Val(strValue))
                                ' Integration times below 40 are replaced with 300, and the result
                                ' also becomes the requested time.
                                If gIntegTime < 40 Then
                                    gIntegTime = 300
                                End If
                                gReqIntTime = gIntegTime

                            Case "Number to Average"
                                gNumToAverage = CShort(Val(strValue))
                                gReqNumtoa = gNumToAverage

                            Case "AutoIntegrationPercent"
                                gITLevel = CShort(Val(strValue))

                            Case "AutoIntegrationOnScan"
                                ' Any nonzero value turns this setting on.
                                gDoITOnScan = (Val(strValue) <> 0)

                            Case "View Reflectance"
                                gViewReflectanceOn = Val(strValue)
                                gViewReflectanceOn = 0   'changed this to avoid confusion

                            Case "Dark Correction"
                                gDarkCorrectionOn = CShort(Val(strValue))

                            Case "Reference On"
                                gReferenceFileOn = Val(strValue)

                            Case "Reference File Name"
                                gstrReferenceFileName = strValue

                            Case "Default Path"
                                gstrDefaultDataPath = strValue
                                gstrDefaultDataFilename = "Default.spu"

                            Case "Default Path1"
                                ' Each of the five path keys is appended in the order it appears
                                ' in the file. The list is not cleared here.
                                gPathArrayList.Add(strValue)

                            Case "Default Path2"
                                gPathArrayList.Add(strValue)

                            Case "Default Path3"
                                gPathArrayList.Add(strValue)

                            Case "Default Path4"
                                gPathArrayList.Add(strValue)

                            Case "Default Path5"
                                gPathArrayList.Add(strValue)

                            Case "Cal Coeff A"
                                gCoeffA = Val(strValue)
                            Case "Cal Coeff B"
                                gCoeffB = Val(strValue)
                            Case "Cal Coeff C"
                                gCoeffC = Val(strValue)
                            Case "Cal Coeff D"
                                gCoeffD = Val(strValue)
                            Case "Cal Coeff E"
                                gCoeffE = Val(strValue)
                            Case "Cal Coeff F"
                                gCoeffF = Val(strValue)

                            Case "Auto Scan Delay"
                                gAutoScanDelay = Val(strValue)
                            Case "Auto Save On"
                                gAutoSaveOn = Val(strValue)
                            Case "User Supplied Name"
                                gUserSuppliedName = CShort(Val(strValue))
                            Case "Auto Save Name"
                                gAutoSaveNamePrefix = strValue
                            Case "Beep On"
                                gBeepOn = CShort(Val(strValue))

                            Case "Serialport"
                                gnPort = CShort(Val(strValue))
                            Case "ScanTimeoutMs"
                                gScanTimeoutMs = CInt(Val(strValue))
                            Case "OutTriggerPulseWidthMs"
                                gOutTriggerPulseWidthMs = CInt(Val(strValue))

                            Case "BinInterpolate"
                                gBinInterpolate = CShort(Val(strValue))

                                'Colors
                            Case "Text Color"
                                GoTo Label3
                            Case "Chart Color"
                                GoTo Label3
                            Case "Curve Color"
                                GoTo Label3

                                'Debug
                            Case "DebugLog Level"
                                ' The stored level is what DebugLogWriteLine and
                                ' DebugLogWriteLineTS compare each message's level against.
                                gDebugLogLevel = CType(Val(strValue), ETrace)
                            Case "DebugLog Overwrite"
                                gnDebugLogOverwrite = CInt(Val(strValue))

                        End Select
' Label3 is the common exit for keys that need no work, after which the loop reads the next line.
Label3:
                    End If

                    strMyline = sr.ReadLine()
                Loop
            Catch ex As Exception
                ' A failure part-way through leaves the settings read so far in place. strMyline
                ' shows the line that was being handled.
                gstrResult = String.Format("Problem reading UniSpec.ini , may be in use by another program. Err={0} Value={1}", ex.Message, strMyline)
                DebugLogWriteLine(gstrResult, ETrace.eBreif)
                MsgBox(gstrResult, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            Finally
                Try
                    If Not IsNothing(sr) Then
                        sr.Close()
                    End If
                Catch ex As Exception
                    DebugLogWriteLine("ReadIni: exception closing file", ETrace.eBreif)
                End Try

            End Try

        Else

            'no ini file found
            gIniFound = False
            'set data path to a DATA folder off the root app dir
            Try
                ' If the folder cannot be created, the error is shown but the defaults below are
                ' still applied.
                gstrDefaultDataPath = gstrAppPath & "\DATA"
                gstrDefaultDataFilename = "Default.spu"
                Dim di As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(gstrDefaultDataPath)
                If Not di.Exists Then
                    di.Create()
                End If
            Catch ex As Exception
                gstrResult = String.Format("Error making default data dir {0} Error={1}", gstrDefaultDataPath, ex.Message)
                DebugLogWriteLine(gstrResult, ETrace.eBreif)
                MsgBox(gstrResult, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "UniSpec")
            End Try

            gAutoSaveNamePrefix = "pps"

            ' Without an ini file, all eight auto-scale entries start at -1, with manual limits of
            ' 0 and 1.
            For i = 0 To 7
                gAutoScaleOnArray(i) = -1
                gManScaleMinYArray(i) = 0.0
                gManScaleMaxYArray(i) = 1.0
            Next i

            gIndexVal.Op1 = 1
            gIndexVal.Op2 = 3
            gIndexVal.Op3 = 0

            gBeepOn = -1
            gIntegTime = 2000
            gReqIntTime = 2000
            gNumToAverage = 10
            gReqNumtoa = 10
            gITLevel = 100

            gCoeffA = 303.6519101
            gCoeffB = 3.323046923
            gCoeffC = -0.000260279355
            gCoeffD = 303.6519101
            gCoeffE = 3.323046923
            gCoeffF = -0.000260279355
            gnPort = 2

            gDebugLogLevel = ETrace.eBreif
            gnDebugLogOverwrite = 1
        End If

        ' This runs for both branches, so a count of 0 from the file becomes 1. The colors are set
        ' to black each time, because the color keys in the file are ignored.
        If gNumToAverage = 0 Then gNumToAverage = 1
        ColorOf.Text = Color.Black : ColorOf.ChartLines = Color.Black
        ColorOf.Curve = Color.Black
        objColor = ColorOf.Text

    End Sub

    Public Function SaveAutoScan(ByVal aSO As ScansData.ScanObject) As Boolean
        'this routine used to save data automatically for UniSpecDC/AutoScan
        'rather than Alt-S and Alt+shift-S to save data. It is not connected
        'to the function menu item at all.
        Dim str1 As String = ""
        ' Writes the current slot gnSPCNum to gAutoSaveFilePath, which SaveBufToFile sets when it
        ' builds an auto-save name. Returns False when free space is below 10000 bytes or writing
        ' fails. Errors go to the status bar and the log, not to a message box.
        Dim sw As StreamWriter = Nothing
        Dim n As Short
        Dim success As Boolean = True
        Dim strMsg As String
        Dim diskspace As OpenNETCF.IO.StorageCard.DiskFreeSpace
        Dim scanDir As String

        Try

            scanDir = System.IO.Path.GetDirectoryName(gAutoSaveFilePath)
            diskspace = OpenNETCF.IO.StorageCard.GetDiskFreeSpace(scanDir)
            If diskspace.FreeBytesAvailable < 10000 Then
                gMainForm.sbMain.Text = "ERROR: check for Storage Card insertion or room in FlashFX Disk."
                success = False
                ' Exit Try goes to Finally with sw still Nothing, so no file is created.
                Exit Try
            End If
            gstrFileName = gAutoSaveFilePath
            ' The name is stored before WriteHeader runs, so the header's File line shows it.
            Spectra(gnSPCNum).FileName = gstrFileName

            sw = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))
            WriteHeader(gnSPCNum, sw, str1, aSO)

            For n = 0 To Spectra(gnSPCNum).NumPoints - 1
                ' Each row is wavelength, tab, value, tab, reflectance. The format "####.0 " keeps
                ' one decimal, so 450.2 is written as "450.2 ". With only "#" placeholders a zero
                ' would print with no digit, so zero values are written as "0. " instead. The
                ' processing flag selects five decimals for the value in place of one.
                sw.Write(Format(WaveArray(gnSPCNum, n), "####.0 ")) : sw.Write(vbTab)
                If DataArray(gnSPCNum, n) = 0.0 Then
                    sw.Write("0. ")
                Else
                    If processing Then
                        sw.Write(Format(DataArray(gnSPCNum, n), "#####.##### "))
                    Else
                        sw.Write(Format(DataArray(gnSPCNum, n), "#####.# "))
                    End If
                End If
                sw.Write(vbTab)
                If RefArray(gnSPCNum, n) = 0.0 Then
                    sw.WriteLine("0. ")
                Else
                    sw.WriteLine(Format(RefArray(gnSPCNum, n), "#####.#"))
                End If
            Next n

        Catch ex As Exception
            strMsg = String.Format("SaveAutoScan: Error saving data file={0} err={1}", gstrFileName, ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gMainForm.sbMain.Text = strMsg
            success = False
        Finally
            Try
                If Not sw Is Nothing Then
                    sw.Close()
                End If
            Catch ex As Exception
                strMsg = String.Format("SaveAutoScan: Error closing data file={0} err={1}", gstrFileName, ex.Message)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
                success = False
            End Try
        End Try

        SaveAutoScan = success

    End Function
    ''' <summary>
    ''' Asks for a name and writes slot aSPCNum in the spectrum file layout. Returns True only after
    ''' every row is written. Cancelling, an empty name, low free space or a write error all return
    ''' False.
    ''' </summary>
    Public Function SaveFile(ByRef aSPCNum As Short, ByVal aSO As ScansData.ScanObject) As Boolean
        Dim str1 As String = ""
        Dim n As Short
        Dim success As Boolean = False

        If aSPCNum > 10 Then  'this does not catch first ratio
            MsgBox("Please use 'File - Save Indices' menu to save index data.", 64, "UniSpec")
            Return success
        End If

        If Spectra(aSPCNum).NumPoints = 0 Then
            MsgBox("No data to save. Please do a scan or read a data file before saving.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            Return success
        End If

        Dim objTestDialog As New SaveFileDialog
        objTestDialog.InitialDirectory = gstrDefaultDataPath
        objTestDialog.FileName = gstrDefaultDataFilename
        objTestDialog.Filter = "UniSpec Files (*.spu)|*.spu"
        ' On cancel, gMarkerToView is set to this slot. The other early returns leave it alone.
        If objTestDialog.ShowDialog() <> DialogResult.OK Then
            gMarkerToView = aSPCNum
            Return success
        End If

        If objTestDialog.FileName = "" Then
            Return success
        End If

        Dim scanDir As String = System.IO.Path.GetDirectoryName(objTestDialog.FileName)
        Dim diskspace As OpenNETCF.IO.StorageCard.DiskFreeSpace = _
            OpenNETCF.IO.StorageCard.GetDiskFreeSpace(scanDir)
        ' With less than 10000 free bytes, the save stops before any file is created.
        If diskspace.FreeBytesAvailable < 10000 Then
            gMainForm.sbMain.Text = "Check Storage Card or room in FlashFX Disk."
            MsgBox("No room in " & scanDir & " Check for Storage Card insertion or room in FlashFX Disk.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            Return success
        End If


        Dim sw As StreamWriter = Nothing
        Dim strMsg As String
        Try
            ' A name without an extension gets ".spu". A name with any other extension is kept as
            ' typed.
            If Not System.IO.Path.HasExtension(objTestDialog.FileName) Then
                gstrFileName = objTestDialog.FileName & ".spu"
            Else
                gstrFileName = objTestDialog.FileName
            End If
            gstrFileName = gstrFileName.Trim()
            Spectra(aSPCNum).FileName = gstrFileName

            sw = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))
            WriteHeader(aSPCNum, sw, str1, aSO)

            ' Slots below 8 write the reflectance column from RefArray, while higher slots write
            ' "0. " in that column.
            If aSPCNum < 8 Then
                For n = 0 To Spectra(aSPCNum).NumPoints - 1
                    sw.Write(Format(WaveArray(aSPCNum, n), "####.0 ")) : sw.Write(vbTab)
                    If DataArray(aSPCNum, n) = 0.0 Then
                        sw.Write("0. ")
                    Else
                        If processing Then
                            sw.Write(Format(DataArray(aSPCNum, n), "#####.##### "))
                        Else
                            sw.Write(Format(DataArray(aSPCNum, n), "#####.# "))
                        End If
                    End If
                    sw.Write(vbTab)
                    If RefArray(aSPCNum, n) = 0.0 Then
                        sw.WriteLine("0. ")
                    Else
                        sw.WriteLine(Format(RefArray(aSPCNum, n), "#####.#"))
                    End If
                Next n
            Else
                For n = 0 To Spectra(aSPCNum).NumPoints - 1
                    sw.Write(Format(WaveArray(aSPCNum, n), "####.0 ")) : sw.Write(vbTab)
                    If DataArray(aSPCNum, n) = 0.0 Then
                        sw.Write("0. ")
                    Else
                        If processing Then
                            sw.Write(Format(DataArray(aSPCNum, n), "#####.##### "))
                        Else
                            sw.Write(Format(DataArray(aSPCNum, n), "#####.# "))
                        End If
                    End If
                    sw.Write(vbTab)
                    sw.WriteLine("0. ")
                Next n
            End If
            gMarkerToView = aSPCNum
            success = True
        Catch ex As Exception
            strMsg = String.Format("SaveFile: error writing {0} err={1}", gstrFileName, ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            strMsg = String.Format("Error saving file '{0}'. May be write protected or in use by another program.", gstrFileName)
            MsgBox(strMsg, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            success = False
        Finally
            Try
                If Not sw Is Nothing Then
                    sw.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("SaveFile: exception closing file", ETrace.eBreif)
            End Try
        End Try

        SaveFile = success

    End Function

    ''' <summary>
    ''' Saves scan buffer aBufID through slot 0. The buffer is copied into the spectrum arrays,
    ''' optionally interpolated and corrected, then written with a header whose comment says how it
    ''' was corrected. With aAutoSave, the name is built from gAutoSaveNamePrefix and gAutoSaveIndex
    ''' rather than asked for. gMarkerToView is set to slot 0 whatever the outcome.
    ''' </summary>
    Public Function SaveBufToFile(ByVal aBufID As Short, ByVal aSO As ScansData.ScanObject, ByVal aAutoSave As Boolean) As Boolean
        Dim CommentLine As String
        Dim SType As String
        Dim str1 As String
        Dim strMsg As String
        Dim n As Short
        Dim i As Short
        Dim success As Boolean = False
        Dim ResultDialog As New SaveFileDialog
        Dim objScanList As ArrayList
        Dim diskspace As OpenNETCF.IO.StorageCard.DiskFreeSpace

        Dim aDarkSO As ScansData.ScanObject
        Dim aRcfSO As ScansData.ScanObject

        Dim sw As StreamWriter = Nothing

        objScanList = gScanData.GetScansAL

        Try
            ' The global current slot is set to 0 here and is still 0 after this call, for any
            ' other code that reads gnSPCNum.
            gnSPCNum = 0

            If Not aAutoSave Then
                ResultDialog.InitialDirectory = gstrDefaultDataPath
                ResultDialog.FileName = gstrDefaultDataFilename
                ResultDialog.Filter = "UniSpec Files (*.spu)|*.spu"
                If ResultDialog.ShowDialog() <> DialogResult.OK Then
                    gMarkerToView = gnSPCNum
                    Exit Try
                End If

                If ResultDialog.FileName = "" Then
                    Exit Try
                End If

                If Not System.IO.Path.HasExtension(ResultDialog.FileName) Then
                    gstrFileName = ResultDialog.FileName & ".spu"
                Else
                    gstrFileName = ResultDialog.FileName
                End If
                gstrFileName = gstrFileName.Trim()

            Else
                ' The index is padded to five digits, so the prefix "pps" with index 42 gives
                ' "pps00042.spu". An index of six or more digits makes the padding count negative,
                ' which throws and is reported by the handler below.
                str1 = CleanInt(gAutoSaveIndex)
                i = Len(str1)
                ' A trailing "\" is removed from gstrDefaultDataPath itself, so the global keeps
                ' the shorter form after this call.
                If Right(gstrDefaultDataPath, 1) = "\" Then
                    gstrDefaultDataPath = Left(gstrDefaultDataPath, Len(gstrDefaultDataPath) - 1)
                End If
                gstrNameOnly = gAutoSaveNamePrefix & New String("0"c, 5 - i) & str1 & ".spu"
                gAutoSaveFilePath = gstrDefaultDataPath & "\" & gstrNameOnly
                gstrFileName = gAutoSaveFilePath
            End If

            Dim scanDir As String = System.IO.Path.GetDirectoryName(gstrFileName)
            ' A missing folder, such as on a removed storage card, stops the save before the
            ' buffer is copied.
            If System.IO.Directory.Exists(scanDir) Then
                diskspace = _
                    OpenNETCF.IO.StorageCard.GetDiskFreeSpace(scanDir)
                If diskspace.FreeBytesAvailable < 10000 Then
                    gMainForm.sbMain.Text = "Error saving " & gstrFileName
                    MsgBox("Not enough free space in " & scanDir, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
                    Exit Try
                End If
            Else
                gMainForm.sbMain.Text = "Directory does not exist. Check for insertion of Storage Card."
                MsgBox("Directory does not exist. Check for insertion of Storage Card.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Unispec")
                Exit Try
            End If

            If aBufID = 0 Then
                aSO.CopyToSpectraArrays(gnSPCNum, False)
            Else
                aSO.CopyToSpectraArrays(gnSPCNum, True)
            End If

            Spectra(gnSPCNum).FileName = gstrFileName

            'interpolate data
            If gBinInterpolate <> 0 Then
                ' The dark buffer (0) is not interpolated. An interpolation error is logged, and
                ' the save goes on with the data as copied.
                If aBufID <> 0 Then
                    Try
                        MATHUTIL.BinInterpolate(gnSPCNum)
                    Catch ex As Exception
                        DebugLogWriteLine("SaveBufToFile: interpolation ex=" & ex.Message, ETrace.eBreif)
                    End Try
                End If
            End If

            ' make sure we have latest version of RCF.
            If gCurrentRcfID <> -1 Then
                ' The RCF buffer is loaded into slot 20 before ApplyRCF runs. This is skipped when
                ' the buffer being saved is the RCF buffer itself or the dark scan.
                If gCurrentRcfID <> aBufID Then
                    If aBufID <> 0 Then 'dont try to apply rcf to dark scan
                        aRcfSO = objScanList.Item(gCurrentRcfID)
                        aRcfSO.CopyToSpectraArrays(20, True)
                        MATHUTIL.ApplyRCF()
                    End If
                End If
            End If

            sw = New StreamWriter(gstrFileName, False, System.Text.Encoding.GetEncoding(1252))
            'write comment line
            If aBufID = 0 Then
                CommentLine = "DARKscan"
            ElseIf aBufID = gCurrentRcfID Then
                CommentLine = "RCFscan"
            ElseIf gCurrentRcfID <> -1 AndAlso gDarkCorrectionOn Then
                aDarkSO = objScanList.Item(0)
                If aDarkSO.mypFileName <> "" Then
                    SType = " Dark=" & aDarkSO.mypFileName
                Else
                    SType = ",DC"
                End If
                aRcfSO = objScanList.Item(gCurrentRcfID)
                If aRcfSO.mypFileName <> "" Then
                    str1 = " RCF=" & aRcfSO.mypFileName
                Else
                    str1 = ",RCF"
                End If
                CommentLine = "Datascan" & SType & str1
            ElseIf gCurrentRcfID = -1 AndAlso gDarkCorrectionOn Then
                aDarkSO = objScanList.Item(0)
                If aDarkSO.mypFileName <> "" Then
                    CommentLine = "Datascan Dark=" & aDarkSO.mypFileName
                Else
                    CommentLine = "Datascan,DC"
                End If
            ElseIf gCurrentRcfID <> -1 AndAlso gDarkCorrectionOn = 0 Then
                aRcfSO = objScanList.Item(gCurrentRcfID)
                If aRcfSO.mypFileName <> "" Then
                    CommentLine = "Datascan RCF=" & aRcfSO.mypFileName
                Else
                    CommentLine = "Datascan,RCF"
                End If
            Else
                CommentLine = "uncorrected datascan"
            End If
            WriteHeader(gnSPCNum, sw, CommentLine, aSO)

            For n = 0 To Spectra(gnSPCNum).NumPoints - 1
                sw.Write(Format(WaveArray(gnSPCNum, n), "####.0 ")) : sw.Write(vbTab)
                If DataArray(gnSPCNum, n) = 0.0 Then
                    sw.Write("0. ")
                Else
                    If processing Then
                        sw.Write(Format(DataArray(gnSPCNum, n), "#####.##### "))
                    Else
                        sw.Write(Format(DataArray(gnSPCNum, n), "#####.# "))
                    End If

                End If
                sw.Write(vbTab)
                If RefArray(gnSPCNum, n) = 0.0 Then
                    sw.WriteLine("0. ")
                Else
                    sw.WriteLine(Format(RefArray(gnSPCNum, n), "#####.#"))
                End If
            Next
            ' success is set only after the last row is written, and the status bar then shows the
            ' saved name.
            success = True
            gMainForm.sbMain.Text = "Saved " & gstrFileName
        Catch ex As Exception
            strMsg = String.Format("Error saving file {0}. {1}.", gstrFileName, ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            MsgBox(strMsg, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")
            success = False
        Finally
            Try
                If Not sw Is Nothing Then
                    sw.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("SaveFile: exception closing file", ETrace.eBreif)
            End Try
        End Try


        gMarkerToView = gnSPCNum
        SaveBufToFile = success
    End Function

    Public Sub SaveKineticData(ByRef aKineticFileName As String, ByRef aSW As StreamWriter)
        'this procedure is called only when the user is finished with the kinetic data.
        'It triggers AutoSave and keeps the data from subsequent Alt-K actions from
        'interfering with previous data.
        'Close the open writestream, copy the temp file to a user specified name,
        'and reopen the append stream to the temp file.
        If Not IsNothing(aSW) Then
            ' Flushing first makes the file length checked below include any rows still buffered
            ' in aSW.
            aSW.Flush()
        End If

        Dim kinFileX As System.IO.FileInfo
        kinFileX = New System.IO.FileInfo(gstrAppPath & "\" & aKineticFileName)
        ' A Nothing writer, a missing file or an empty file stops here with a message, before any
        ' dialog is shown.
        If IsNothing(aSW) Or Not kinFileX.Exists OrElse (kinFileX.Length = 0) Then
            MsgBox("No data to save. " & gstrAppPath & "\" & aKineticFileName & " does not exist or is empty.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UnisSpec")
            Exit Sub
        End If

        Dim ResultDialog As New SaveFileDialog
        ResultDialog.InitialDirectory = gstrDefaultDataPath
        ResultDialog.FileName = ""
        ResultDialog.Filter = "Kinetic Files (*.dat)|*.dat"
        ' 1 is DialogResult.OK, so any other result cancels.
        If ResultDialog.ShowDialog <> 1 Then
            Exit Sub
        End If

        Dim ext As String
        ext = System.IO.Path.GetExtension(ResultDialog.FileName)
        ' The comparison is case-sensitive, so any extension other than exactly ".dat" gets ".dat"
        ' added; "run.txt" becomes "run.txt.dat".
        If ext <> ".dat" Then
            ResultDialog.FileName = ResultDialog.FileName & ".dat"
        End If

        Try
            ' Copy overwrites an existing destination file. The writer is then closed and reopened
            ' with append set to False, which empties the kinetic file so later rows start a new
            ' set. Because aSW is ByRef, the caller receives the new writer. If the copy throws,
            ' the old writer stays open and unchanged.
            File.Copy(gstrAppPath & "\" & aKineticFileName, ResultDialog.FileName, True)
            'reopen sw
            aSW.Close()
            aSW = New System.IO.StreamWriter(gstrAppPath & "\" & aKineticFileName, False, System.Text.Encoding.GetEncoding(1252))
        Catch ex As Exception

            Dim strMsg As String
            strMsg = String.Format("SaveKineticData: Error saving file: {0} err={1}", ResultDialog.FileName, ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            strMsg = String.Format("Error saving file '{0}'. May be write protected or in use by another program.", ResultDialog.FileName)
            MsgBox(strMsg, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "UniSpec")

        End Try

        ' Clearing the marker and repainting the chart happen whether or not the copy succeeded.
        gMarkerToView = -1
        gMainForm.pbScanChart.Refresh()

    End Sub

    Public Function SetWindow(ByRef ItemValue As String, ByRef FormX As Form) As Short
        'sets a form(FormX) position state and the state itself.
        'itemvalue passes the value from the ini file containing the dimensions
        'and state.
        Dim tsX As Integer
        ' Reads six numbers from the ini value: four position and size numbers that only move the
        ' position along, then a window state, then a final number that is returned. The state is
        ' applied only when it differs from the form's current state and equals Normal or
        ' Maximized. Minimized, or any other number, is ignored.
        Dim tsY As Integer
        Dim tsTop As Integer
        Dim tsLeft As Integer
        Dim tsZer As Short
        Dim tsWst As Short
        Dim n As Short

        n = 1
        tsTop = GetNextNumber(ItemValue, n) 'remember, top<0 is okay
        tsLeft = GetNextNumber(ItemValue, n)
        tsY = GetNextNumber(ItemValue, n)
        tsX = GetNextNumber(ItemValue, n)
        If tsTop <> 0 And tsLeft <> 0 And tsY <> 0 And tsX <> 0 Then
        End If

        tsWst = GetNextNumber(ItemValue, n)
        tsZer = GetNextNumber(ItemValue, n)
        If FormX.WindowState <> tsWst And (tsWst = System.Windows.Forms.FormWindowState.Normal Or tsWst = System.Windows.Forms.FormWindowState.Maximized) _
            Then FormX.WindowState = tsWst

        SetWindow = tsZer
    End Function

    Public Function ShowCMDDialog() As Boolean
        Dim testDialog As New OpenFileDialog
        ' On OK, the chosen name goes into the current slot's FileName, ready for ReadFile. On
        ' cancel nothing changes and the function returns False.
        testDialog.InitialDirectory = gstrDefaultDataPath
        testDialog.FileName = gstrDefaultDataFilename
        testDialog.Filter = "UniSpec Files (*.spu)|*.spu"
        If testDialog.ShowDialog = DialogResult.OK Then
            Spectra(gnSPCNum).FileName = testDialog.FileName
            ShowCMDDialog = True
        Else
            ShowCMDDialog = False
        End If
    End Function

    Public Sub SizeForm(ByRef FormX As Form, ByRef FormDimX As FormSizeType)

        ' A zero in any of the four fields means no stored size, and the form is left as it is.
        ' Width is read into temp before Height is set, and applied after it.
        If FormDimX.Top = 0 Or FormDimX.Left_Renamed = 0 Or FormDimX.Height = 0 Or FormDimX.Width = 0 Then Exit Sub

        FormX.Top = FormDimX.Top
        FormX.Left = FormDimX.Left_Renamed
        Dim temp As Short = FormDimX.Width
        FormX.Height = FormDimX.Height
        FormX.Width = temp
    End Sub
    Public Sub SwitchForm(ByRef FormX As Form, ByRef FormY As Form)
        ' Only FormX is closed, and FormY is not used.
        FormX.Close()
    End Sub

    Public Sub WriteHeader(ByRef aSPCNum As Short, ByRef aSW As StreamWriter, ByRef astrComment As String, ByVal aSO As ScansData.ScanObject)
        ' Writes the ten quoted header lines that ReadHeader expects, in the same order, using the
        ' data in slot aSPCNum and the scan details in aSO. Write errors are logged and not
        ' rethrown, so the caller goes on to write the data rows.
        Dim n As Short
        Dim strLine As String = ""
        Dim mMaxPos As Short
        Dim mMinPos As Short
        Dim mMax As Single
        Dim mMin As Single
        Dim strNanoMaxWave As String
        Dim strNanoMinWave As String
        Dim strMaxUnit As String
        Dim strMinUnit As String
        Dim myDate As String = aSO.mypDate

        mMin = DataArray(aSPCNum, 0)
        mMax = DataArray(aSPCNum, 0)

        ' The search for the minimum and maximum covers points 0 to NumPoints - 9, leaving out the
        ' last eight. With eight or fewer points the loop does not run, so both values stay at
        ' point 0, as do mMinPos and mMaxPos.
        For n = 0 To Spectra(aSPCNum).NumPoints - 1 - 8
            If DataArray(aSPCNum, n) > mMax Then
                mMax = DataArray(aSPCNum, n)
                mMaxPos = n
            ElseIf DataArray(aSPCNum, n) < mMin Then
                mMin = DataArray(aSPCNum, n)
                mMinPos = n
            End If
        Next n

        ' The second wavelength decides the unit: below 5000 it is "nm", otherwise "-cm".
        If WaveArray(aSPCNum, 1) < 5000 Then
            strMaxUnit = "nm" : strMinUnit = "nm"
        Else
            strMaxUnit = "-cm" : strMinUnit = "-cm"
        End If

        ' Adding 0.05 and cutting one digit after the point rounds the wavelength to one decimal.
        ' For 450.37, Str(450.42) gives " 450.42", the point is at position 5, and Left keeps 6
        ' characters, so the text is " 450.4nm".
        strNanoMinWave = Str(WaveArray(aSPCNum, mMinPos) + 0.05)
        strMinUnit = Left(strNanoMinWave, InStr(strNanoMinWave, ".") + 1) & strMinUnit
        strNanoMaxWave = Str(WaveArray(aSPCNum, mMaxPos) + 0.05)
        strMaxUnit = Left(strNanoMaxWave, InStr(strNanoMaxWave, ".") + 1) & strMaxUnit

        'write header
        Try
            aSW.WriteLine("""File:       " & Spectra(aSPCNum).FileName & """")

            'add  remark first line
            aSW.WriteLine("""Remarks:    " & "SW=UnispecDCcf" & " Version=" & "1.6" & " Comment=" & astrComment & """")
            aSW.WriteLine("""Time:       " & myDate & """")

            aSW.WriteLine("""Limits:    " & Str(Spectra(aSPCNum).MinX) & " -" & Str(Spectra(aSPCNum).MaxX) & """")
            aSW.WriteLine("""Environment:   " & "DegreesC=" & aSO.mypTemperature & " BattV=" & aSO.mypBattery & " A1=" & aSO.mypAux1 & " A2=" & aSO.mypAux2 & " A3=" & aSO.mypAux3 & " A4=" & aSO.mypAux4 & """")
            aSW.WriteLine("""Minimum:   " & strMinUnit & " " & Str(mMin) & """")
            aSW.WriteLine("""Maximum:   " & strMaxUnit & " " & Str(mMax) & """")
            ' The integration value is written as mypIT divided by 10, followed by " ms", and
            ' ParseIntegration reads it back from that form.
            aSW.WriteLine("""Integration: " & Str(aSO.mypIT / 10) & " ms""")
            aSW.WriteLine("""Number Scans: " & aSO.mypSPA & """")
            Dim strLatLon As String
            ' The fields are tab-separated so ReadHeader can split them. Its tag search keeps the
            ' blanks written here around each value.
            strLatLon = """GPS: " & vbTab & "LAT= " & aSO.mypLat & " "
            strLatLon = strLatLon & vbTab & "LON=" & aSO.mypLon & " "
            strLatLon = strLatLon & vbTab & "ALT=" & aSO.mypAlt & " "
            strLatLon = strLatLon & vbTab & "Updated=" & aSO.mypGpsDT & """"
            aSW.WriteLine(strLatLon)
        Catch ex As Exception
            DebugLogWriteLine("Error writing INI header: " & ex.ToString, ETrace.eBreif)
        End Try
    End Sub

    Public Sub WriteIni()
        ' Rewrites Unispec.ini in the application folder with every key ReadIni looks for. The
        ' keys are grouped under bracketed section lines, which ReadIni skips because they contain
        ' no "=". A failure shows Err.Description and leaves whatever was written so far.
        Dim i As Short

        Dim ini As StreamWriter = Nothing

        Try

            ' The separator is added only when gstrAppPath lacks a trailing "\".
            If Right(gstrAppPath, 1) = "\" Then
                ini = New System.IO.StreamWriter(gstrAppPath & "Unispec.ini", False, System.Text.Encoding.GetEncoding(1252))
            Else
                ini = New System.IO.StreamWriter(gstrAppPath & "\Unispec.ini", False, System.Text.Encoding.GetEncoding(1252))
            End If

            'Windows
            ini.WriteLine("[Windows]")
            ini.WriteLine()

            'Index
            ini.WriteLine("[Index]")
            ' Number Of Bands is written before the band lines because ReadIni's ReDim on that key
            ' clears the band arrays. Band numbers are written 1-based.
            ini.WriteLine("Number Of Bands=" & CleanInt(gIndexVal.NumBands))
            For i = 0 To (gIndexVal.NumBands - 1)
                ini.WriteLine("Band Start " & CleanInt(i + 1) & "=" & CleanSingle(gBandStartArray(i)))
                ini.WriteLine("Band End " & CleanInt(i + 1) & "=" & CleanSingle(gBandEndArray(i)))
            Next i

            ini.WriteLine("Ratio Use Average=" & CleanInt(gUseAverageArray(0)))
            ini.WriteLine("NormDiff Use Average=" & CleanInt(gUseAverageArray(1)))
            ini.WriteLine("Experimental Use Average=" & CleanInt(gUseAverageArray(2)))

            ini.WriteLine("Ratio Numerator=" & CleanInt(gIndexVal.RatioNumerator))
            ini.WriteLine("Ratio Denomintor=" & CleanInt(gIndexVal.RatioDenominator))
            ini.WriteLine("Norm. Diff. X=" & CleanInt(gIndexVal.NormDiffX))
            ini.WriteLine("Norm. Diff. Y=" & CleanInt(gIndexVal.NormDiffY))

            ini.WriteLine("Exp. Band 1=" & CleanInt(gIndexVal.Band1))
            ini.WriteLine("Exp. Band 2=" & CleanInt(gIndexVal.Band2))
            ini.WriteLine("Exp. Band 3=" & CleanInt(gIndexVal.Band3))
            ini.WriteLine("Exp. Band 4=" & CleanInt(gIndexVal.Band4))
            ini.WriteLine("Exp. Op 1=" & CleanInt(gIndexVal.Op1))
            ini.WriteLine("Exp. Op 2=" & CleanInt(gIndexVal.Op2))
            ini.WriteLine("Exp. Op 3=" & CleanInt(gIndexVal.Op3))

            ini.WriteLine("Derivative=" & CleanInt(gIndexVal.Derivative))
            ini.WriteLine("Integral=" & CleanInt(gIndexVal.Integral))
            ini.WriteLine("Average=" & CleanInt(gIndexVal.Average))

            ' Each Active key is written as -1 every time, and ReadIni skips these keys.
            ini.WriteLine("Time Stamp Active=" & CleanInt(-1))
            ini.WriteLine("Ratio Active=" & CleanInt(-1))
            ini.WriteLine("Norm Diff Active=" & CleanInt(-1))
            ini.WriteLine("Experimental Active=" & CleanInt(-1))
            ini.WriteLine("Derivative Active=" & CleanInt(-1))
            ini.WriteLine("Integral Active=" & CleanInt(-1))
            ini.WriteLine("Average Active=" & CleanInt(-1))
            ini.WriteLine("Diagnostics Active=" & CleanInt(-1))
            ini.WriteLine()

            'Acquisition
            ini.WriteLine("[Acquisition]")

            ini.WriteLine("Auto Scale On=" & CleanInt(gAutoScaleOnArray(0)) & " " & CleanInt(gAutoScaleOnArray(1)) & " " & CleanInt(gAutoScaleOnArray(2)) & " " & CleanInt(gAutoScaleOnArray(3)) & " " & CleanInt(gAutoScaleOnArray(4)) & " " & CleanInt(gAutoScaleOnArray(5)) & " " & CleanInt(gAutoScaleOnArray(6)) & " " & CleanInt(gAutoScaleOnArray(7)))
            ini.WriteLine("Min Grid Value=" & CleanSingle(gManScaleMinYArray(0)) & " " & CleanSingle(gManScaleMinYArray(1)) & " " & CleanSingle(gManScaleMinYArray(2)) & " " & CleanSingle(gManScaleMinYArray(3)) & " " & CleanSingle(gManScaleMinYArray(4)) & " " & CleanSingle(gManScaleMinYArray(5)) & " " & CleanSingle(gManScaleMinYArray(6)) & " " & CleanSingle(gManScaleMinYArray(7)))
            ini.WriteLine("Max Grid Value=" & CleanSingle(gManScaleMaxYArray(0)) & " " & CleanSingle(gManScaleMaxYArray(1)) & " " & CleanSingle(gManScaleMaxYArray(2)) & " " & CleanSingle(gManScaleMaxYArray(3)) & " " & CleanSingle(gManScaleMaxYArray(4)) & " " & CleanSingle(gManScaleMaxYArray(5)) & " " & CleanSingle(gManScaleMaxYArray(6)) & " " & CleanSingle(gManScaleMaxYArray(7)))

            ' LTrim(Str()) here is the same trim that CleanInt performs.
            ini.WriteLine("Integration Time=" & LTrim(Str(gIntegTime)))
            ini.WriteLine("Number to Average=" & CleanInt(gNumToAverage))
            ini.WriteLine("AutoIntegrationPercent=" & CleanInt(gITLevel))
            ini.WriteLine("AutoIntegrationOnScan=" & CleanInt(gDoITOnScan))
            ini.WriteLine("View Reflectance=" & CleanInt(gViewReflectanceOn))
            ini.WriteLine("Dark Correction=" & CleanInt(gDarkCorrectionOn))

            ini.WriteLine("Reference On=" & gReferenceFileOn)
            ini.WriteLine("Reference File Name=" & gstrReferenceFileName)
            ini.WriteLine("Default Path=" & gstrDefaultDataPath)

            Dim PathArrayCount As Short
            PathArrayCount = gPathArrayList.Count

            If PathArrayCount > 0 Then
                ' At most five paths are written, matching the keys "Default Path1" to "Default
                ' Path5" that ReadIni accepts.
                If PathArrayCount > 5 Then PathArrayCount = 5
                For i = 1 To PathArrayCount
                    ini.WriteLine("Default Path" & i & "=" & gPathArrayList(i - 1))
                Next i
            End If

            ini.WriteLine("Cal Coeff A=" & CleanDouble(gCoeffA))
            ini.WriteLine("Cal Coeff B=" & CleanDouble(gCoeffB))
            ini.WriteLine("Cal Coeff C=" & CleanDouble(gCoeffC))
            ini.WriteLine("Cal Coeff D=" & CleanDouble(gCoeffD))
            ini.WriteLine("Cal Coeff E=" & CleanDouble(gCoeffE))
            ini.WriteLine("Cal Coeff F=" & CleanDouble(gCoeffF))

            ini.WriteLine("Auto Scan Delay=" & CleanSingle(gAutoScanDelay))

            ini.WriteLine("Auto Save On=" & CleanInt(gAutoSaveOn))
            ini.WriteLine("User Supplied Name=" & CleanInt(gUserSuppliedName))
            ini.WriteLine("Auto Save Name=" & gAutoSaveNamePrefix)
            ini.WriteLine("Beep On=" & CleanInt(gBeepOn))

            ini.WriteLine("Serialport=" & CleanInt(gnPort))
            ini.WriteLine("ScanTimeoutMs=" & CleanInt(gScanTimeoutMs))
            ini.WriteLine("OutTriggerPulseWidthMs=" & CleanInt(gOutTriggerPulseWidthMs))

            ini.WriteLine("BinInterpolate=" & CleanInt(gBinInterpolate))

            ini.WriteLine()

            'Colors
            ini.WriteLine("[Colors]")
            ' Colors are written with Color.ToString, but ReadIni ignores these keys and sets
            ' black.
            ini.WriteLine("Text Color=" & ColorOf.Text.ToString)
            ini.WriteLine("Chart Color=" & ColorOf.ChartLines.ToString)
            ini.WriteLine("Curve Color=" & ColorOf.Curve.ToString)
            ini.WriteLine()

            'Debug: this is last for now, as it may change often
            ini.WriteLine("[Debug]")
            ini.WriteLine("DebugLog Level=" & gDebugLogLevel)
            ini.WriteLine("DebugLog Overwrite=" & gnDebugLogOverwrite)

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("Error writing ini file. Err={0}", Err.Description)
            MsgBox(strMsg, MsgBoxStyle.Exclamation, "UniSpec")
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Finally
            Try
                If Not ini Is Nothing Then
                    ini.Close()
                End If
            Catch ex As Exception
                DebugLogWriteLine("WriteIni: exception closing file", ETrace.eBreif)
            End Try
        End Try
    End Sub

    Public Sub XShowMyFileDialog(ByRef MathOp As Short)
    End Sub

    Public Sub DebugLogWriteLine(ByVal aMsg As String, Optional ByVal aLevel As ETrace = ETrace.eNone)
        ' Writes and flushes one line to gswDebugLog when the log is open and aLevel is no greater
        ' than gDebugLogLevel. The Static bLogFailed keeps its value between calls. After the
        ' first write that throws, each later call does nothing, so logging errors do not reach
        ' the caller.
        Static bLogFailed As Boolean = False

        If Not bLogFailed Then
            Try
                If Not IsNothing(gswDebugLog) AndAlso aLevel <= gDebugLogLevel Then
                    gswDebugLog.WriteLine(aMsg)
                    gswDebugLog.Flush()
                End If
            Catch ex As Exception
                bLogFailed = True
            End Try
        End If
    End Sub

    Public Sub DebugLogWriteLineTS(ByVal aMsg As String, Optional ByVal aLevel As ETrace = ETrace.eNone)
        ' Works like DebugLogWriteLine but adds a time prefix: the current time as yyyy/MM/dd
        ' HH:mm:ss, then the milliseconds since gStartTickCount in parentheses, then the message.
        ' Its bLogFailed is separate from DebugLogWriteLine's, so a failure in one does not stop
        ' the other.
        Dim strLine As String
        Dim strTime As String
        Dim nElapsed As Integer = Environment.TickCount - gStartTickCount
        Static bLogFailed As Boolean = False

        If Not bLogFailed Then
            Try
                If Not IsNothing(gswDebugLog) AndAlso aLevel <= gDebugLogLevel Then
                    strTime = Format(Now, "yyyy/MM/dd HH:mm:ss")
                    strLine = String.Format("{0}({1})  {2}", strTime, nElapsed, aMsg)
                    gswDebugLog.WriteLine(strLine)
                    gswDebugLog.Flush()
                End If
            Catch ex As Exception
                bLogFailed = True
            End Try
        End If
    End Sub

End Module

End Namespace
