' Builds a pool of scan buffers in an ArrayList, slot 0 marked "Dark" and slots 1 to 1000 marked
' "Data", and mirrors their summary fields in a "Scans" DataTable that AddCustomDataTableStyle
' lays out for a DataGrid. Each ScanObject holds a raw record of big-endian 16-bit words in two
' 528-byte halves, the first for the reference spectrum and the second for the data spectrum; each
' half carries 256 values in eight 33-word blocks, and the last word of each block is zero.
' UpdateFromSpectraArray packs the global Spectra, RefArray and DataArray into that record.
' CopyToSpectraArrays and CopyToDarkArrays unpack it again: CopyToDarkArrays fills DataArray rows
' 9 and 8, and CopyToSpectraArrays subtracts those rows when dark correction is on. The update and
' reset methods also decode battery, temperature and four auxiliary readings from fixed bytes, and
' write every field straight into the matching cells of gMainForm.dgScanBuffers.
Namespace UsDcCfv1_6
Public Class ScansData
    ''' <summary>
    ''' Holds boxed ScanObject values; a value's list index equals its buffer ID, and LoadData adds
    ''' table rows in the same order.
    ''' </summary>
    Private myScansArrayList As ArrayList
    Private mydsetScans As DataSet 'a dataset will contain all of the dataTables
    Private mydtblScans As DataTable 'a dataTable contains the rows & colms for 1 table (not multi tables, for any ...set)

    Sub New()
        ' Everything is built here, so GetScansAL and GetScansDT return usable data as soon as the
        ' object exists.
        Me.LoadData()
    End Sub
    ''' <summary>
    ''' Returns the live list, not a copy, so any change a caller makes is seen by every other
    ''' holder of this ScansData.
    ''' </summary>
    Friend Function GetScansAL() As ArrayList
        Return Me.myScansArrayList
    End Function


    ''' <summary>
    ''' Looks the table up by the name "Scans". This is the same table LoadData created, and the
    ''' same name AddCustomDataTableStyle maps its grid style to.
    ''' </summary>
    Friend Function GetScansDT() As DataTable
        Return Me.mydsetScans.Tables("Scans")
    End Function
    ''' <summary>
    ''' A value type: copies get their own fields but share one m_RawBytes array. The parameterless
    ''' New leaves m_RawBytes as Nothing, so Reset and the Update and Copy methods need an instance
    ''' made by the full constructor.
    ''' </summary>
    Friend Structure ScanObject
        ' The spectra slots of the indices, the same as gkRatioSPCNum ... gkAverageSPCNum.
        Public Enum eIndex
            eRatio = gkRatioSPCNum
            eNormDiff = gkNormDiffSPCNum
            eExperimental = gkExperimentalSPCNum
            eDerivativeKin = gkDerivativeSPCNum
            eIntegralKin = gkIntegralSPCNum
            eAverage = gkAverageSPCNum
        End Enum

        Private m_strIdent As String
        Private m_strFileName As String 'saved filename
        Private m_Date As String 'Globals.Spectra(i).m_Date
        Private m_IT As Short '0-1000 per 0.1 ms
        Private m_SPA As Short 'num spectra averaged
        Private m_strFunction As String
        Private m_Battery As Single 'char 1038 - 1039, 2 bytes
        Private m_Temperature As Single 'char 1048 - 1049, 2 bytes
        Private m_Aux1 As Single 'char 1040 - 1041, 2 bytes
        Private m_Aux2 As Single 'char 1042 - 1043, 2 bytes
        Private m_Aux3 As Single 'char 1044 - 1045, 2 bytes
        Private m_Aux4 As Single 'char 1046 - 1047, 2 bytes

        Private m_strLat As String 'char 1051, byte 8
        Friend Property mypLat() As String
            Get
                Return Me.m_strLat

            End Get
            Set(ByVal Value As String)

                Me.m_strLat = Value
            End Set
        End Property
        Private m_strLon As String 'char 1052, byte 8
        Friend Property mypLon() As String
            Get
                Return Me.m_strLon

            End Get
            Set(ByVal Value As String)

                Me.m_strLon = Value
            End Set
        End Property
        Private m_strAlt As String 'char 1053, 16-bit unsigned integer (meters above/below mean sea level)
        Friend Property mypAlt() As String
            Get
                Return Me.m_strAlt

            End Get
            Set(ByVal Value As String)

                Me.m_strAlt = Value
            End Set
        End Property

        Private m_strGpsDT As String 'char 1054, 2 bytes for DateTime
        Friend Property mypGpsDT() As String
            Get
                Return Me.m_strGpsDT

            End Get
            Set(ByVal Value As String)

                Me.m_strGpsDT = Value
            End Set
        End Property
        ''' <summary>
        ''' After the constructor this holds 1061 bytes (0 to 1060). The pack and unpack loops use
        ''' bytes 0 to 1055, and the housekeeping readings are taken from bytes 1038 to 1049.
        ''' </summary>
        Public m_RawBytes() As Byte

        Friend Property mypIdent() As String
            Get
                Return Me.m_strIdent

            End Get
            Set(ByVal Value As String)

                Me.m_strIdent = Value
            End Set
        End Property

        Friend Property mypFileName() As String
            Get
                Return Me.m_strFileName

            End Get
            Set(ByVal Value As String)

                Me.m_strFileName = Value
            End Set
        End Property
        Friend Property mypDate() As String
            Get
                Return Me.m_Date

            End Get
            Set(ByVal Value As String)

                Me.m_Date = Value
            End Set
        End Property
        Friend Property mypFunction() As String
            Get
                Return Me.m_strFunction

            End Get
            Set(ByVal Value As String)

                Me.m_strFunction = Value
            End Set
        End Property
        ''' <summary>
        ''' Text is only the transport here: the getter returns the stored tenths count, for example
        ''' "125". The setter stores CShort(Value) unscaled and throws on text that CShort cannot
        ''' convert; the Single properties below behave the same way with CSng.
        ''' </summary>
        Friend Property mypIT() As String
            Get
                Return Me.m_IT.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_IT = CShort(Value)

            End Set
        End Property
        Friend Property mypSPA() As String
            Get
                Return Me.m_SPA.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_SPA = CShort(Value)

            End Set
        End Property
        Friend Property mypBattery() As String
            Get
                Return Me.m_Battery.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Battery = CSng(Value)

            End Set
        End Property
        Friend Property mypTemperature() As String
            Get
                Return Me.m_Temperature.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Temperature = CSng(Value)

            End Set
        End Property
        Friend Property mypAux1() As String
            Get
                Return Me.m_Aux1.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Aux1 = CSng(Value)

            End Set
        End Property
        Friend Property mypAux2() As String
            Get
                Return Me.m_Aux2.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Aux2 = CSng(Value)

            End Set
        End Property
        Friend Property mypAux3() As String
            Get
                Return Me.m_Aux3.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Aux3 = CSng(Value)

            End Set
        End Property
        Friend Property mypAux4() As String
            Get
                Return Me.m_Aux4.ToString

            End Get
            Set(ByVal Value As String)

                Me.m_Aux4 = CSng(Value)

            End Set
        End Property

        ''' <summary>
        ''' All twelve values are stored as given, the GPS strings start empty, and ReDim (1060)
        ''' allocates the raw record, so the record exists from construction onward.
        ''' </summary>
        Public Sub New(ByVal astrIdent As String, ByVal astrFunction As String, _
            ByVal aDate As String, ByVal astrFileName As String, ByVal aIT As Short, ByVal aSPA As Short, _
            ByVal aBattery As Single, ByVal aTemperature As Single, _
         ByVal aAux1 As Single, ByVal aAux2 As Single, ByVal aAux3 As Single, ByVal aAux4 As Single)
            Me.m_strIdent = astrIdent
            Me.m_strFunction = astrFunction
            Me.m_Date = aDate
            Me.m_strFileName = astrFileName
            m_IT = aIT
            Me.m_SPA = aSPA

            Me.m_Battery = aBattery
            Me.m_Temperature = aTemperature
            Me.m_Aux1 = aAux1
            Me.m_Aux2 = aAux2
            Me.m_Aux3 = aAux3
            Me.m_Aux4 = aAux4

            m_strLat = ""
            m_strLon = ""
            m_strAlt = ""
            m_strGpsDT = ""

            ReDim Me.m_RawBytes(1060)
        End Sub
        ''' <summary>
        ''' Returns a buffer to an empty state but keeps its ID, its GPS strings and any function
        ''' other than "RCF", which becomes "Data". It then rewrites grid row aRow so the display
        ''' matches.
        ''' </summary>
        Sub Reset(ByVal aRow As Integer)
            If m_strFunction = "RCF" Then
                m_strFunction = "Data"
            End If
            Me.m_Date = Nothing
            Me.m_strFileName = Nothing
            m_IT = 0
            m_SPA = 0
            m_Battery = 0
            m_Temperature = 0
            m_Aux1 = 0
            m_Aux2 = 0
            m_Aux3 = 0
            m_Aux4 = 0

            ' Throws if m_RawBytes is Nothing, which happens for an instance made with the
            ' parameterless New.
            Array.Clear(m_RawBytes, 0, m_RawBytes.Length)

            ' Grid column indices follow the DataTable column order from LoadData: 0 ID, 1
            ' function, 2 graphed, 3 date, 4 file name, 5 I.T., 6 SPA, 7 battery, 8 temperature, 9
            ' to 12 Aux1 to Aux4.
            gMainForm.dgScanBuffers.Item(aRow, 2) = "No"  'graphed
            gMainForm.dgScanBuffers.Item(aRow, 3) = m_Date
            gMainForm.dgScanBuffers.Item(aRow, 4) = m_strFileName
            gMainForm.dgScanBuffers.Item(aRow, 5) = m_IT
            gMainForm.dgScanBuffers.Item(aRow, 6) = m_SPA
            gMainForm.dgScanBuffers.Item(aRow, 7) = m_Battery
            gMainForm.dgScanBuffers.Item(aRow, 8) = m_Temperature
            gMainForm.dgScanBuffers.Item(aRow, 9) = m_Aux1
            gMainForm.dgScanBuffers.Item(aRow, 10) = m_Aux2
            gMainForm.dgScanBuffers.Item(aRow, 11) = m_Aux3
            gMainForm.dgScanBuffers.Item(aRow, 12) = m_Aux4

        End Sub
        ''' <summary>
        ''' Takes GPS text from the global gstr values and date, I.T. and SPA from the arguments. It
        ''' then decodes the other readings from m_RawBytes, so the record must already hold the new
        ''' scan before this is called.
        ''' </summary>
        Public Sub UpdateFromBuffer(ByVal aScanBufferID As Short, ByVal aDate As String, ByVal aIT As Short, ByVal aSPA As Short)
            Me.mypLat = gstrLat
            Me.mypLon = gstrLon
            Me.mypAlt = gstrAlt
            Me.mypGpsDT = gstrGpsDT

            Me.m_Date = aDate

            gMainForm.dgScanBuffers.Item(aScanBufferID, 3) = m_Date

            m_IT = aIT
            ' m_IT counts tenths of a millisecond; for example, 125 is shown as 12.5.
            gMainForm.dgScanBuffers.Item(aScanBufferID, 5) = m_IT / 10

            m_SPA = aSPA
            gMainForm.dgScanBuffers.Item(aScanBufferID, 6) = m_SPA

            ' Bytes are high byte first and widen to Integer, so there is no Byte overflow.
            ' Example: bytes 1 and 0 give 256, and 256 × 0.00975 = 2.496, which is shown as "2.5".
            m_Battery = (CInt(m_RawBytes(1038) * 256 + m_RawBytes(1039)) * 0.00975)
            m_Aux1 = m_RawBytes(1040) * 256 + m_RawBytes(1041)
            m_Aux2 = m_RawBytes(1042) * 256 + m_RawBytes(1043)
            m_Aux3 = m_RawBytes(1044) * 256 + m_RawBytes(1045)
            m_Aux4 = m_RawBytes(1046) * 256 + m_RawBytes(1047)
            ' Example: bytes 0 and 100 give 100, and 100 × 0.244 = 24.4.
            m_Temperature = (CInt(m_RawBytes(1048) * 256 + m_RawBytes(1049)) * 0.244)
            ' If formatting fails, both cells show 0 and the stored Single values are kept.
            Try
                gMainForm.dgScanBuffers.Item(aScanBufferID, 7) = Format(m_Battery, "#.#")
                gMainForm.dgScanBuffers.Item(aScanBufferID, 8) = Format(m_Temperature, "#.#")
            Catch ex As Exception
                gMainForm.dgScanBuffers.Item(aScanBufferID, 7) = 0
                gMainForm.dgScanBuffers.Item(aScanBufferID, 8) = 0
            End Try
            gMainForm.dgScanBuffers.Item(aScanBufferID, 9) = m_Aux1
            gMainForm.dgScanBuffers.Item(aScanBufferID, 10) = m_Aux2
            gMainForm.dgScanBuffers.Item(aScanBufferID, 11) = m_Aux3
            gMainForm.dgScanBuffers.Item(aScanBufferID, 12) = m_Aux4

        End Sub

        ''' <summary>
        ''' Rebuilds this buffer from spectrum slot aSPC. It copies the header fields, then packs
        ''' RefArray into the first half of the record and DataArray into the second half, then
        ''' decodes housekeeping from the result and writes all of it to grid row aBufferID.
        ''' </summary>
        Public Sub UpdateFromSpectraArray(ByVal aBufferID As Short, ByVal aSPC As Short)

            Dim i As Integer
            Dim negdata As Boolean = False
            m_strIdent = aBufferID.ToString

            gMainForm.dgScanBuffers.Item(aBufferID, 0) = m_strIdent

            Me.m_Date = Spectra(aSPC).m_Date
            gMainForm.dgScanBuffers.Item(aBufferID, 3) = Me.m_Date
            Me.m_strFileName = Spectra(aSPC).FileName

            gMainForm.dgScanBuffers.Item(aBufferID, 4) = IO.Path.GetFileName(Me.m_strFileName)

            ' Example: an IntegrationTime of 12.5 is stored as 125. The CShort sits outside the
            ' Try, so a value whose tenths exceed 32767 throws to the caller.
            Me.m_IT = CShort(Spectra(aSPC).IntegrationTime * 10)
            gMainForm.dgScanBuffers.Item(aBufferID, 5) = Spectra(aSPC).IntegrationTime 'convert to 0.1 ms

            Me.m_SPA = Spectra(aSPC).m_SPA
            gMainForm.dgScanBuffers.Item(aBufferID, 6) = m_SPA

            Try

                ' Only 256-point spectra are packed; any other size leaves an all-zero record, so
                ' every decoded reading below comes out 0.
                If Spectra(aSPC).NumPoints <> 256 Then
                    Array.Clear(Me.m_RawBytes, 0, Me.m_RawBytes.Length)
                Else

                    i = 0 'count index
                    For j As Integer = 0 To 526 Step 2 'index thru the byte array
                        ' Across j from 0 to 526 this is true for j = 64, 130, …, 526 (eight
                        ' words), so 256 of the 264 words carry values, 32 per block.
                        If j > 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's
                            m_RawBytes(j) = 0
                            m_RawBytes(j + 1) = 0
                        Else
                            If RefArray(aSPC, i) < 0 Then
                                m_RawBytes(j) = 0
                                m_RawBytes(j + 1) = 0
                                negdata = True
                            Else
                                ' Example: 1000 gives high byte 3 and low byte 232. A value of
                                ' 65536 or more makes the high part exceed a Byte, and the
                                ' exception goes to the Catch below.
                                m_RawBytes(j) = CInt(RefArray(aSPC, i)) \ 256
                                m_RawBytes(j + 1) = CInt(RefArray(aSPC, i)) Mod 256
                            End If
                            i += 1
                        End If
                    Next
                    i = 0
                    ' The second half starts at 528, which is 8 × 66. The same test therefore hits
                    ' j = 592, 658, …, 1054, and i restarts at 0 for DataArray.
                    For j As Integer = 528 To 1054 Step 2 'index thru the byte array
                        If j > 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's
                            m_RawBytes(j) = 0
                            m_RawBytes(j + 1) = 0
                        Else
                            If DataArray(aSPC, i) < 0 Then
                                m_RawBytes(j) = 0
                                m_RawBytes(j + 1) = 0
                                negdata = True
                            Else
                                m_RawBytes(j) = CInt(DataArray(aSPC, i)) \ 256
                                m_RawBytes(j + 1) = CInt(DataArray(aSPC, i)) Mod 256
                            End If
                            i += 1
                        End If
                    Next
                End If
                ' Shown at most once per call, however many values were negative.
                If negdata Then
                    MsgBox("Warning: negative data values re-assigned to zero.", MsgBoxStyle.Information, "UniSpec")
                End If
            Catch ex As Exception
                Array.Clear(Me.m_RawBytes, 0, Me.m_RawBytes.Length)
                DebugLogWriteLine("UpdateFromSpectrArray: bin#=" & i & " err= " & ex.ToString, ETrace.eBreif)
            End Try

            ' These bytes are read as they stand after the packing above, which writes up to byte
            ' 1055. If the record was cleared, every reading is 0.
            m_Battery = (CInt(m_RawBytes(1038) * 256 + m_RawBytes(1039)) * 0.00975)
            m_Aux1 = m_RawBytes(1040) * 256 + m_RawBytes(1041)
            m_Aux2 = m_RawBytes(1042) * 256 + m_RawBytes(1043)
            m_Aux3 = m_RawBytes(1044) * 256 + m_RawBytes(1045)
            m_Aux4 = m_RawBytes(1046) * 256 + m_RawBytes(1047)
            m_Temperature = (CInt(m_RawBytes(1048) * 256 + m_RawBytes(1049)) * 0.244)
            Try
                gMainForm.dgScanBuffers.Item(aBufferID, 7) = Format(m_Battery, "#.#")
                gMainForm.dgScanBuffers.Item(aBufferID, 8) = Format(m_Temperature, "#.#")
            Catch ex As Exception
                gMainForm.dgScanBuffers.Item(aBufferID, 7) = 0.0
                gMainForm.dgScanBuffers.Item(aBufferID, 8) = 0.0
                DebugLogWriteLine("Error converting batt or temperature: " & ex.ToString, ETrace.eBreif)
            End Try
            gMainForm.dgScanBuffers.Item(aBufferID, 9) = m_Aux1
            gMainForm.dgScanBuffers.Item(aBufferID, 10) = m_Aux2
            gMainForm.dgScanBuffers.Item(aBufferID, 11) = m_Aux3
            gMainForm.dgScanBuffers.Item(aBufferID, 12) = m_Aux4

        End Sub

        ''' <summary>
        ''' The reverse of UpdateFromSpectraArray: it fills slot aSPC of the global spectrum arrays
        ''' from this record, and when aAllowDC is set and gDarkCorrectionOn is nonzero it subtracts
        ''' the dark rows that CopyToDarkArrays left in DataArray rows 8 and 9.
        ''' </summary>
        Sub CopyToSpectraArrays(ByVal aSPC As Integer, ByVal aAllowDC As Boolean)
            Dim x As Integer
            ' Copies 257 wavelengths (0 to 256), while NumPoints is 256 and MaxX is taken from
            ' index 255.
            For x = 0 To 256
                WaveArray(aSPC, x) = gChAWaves(x)
            Next
            Spectra(aSPC).FileName = Me.m_strFileName
            Spectra(aSPC).m_Date = Me.m_Date

            Spectra(aSPC).MinX = WaveArray(aSPC, 0)
            Spectra(aSPC).MaxX = WaveArray(aSPC, 255)
            Spectra(aSPC).NumPoints = 256
            ' Example: a stored m_IT of 125 becomes 12.5.
            Spectra(aSPC).IntegrationTime = m_IT / 10
            Spectra(aSPC).m_SPA = m_SPA

            Dim i As Integer = 0
            For j As Integer = 0 To 526 Step 2 'index thru the byte array
                If j <> 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's

                Else
                    ' The reference goes through DataArray row 10 first, so dark correction can
                    ' subtract row 9 there before RefArray is overwritten with the corrected
                    ' values.
                    DataArray(10, i) = m_RawBytes(j) * 256 + m_RawBytes(j + 1)
                    RefArray(aSPC, i) = DataArray(10, i)
                    i += 1
                End If
            Next
            i = 0
            For j As Integer = 528 To 1054 Step 2 'index thru the byte array
                If j <> 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's

                Else
                    DataArray(aSPC, i) = m_RawBytes(j) * 256 + m_RawBytes(j + 1)
                    i += 1
                End If
            Next
            ' Both rows being subtracted hold whatever the last CopyToDarkArrays call left, so the
            ' dark scan must be unpacked first for this to subtract the right dark spectrum.
            If (gDarkCorrectionOn <> 0) And aAllowDC Then

                ' The bound is NumPoints − 9 = 247, so data points 248 to 255 keep their raw
                ' values. Negative results are clamped to 0.
                For i = 0 To Spectra(aSPC).NumPoints - 1 - 8
                    DataArray(aSPC, i) = DataArray(aSPC, i) - DataArray(8, i)
                    If DataArray(aSPC, i) < 0 Then DataArray(aSPC, i) = 0
                Next
                For i = 0 To Spectra(aSPC).NumPoints - 1
                    DataArray(10, i) = DataArray(10, i) - DataArray(9, i)
                    If DataArray(10, i) < 0 Then DataArray(10, i) = 0
                    RefArray(aSPC, i) = DataArray(10, i)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Unpacks the reference half into DataArray row 9 and the data half into row 8, skipping
        ''' the padding words the same way CopyToSpectraArrays does.
        ''' </summary>
        Sub CopyToDarkArrays()
            Dim i As Integer = 0
            For j As Integer = 0 To 526 Step 2 'index thru the byte array
                If j <> 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's

                Else
                    DataArray(9, i) = m_RawBytes(j) * 256 + m_RawBytes(j + 1)
                    i += 1
                End If
            Next
            i = 0
            For j As Integer = 528 To 1054 Step 2 'index thru the byte array
                If j <> 0 And (j + 2) Mod 66 = 0 Then 'at boundary so insert 2 0's

                Else
                    DataArray(8, i) = m_RawBytes(j) * 256 + m_RawBytes(j + 1)
                    i += 1
                End If
            Next
        End Sub
    End Structure

    ''' <summary>
    ''' Builds a DataGrid table style whose MappingName and column MappingNames must match the table
    ''' and column names made in LoadData; otherwise the grid ignores the style or the column.
    ''' Adding a second style with the same mapping name to the same grid throws ArgumentException.
    ''' </summary>
    Public Sub AddCustomDataTableStyle(ByVal dgridTarget As DataGrid)
        Dim mydgtsScans As New DataGridTableStyle
        mydgtsScans.MappingName = "Scans"

        Dim tcId As New DataGridTextBoxColumn
        With tcId
            .MappingName = "mypIdent"
            .HeaderText = "ID"
            .Width = 25
        End With
        mydgtsScans.GridColumnStyles.Add(tcId)

        Dim tcFunc As New DataGridTextBoxColumn
        With tcFunc
            .MappingName = "mypFunction"
            .HeaderText = "Func."
            .Width = 40
            ' NullText is what a null cell displays, so a row without a function shows "Data" and
            ' one without a graphed value shows "No".
            .NullText = "Data"
        End With
        mydgtsScans.GridColumnStyles.Add(tcFunc)

        Dim tcGraphed As New DataGridTextBoxColumn
        With tcGraphed
            .MappingName = "graphed"
            .HeaderText = "Graph"
            .Width = 37
            .NullText = "No"
        End With
        mydgtsScans.GridColumnStyles.Add(tcGraphed)

        Dim tcDate As New DataGridTextBoxColumn
        With tcDate
            .MappingName = "mypDate"
            .HeaderText = "Timestamp"
            .Width = 110
            .NullText = "----------------"
        End With
        mydgtsScans.GridColumnStyles.Add(tcDate)

        Dim tcFileName As New DataGridTextBoxColumn
        With tcFileName
            .MappingName = "mypFileName"
            .HeaderText = "File Name"
            .Width = 100
            .NullText = "-----------------"
        End With
        mydgtsScans.GridColumnStyles.Add(tcFileName)

        Dim tcIT As New DataGridTextBoxColumn
        With tcIT
            .MappingName = "mypIT"
            .HeaderText = "I.T."
            .Width = 30
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcIT)

        Dim tcSPA As New DataGridTextBoxColumn
        With tcSPA
            .MappingName = "mypSPA"
            .HeaderText = "SPA"
            .Width = 30
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcSPA)

        Dim tcBatt As New DataGridTextBoxColumn
        With tcBatt
            .MappingName = "mypBattery"
            .HeaderText = "Batt"
            .Width = 32
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcBatt)

        Dim tcTemp As New DataGridTextBoxColumn
        With tcTemp
            .MappingName = "mypTemperature"
            .HeaderText = "Tp C"
            .Width = 44
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcTemp)

        Dim tcAux1 As New DataGridTextBoxColumn
        With tcAux1
            .MappingName = "mypAux1"
            .HeaderText = "A1"
            .Width = 23
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcAux1)

        Dim tcAux2 As New DataGridTextBoxColumn
        With tcAux2
            .MappingName = "mypAux2"
            .HeaderText = "A2"
            .Width = 23
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcAux2)

        Dim tcAux3 As New DataGridTextBoxColumn
        With tcAux3
            .MappingName = "mypAux3"
            .HeaderText = "A3"
            .Width = 23
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcAux3)

        Dim tcAux4 As New DataGridTextBoxColumn
        With tcAux4
            .MappingName = "mypAux4"
            .HeaderText = "A4"
            .Width = 23
            .NullText = ""
        End With
        mydgtsScans.GridColumnStyles.Add(tcAux4)

        ' The style takes effect once the grid is bound to the "Scans" table.
        dgridTarget.TableStyles.Add(mydgtsScans)

    End Sub

    ''' <summary>
    ''' Fills the list with slot 0 ("Dark") and slots 1 to 1000 ("Data"), all with zero readings. It
    ''' then builds the 13-column table and adds one row per list entry, in list order, so row index
    ''' equals buffer ID.
    ''' </summary>
    Private Sub LoadData() 'Now the data doesn't have to be loaded from a file each time a Spectrum is instantiated
        Dim mycolColumn As DataColumn
        myScansArrayList = New ArrayList
        myScansArrayList.Add(New ScanObject("0", "Dark", Nothing, Nothing, 0, 0, 0, 0, 0, 0, 0, 0))

        gCurrentRcfID = -1

        Dim i As Integer
        ' If allocation fails part way, the message gives the index reached, the list stays
        ' shorter, and the table below gets only the buffers that were made.
        Try
            For i = 1 To 1000
                Dim anObj As New ScanObject(i.ToString, "Data", Nothing, Nothing, 0, 0, 0, 0, 0, 0, 0, 0)
                myScansArrayList.Add(anObj)

            Next
        Catch ex As Exception
            MsgBox("Error allocating scan buffer " & i & " Excp=" & ex.ToString)
        End Try

        mydsetScans = New DataSet("Scans")
        mydtblScans = New DataTable("Scans")
        mycolColumn = New DataColumn("mypIdent", GetType(String))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypFunction", GetType(String))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("graphed", GetType(String))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypDate", GetType(String))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypFileName", GetType(String))
        mydtblScans.Columns.Add(mycolColumn)

        ' I.T. and SPA are Short columns while the properties return text; Rows.Add converts
        ' values such as "0" to the column type.
        mycolColumn = New DataColumn("mypIT", GetType(Short))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypSPA", GetType(Short))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypBattery", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypTemperature", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypAux1", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypAux2", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypAux3", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)

        mycolColumn = New DataColumn("mypAux4", GetType(Single))
        mydtblScans.Columns.Add(mycolColumn)


        mydsetScans.Tables.Add(mydtblScans)
        ' This instance is only a loop variable; each pass unboxes a copy of the next list entry
        ' into it.
        Dim mySObj As New ScanObject
        For Each mySObj In Me.myScansArrayList
            ' Array order must match the column order above. The graphed column always starts as
            ' "No".
            mydtblScans.Rows.Add(New Object() {mySObj.mypIdent, mySObj.mypFunction, "No", mySObj.mypDate, mySObj.mypFileName, mySObj.mypIT, _
                mySObj.mypSPA, mySObj.mypBattery, mySObj.mypTemperature, _
                mySObj.mypAux1, mySObj.mypAux2, mySObj.mypAux3, mySObj.mypAux4})
        Next

    End Sub


End Class 'Scans
End Namespace
