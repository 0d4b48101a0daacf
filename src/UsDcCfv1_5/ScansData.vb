Option Strict Off
Option Explicit On

Imports OpenNETCF.Threading
Imports OpenNETCF.IO
Imports System.Diagnostics

Namespace UsDcCfv1_5
Public Class ScansData
    '**----- CLASS: ScanObject
    '**----- type-blob for ArrayList of acquisitions
    '**----- includes accessor functions for ArrayList items
    '**----- RawBytes buffer included in each element
    Friend Structure ScanObject
        ''' <summary>
        ''' Each acquisition slot is a value type, but copies of it share one m_RawBytes array
        ''' because arrays are reference types. Writing a property on a copy does not change the
        ''' ArrayList entry, while writing its bytes does.
        ''' </summary>
        Private m_strIdent As String
        Private m_strFileName As String
        Private m_Date As String
        Private m_IT As Short
        Private m_SPA As Short
        Private m_strFunction As String
        Private m_Battery As Single
        Private m_Temperature As Single
        Private m_Aux1 As Single
        Private m_Aux2 As Single
        Private m_Aux3 As Single
        Private m_Aux4 As Single
        Public m_RawBytes() As Byte

        Friend Property mypIdent() As String
            Get
                Return m_strIdent
            End Get
            Set(ByVal value As String)
                m_strIdent = value
            End Set
        End Property
        Friend Property mypFileName() As String
            Get
                Return m_strFileName
            End Get
            Set(ByVal value As String)
                m_strFileName = value
            End Set
        End Property
        Friend Property mypDate() As String
            Get
                Return m_Date
            End Get
            Set(ByVal value As String)
                m_Date = value
            End Set
        End Property
        Friend Property mypFunction() As String
            Get
                Return m_strFunction
            End Get
            Set(ByVal value As String)
                m_strFunction = value
            End Set
        End Property
        ''' <summary>
        ''' The integration time is held as tenths in a Short, so the string setter throws on
        ''' non-numeric text and on values outside the Short range.
        ''' </summary>
        Friend Property mypIT() As String
            Get
                Return CStr(m_IT)
            End Get
            Set(ByVal Value As String)
                m_IT = CShort(Value)
            End Set
        End Property
        Friend Property mypSPA() As String
            Get
                Return CStr(m_SPA)
            End Get
            Set(ByVal Value As String)
                m_SPA = CShort(Value)
            End Set
        End Property
        Friend Property mypBattery() As String
            Get
                Return CStr(m_Battery)
            End Get
            Set(ByVal Value As String)
                m_Battery = CSng(Value)
            End Set
        End Property
        Friend Property mypTemperature() As String
            Get
                Return CStr(m_Temperature)
            End Get
            Set(ByVal Value As String)
                m_Temperature = CSng(Value)
            End Set
        End Property
        Friend Property mypAux1() As String
            Get
                Return CStr(m_Aux1)
            End Get
            Set(ByVal Value As String)
                m_Aux1 = CSng(Value)
            End Set
        End Property
        Friend Property mypAux2() As String
            Get
                Return CStr(m_Aux2)
            End Get
            Set(ByVal Value As String)
                m_Aux2 = CSng(Value)
            End Set
        End Property
        Friend Property mypAux3() As String
            Get
                Return CStr(m_Aux3)
            End Get
            Set(ByVal Value As String)
                m_Aux3 = CSng(Value)
            End Set
        End Property
        Friend Property mypAux4() As String
            Get
                Return CStr(m_Aux4)
            End Get
            Set(ByVal Value As String)
                m_Aux4 = CSng(Value)
            End Set
        End Property

        '**----- Constructor
        Public Sub New(ByVal astrIdent As String, ByVal astrFunction As String, ByVal aDate As String, ByVal astrFileName As String, ByVal aIT As Short, ByVal aSPA As Short, ByVal aBattery As Single, ByVal aTemperature As Single, ByVal aAux1 As Single, ByVal aAux2 As Single, ByVal aAux3 As Single, ByVal aAux4 As Single)
            m_strIdent = astrIdent
            m_strFunction = astrFunction
            m_Date = aDate
            m_strFileName = astrFileName
            m_IT = aIT
            m_SPA = aSPA
            m_Battery = aBattery
            m_Temperature = aTemperature
            m_Aux1 = aAux1
            m_Aux2 = aAux2
            m_Aux3 = aAux3
            m_Aux4 = aAux4

            ' 1061 bytes, indices 0 to 1060. The two 528-byte halves fill 0 to 1055, and the
            ' battery, aux and temperature words are read from 1038 to 1049.
            ReDim m_RawBytes(1060)
        End Sub

        '**----- Method: Reset
        Public Sub Reset(ByVal aRow As Integer)
            ' Clears one slot and its grid row. An "RCF" slot drops back to "Data", other
            ' functions such as "Dark" are kept, and the ident in column 0 is left untouched.
            If (m_strFunction = "RCF") Then m_strFunction = "Data"
            m_Date = Nothing
            m_strFileName = Nothing
            m_IT = 0
            m_SPA = 0
            m_Battery = 0
            m_Temperature = 0
            m_Aux1 = 0
            m_Aux2 = 0
            m_Aux3 = 0
            m_Aux4 = 0
            System.Array.Clear(m_RawBytes, 0, m_RawBytes.Length)

            ' Grid columns are fixed by position: 2 graphed, 3 date, 4 file name, 5 I.T., 6 SPA, 7
            ' battery, 8 temperature, and 9 to 12 aux.
            gMainForm.dgScanBuffers.Item(aRow, 2) = "No" 'graphed
            gMainForm.dgScanBuffers.Item(aRow, 3) = m_Date 'date
            gMainForm.dgScanBuffers.Item(aRow, 4) = m_strFileName 'filename
            gMainForm.dgScanBuffers.Item(aRow, 5) = m_IT 'ITime
            gMainForm.dgScanBuffers.Item(aRow, 6) = m_SPA 'spectrum array index
            gMainForm.dgScanBuffers.Item(aRow, 7) = m_Battery 'batt
            gMainForm.dgScanBuffers.Item(aRow, 8) = m_Temperature 'Temperature
            gMainForm.dgScanBuffers.Item(aRow, 9) = m_Aux1 'A1
            gMainForm.dgScanBuffers.Item(aRow, 10) = m_Aux2 'A2
            gMainForm.dgScanBuffers.Item(aRow, 11) = m_Aux3 'A3
            gMainForm.dgScanBuffers.Item(aRow, 12) = m_Aux4 'A4
        End Sub

        '**----- Method: UpdateFromBuffer
        Public Sub UpdateFromBuffer(ByVal aScanBufferID As Short, _
                                    ByVal aDate As String, _
                                    ByVal aIT As Short, _
                                    ByVal aSPA As Short)

            ' Expects m_RawBytes to be filled already, because the battery, aux and temperature
            ' values are derived from it below.
            m_Date = aDate
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 3) = m_Date 'date

            m_IT = aIT
            ' m_IT holds tenths, so a stored 125 shows as 12.5.
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 5) = m_IT / 10 'ITime (convert back to float)

            m_SPA = aSPA
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 6) = m_SPA 'spectrum array index

            '**----- calculations from m_RawBytes buf
            m_Battery = ((m_RawBytes(1038) * 256) + m_RawBytes(1039)) * 0.00975 'Battery voltage
            ' Each reading is a big-endian word (hi*256 + lo). Bytes 0x01,0x00 give 256, which is
            ' 2.496 as battery (*0.00975) and 62.464 as temperature (*0.244). Aux words are shown
            ' unscaled.
            m_Aux1 = ((m_RawBytes(1040) * 256) + m_RawBytes(1041)) 'Aux1 voltage
            m_Aux2 = ((m_RawBytes(1042) * 256) + m_RawBytes(1043)) 'Aux2 voltage
            m_Aux3 = ((m_RawBytes(1044) * 256) + m_RawBytes(1045)) 'Aux3 voltage
            m_Aux4 = ((m_RawBytes(1046) * 256) + m_RawBytes(1047)) 'Aux4 voltage
            m_Temperature = ((m_RawBytes(1048) * 256) + m_RawBytes(1049)) * 0.244 'Temperature
            ' If formatting fails, the row shows 0 instead of leaving the previous reading.
            Try
                gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 7) = Format(m_Battery, "#.#") 'batt
                gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 8) = Format(m_Temperature, "#.#") 'Temperature
            Catch ex As Exception
                gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 7) = 0
                gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 8) = 0
            End Try
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 9) = m_Aux1 'A1
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 10) = m_Aux2 'A2
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 11) = m_Aux3 'A3
            gMainForm.dgScanBuffers.Item(CInt(aScanBufferID), 12) = m_Aux4 'A4

        End Sub

        '**----- Method: UpdateFromSpectraArray
        Public Sub UpdateFromSpectraArray(ByVal aBufferID As Short, ByVal aSPC As Short)
            ' Packs spectrum aSPC into this slot's raw layout, the reverse of CopyToSpectraArrays.
            ' Grid row and ident both become aBufferID.
            Dim i0 As Integer, i As Integer, SomeNegatives As Boolean = False

            '**----- copy binary OASIS-SPC program data to scans buffer format
            m_strIdent = CStr(aBufferID) 'ident/dataset
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 0) = m_strIdent

            m_Date = Spectra(aSPC).m_Date 'date
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 3) = m_Date

            m_strFileName = Spectra(aSPC).FileName 'filename
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 4) = System.IO.Path.GetFileName(m_strFileName)

            ' Stored as tenths: 12.5 becomes 125. Anything above 3276.7 overflows the Short.
            m_IT = CShort(Spectra(aSPC).IntegrationTime * 10) 'ITime
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 5) = Spectra(aSPC).IntegrationTime '(has to be unmodified float value)

            m_SPA = Spectra(aSPC).m_SPA 'spectrum array index
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 6) = m_SPA

            ' Any conversion failure clears the whole buffer. The log then shows how many points
            ' had been packed.
            Try
                '**----- spectra can have different sizes
                If (Not Spectra(aSPC).NumPoints = 256) Then
                    ' Only 256-point spectra fit the raw layout. Any other size leaves an all-zero
                    ' buffer.
                    System.Array.Clear(m_RawBytes, 0, m_RawBytes.Length)
                Else
                    '**----- convert ref values to m_RawBytes format 
                    i0 = 0
                    ' Reference half, 264 byte pairs. Every 33rd pair (i+2 divisible by 66: 64,
                    ' 130 ... 526) is written as zero and consumes no point, so 8 pairs are
                    ' skipped and 256 points are packed.
                    For i = 0 To 526 Step 2
                        If (i > 0) And ((i + 2) Mod 66 = 0) Then
                            m_RawBytes(i) = 0
                            m_RawBytes(i + 1) = 0
                        Else
                            ' Negative values are stored as zero and trigger a single warning
                            ' after both halves are packed.
                            If (RefArray(aSPC, i0) < 0) Then
                                m_RawBytes(i) = 0
                                m_RawBytes(i + 1) = 0
                                SomeNegatives = True
                            Else
                                ' A value above 65535 makes CByte overflow, and the Catch below
                                ' then clears the buffer.
                                m_RawBytes(i) = CByte(CInt(RefArray(aSPC, i0)) \ 256) 'hi byte
                                m_RawBytes(i + 1) = CByte(CInt(RefArray(aSPC, i0)) Mod 256) 'lo byte
                            End If
                            i0 += 1
                        End If
                    Next

                    '**----- convert data values to m_RawBytes format
                    i0 = 0
                    ' Data half, same 33-pair framing as the reference half. Skipped pairs are
                    ' 592, 658 ... 1054.
                    For i = 528 To 1054 Step 2
                        If (i > 0) And ((i + 2) Mod 66 = 0) Then
                            m_RawBytes(i) = 0
                            m_RawBytes(i + 1) = 0
                        Else
                            If (DataArray(aSPC, i0) < 0) Then
                                m_RawBytes(i) = 0
                                m_RawBytes(i + 1) = 0
                                SomeNegatives = True
                            Else
                                m_RawBytes(i) = CByte(CInt(DataArray(aSPC, i0)) \ 256) 'hi byte
                                m_RawBytes(i + 1) = CByte(CInt(DataArray(aSPC, i0)) Mod 256)  'lo byte
                            End If
                            i0 += 1
                        End If
                    Next

                End If

                If SomeNegatives Then
                    MsgBox("Warning: negative data values re-assigned to zero.", MsgBoxStyle.Information, "UniSpec")
                End If

            Catch ex As Exception
                System.Array.Clear(m_RawBytes, 0, m_RawBytes.Length)
                DebugLogWriteLine("UpdateFromSpectrArray: bin#=" & CStr(i0) & " err= " & ex.ToString, ETrace.eBreif)
            End Try

            '**----- calculations from m_RawBytes buf
            m_Battery = ((m_RawBytes(1038) * 256) + m_RawBytes(1039)) * 0.00975 'Battery voltage
            ' Runs after packing, so these readings come from whatever now sits in bytes 1038 to
            ' 1049. When the buffer was cleared above, they are all zero.
            m_Aux1 = ((m_RawBytes(1040) * 256) + m_RawBytes(1041)) 'Aux1 voltage
            m_Aux2 = ((m_RawBytes(1042) * 256) + m_RawBytes(1043)) 'Aux2 voltage
            m_Aux3 = ((m_RawBytes(1044) * 256) + m_RawBytes(1045)) 'Aux3 voltage
            m_Aux4 = ((m_RawBytes(1046) * 256) + m_RawBytes(1047)) 'Aux4 voltage
            m_Temperature = ((m_RawBytes(1048) * 256) + m_RawBytes(1049)) * 0.244 'Temperature
            Try
                gMainForm.dgScanBuffers.Item(CInt(aBufferID), 7) = Format(m_Battery, "#.#") 'batt
                gMainForm.dgScanBuffers.Item(CInt(aBufferID), 8) = Format(m_Temperature, "#.#") 'Temperature
            Catch ex As Exception
                gMainForm.dgScanBuffers.Item(CInt(aBufferID), 7) = 0R
                gMainForm.dgScanBuffers.Item(CInt(aBufferID), 8) = 0R
                DebugLogWriteLine("Error converting batt or temperature: " & ex.ToString, ETrace.eBreif)
            End Try
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 9) = m_Aux1 'A1
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 10) = m_Aux2 'A2
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 11) = m_Aux3 'A3
            gMainForm.dgScanBuffers.Item(CInt(aBufferID), 12) = m_Aux4 'A4

        End Sub

        '**----- Method: CopyToSpectraArrays
        Public Sub CopyToSpectraArrays(ByVal aSPC As Integer, ByVal aAllowDC As Boolean)
            ' Unpacks this slot into row aSPC: the first half into RefArray and the second into
            ' DataArray. Row 10 of DataArray is used as scratch for the reference values.
            Dim i As Integer, i0 As Integer

            ' Copies 257 wavelengths (0 to 256), while only 256 points are used.
            For i = 0 To 256
                WaveArray(aSPC, i) = gChAWaves(i)
            Next

            '**----- needed later for full-function display
            Spectra(aSPC).FileName = m_strFileName
            Spectra(aSPC).m_Date = m_Date

            Spectra(aSPC).MinX = WaveArray(aSPC, 0)
            Spectra(aSPC).MaxX = WaveArray(aSPC, 255)
            Spectra(aSPC).NumPoints = 256
            ' Converts tenths back, so 125 becomes 12.5.
            Spectra(aSPC).IntegrationTime = CSng(m_IT / 10)
            Spectra(aSPC).m_SPA = m_SPA

            i0 = 0
            For i = 0 To 526 Step 2
                ' Skips the same framing pairs the packing loops zero, so i0 reaches 256.
                If (i <> 0) And ((i + 2) Mod 66 = 0) Then
                Else
                    DataArray(10, i0) = CInt((m_RawBytes(i) * 256) + m_RawBytes(i + 1))
                    RefArray(aSPC, i0) = DataArray(10, i0)
                    i0 += 1
                End If
            Next i
            '**----- copy RawBytes Data values to DataArray: 528-1054
            i0 = 0
            For i = 528 To 1054 Step 2
                If (i <> 0) And ((i + 2) Mod 66 = 0) Then
                Else
                    DataArray(aSPC, i0) = CInt((m_RawBytes(i) * 256) + m_RawBytes(i + 1))
                    i0 += 1
                End If
            Next

            '**----- process DC.
            If (gDarkCorrectionOn And aAllowDC) Then
                ' This loop stops eight points short of NumPoints, so the last eight data points
                ' keep their raw values.
                For i = 0 To Spectra(aSPC).NumPoints - 1 - 8
                    DataArray(aSPC, i) = DataArray(aSPC, i) - DataArray(8, i)
                    If (DataArray(aSPC, i) < 0) Then DataArray(aSPC, i) = 0
                Next
                For i = 0 To Spectra(aSPC).NumPoints - 1
                    DataArray(10, i) = DataArray(10, i) - DataArray(9, i)
                    If (DataArray(10, i) < 0) Then DataArray(10, i) = 0
                    RefArray(aSPC, i) = DataArray(10, i)
                Next
            End If
        End Sub

        '**----- Method: CopyToDarkArrays
        Public Sub CopyToDarkArrays()
            ' Unpacks the dark slot with the same 33-pair framing. The first half goes to
            ' DataArray row 9 and the second half to row 8, the rows CopyToSpectraArrays
            ' subtracts.
            Dim i As Integer, i0 As Integer

            '**----- copy RawBytes Dark values to DataArray: 0-526 -> Array(9,_) (Current)
            i0 = 0
            For i = 0 To 526 Step 2
                If (i <> 0) And ((i + 2) Mod 66 = 0) Then
                Else
                    DataArray(9, i0) = CInt((m_RawBytes(i) * 256) + m_RawBytes(i + 1))
                    i0 += 1
                End If
            Next i

            '**----- copy RawBytes Dark values to DataArray: 528-1054 -> Array(8,_) (Dark)
            i0 = 0
            For i = 528 To 1054 Step 2
                If (i <> 0) And ((i + 2) Mod 66 = 0) Then
                Else
                    DataArray(8, i0) = CInt((m_RawBytes(i) * 256) + m_RawBytes(i + 1))
                    i0 += 1
                End If
            Next

        End Sub
    End Structure


    '**----- used by FormMain and UsDcCfv1.m_ScanList (ArrayList)
    Dim myScansArrayList As System.Collections.ArrayList
    Private mydsetScans As System.Data.DataSet
    Private mydtblScans As System.Data.DataTable

    '----- the following are routines for creating the table of datarows
    '      with its own data/mysorure/view BUT ITS OWN detached columns --
    '----- (for the scanbuffers list)
    Sub New()
        MyBase.New()
        ' Builds the 1001 slots and their table before the grid can bind to them.
        Call LoadData()
    End Sub

    Friend Function GetScansAL() As System.Collections.ArrayList
        Return myScansArrayList
    End Function

    Friend Function GetScansDT() As System.Data.DataTable
        ' The returned table must be named "Scans" to match the table style's MappingName.
        Return mydsetScans.Tables("Scans")
    End Function

    Public Sub AddCustomDataTableStyle(ByVal dgridTarget As System.Windows.Forms.DataGrid)
        ' Create a new DataGridTableStyle and map it to our "Scans" dataset
        Dim ts1 As New System.Windows.Forms.DataGridTableStyle
        ' MappingName must equal the DataTable name "Scans", and each column MappingName must
        ' equal a DataColumn name, or the grid ignores the style.
        ts1.MappingName = "Scans"

        ' Create the "Ident" column style and add it to the table style
        Dim cs1 As DataGridTextBoxColumn
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypIdent"
            .HeaderText = "ID"
            .Width = 25
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Status" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypFunction"
            .HeaderText = "Func."
            .Width = 40
            ' A null function displays as "Data", the same as a blank acquisition slot.
            .NullText = "Data"
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Graphed" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "graphed"
            .HeaderText = "Graph"
            .Width = 37
            .NullText = "No"
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Timestamp" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypDate"
            .HeaderText = "Timestamp"
            .Width = 110
            .NullText = "----------------"
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "File Name" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypFileName"
            .HeaderText = "File Name"
            .Width = 100
            .NullText = "-----------------"
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Int Time" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypIT"
            .HeaderText = "I.T."
            .Width = 30
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "SPA" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypSPA"
            .HeaderText = "SPA"
            .Width = 30
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Battery" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypBattery"
            .HeaderText = "Batt"
            .Width = 32
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Temperature" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypTemperature"
            .HeaderText = "Tp C"
            .Width = 44
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Aux 1" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypAux1"
            .HeaderText = "A1"
            .Width = 23
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Aux 2" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypAux2"
            .HeaderText = "A2"
            .Width = 23
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Aux 3" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypAux3"
            .HeaderText = "A3"
            .Width = 23
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Create the "Aux 4" column style and add it to the table style
        cs1 = New DataGridTextBoxColumn
        With cs1
            .MappingName = "mypAux4"
            .HeaderText = "A4"
            .Width = 23
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(cs1)

        ' Add the DataGridTableStyle instance to the GridTableStylesCollection
        dgridTarget.TableStyles.Add(ts1)

    End Sub

    Private Sub LoadData()
        ' Index 0 is the dark slot and 1 to 1000 are acquisitions, so ArrayList index, ident and
        ' grid row number all match. This match is what the grid updates rely on.
        myScansArrayList = New System.Collections.ArrayList
        Dim colMyType As Type
        Dim dcolPrim As DataColumn
        Dim i As Integer
        Dim typBaseScanobject As ScanObject
        Dim typReadScanobject As ScanObject

        '----- MAIN CLASS: populate scans data into class arraylist(typBaseScanobject)
        '      (1000 blank scan buffers)
        '      (type-decls for ScanObject blob(s) so CurrencyManager's '
        '      PropertyDescriptorCollection auto works)
        With myScansArrayList
            .Add(New ScanObject(CStr(0), "Dark", Nothing, Nothing, CShort(0), CShort(0), CSng(0), CSng(0), CSng(0), _
                    CSng(0), CSng(0), CSng(0)))
        End With

        ' Set before any slot exists, so no RCF slot is selected at start.
        gCurrentRcfID = -1

        Try
            ' If allocation fails partway, the list keeps the slots built so far and the table
            ' below gets only that many rows.
            For i = 1 To 1000
                typReadScanobject = New ScanObject(CStr(i), "Data", Nothing, Nothing, CShort(0), CShort(0), CSng(0), _
                                            CSng(0), CSng(0), CSng(0), CSng(0), CSng(0))
                typBaseScanobject = typReadScanobject
                myScansArrayList.Add(typBaseScanobject)

            Next
        Catch ex As Exception
            MsgBox("Error allocating scan buffer " & CStr(i) & " Excp=" & ex.ToString)
        End Try

        '----- setup and add columns for daily scanner list datagrid -----

        '----- fill in data set(scans) and datatable(scans)
        mydsetScans = New DataSet("Scans")
        mydtblScans = New DataTable("Scans")

        ' Define an ident column
        colMyType = GetType(String)
        dcolPrim = New DataColumn("mypIdent", colMyType)
        mydtblScans.Columns.Add(dcolPrim)

        ' Define a function column
        dcolPrim = New DataColumn("mypFunction", GetType(String))
        mydtblScans.Columns.Add(dcolPrim)

        ' Define a graphed column
        dcolPrim = New DataColumn("graphed", GetType(String))
        mydtblScans.Columns.Add(dcolPrim)

        ' Define the Date column
        dcolPrim = New DataColumn("mypDate", GetType(String))
        mydtblScans.Columns.Add(dcolPrim)

        ' Define the FileName column
        dcolPrim = New DataColumn("mypFileName", GetType(String))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add an I.T. column
        dcolPrim = New DataColumn("mypIT", GetType(System.Int16))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add a spaIndex column
        dcolPrim = New DataColumn("mypSPA", GetType(System.Int16))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add a battery column
        dcolPrim = New DataColumn("mypBattery", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add a temperature column
        dcolPrim = New DataColumn("mypTemperature", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add an aux1 column
        dcolPrim = New DataColumn("mypAux1", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add an aux2 column
        dcolPrim = New DataColumn("mypAux2", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add an aux3 column
        dcolPrim = New DataColumn("mypAux3", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        ' Add an aux4 column
        dcolPrim = New DataColumn("mypAux4", GetType(System.Single))
        mydtblScans.Columns.Add(dcolPrim)

        '-------- finished adding columns to datatable

        ' Add the Table to the DataSet
        mydsetScans.Tables.Add(mydtblScans)

        '**----- populate scans data into datasource table rows
        For Each objScan As ScanObject In myScansArrayList
            ' Property values are strings. The DataTable converts them to the Int16 and Single
            ' column types, and "graphed" always starts as "No".
            mydtblScans.Rows.Add(objScan.mypIdent, objScan.mypFunction, "No", objScan.mypDate, _
                                 objScan.mypFileName, objScan.mypIT, objScan.mypSPA, _
                                 objScan.mypBattery, objScan.mypTemperature, objScan.mypAux1, _
                                 objScan.mypAux2, objScan.mypAux3, objScan.mypAux4)
        Next objScan

    End Sub
End Class
End Namespace
