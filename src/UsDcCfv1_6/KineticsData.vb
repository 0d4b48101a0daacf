' Builds an in-memory table named "Kinetics" with eleven text columns and a matching grid style
' for showing it in a Windows Forms DataGrid. The constructor runs DefineColumns, which creates
' the DataSet and its one table, so GetDT and myDTbl are usable as soon as an instance exists.
' AddCustomDataTableStyle builds the display layer separately. Its style and column mapping names
' must match the table and column names set in DefineColumns, or the grid will not apply them.
#Region "Imports"

Imports System.Windows
#End Region

Namespace UsDcCfv1_6
Public Class KineticsData


#Region "Class Member Declarations"

    ''' <summary>
    ''' Holds the single "Kinetics" table. GetDT finds that table here by name rather than returning
    ''' myDTbl directly.
    ''' </summary>
    Private myDSet As DataSet
    ''' <summary>
    ''' Refers to the same table object that DefineColumns adds to myDSet, so rows added through
    ''' this field are also seen through GetDT.
    ''' </summary>
    Public myDTbl As DataTable


#End Region 'Class Member Declarations

#Region "Constructor"
    ''' <summary>
    ''' Building the schema here is what keeps myDSet from being Nothing when GetDT is called later.
    ''' </summary>
    Public Sub New()
        DefineColumns()
    End Sub
#End Region 'Constructor

#Region "Retrieval Properties"

    ''' <summary>
    ''' The lookup by the name "Kinetics" works only because DefineColumns gives the table that
    ''' exact name. A different name would make this return Nothing.
    ''' </summary>
    Friend Function GetDT() As DataTable

        Return myDSet.Tables("Kinetics")
    End Function
#End Region 'Retrieval Methods

#Region "Define DataGrid Columns"
    Public Sub AddCustomDataTableStyle(ByVal aDgridTarget As DataGrid)
        ' Creates a table style with eleven columns, then adds
        ' the style to the DataGrid.
        ' If MVC modularization were practiced, the 
        ' DataGrid and the style would be in the view 
        ' (a form), not in the model (this class).

        Dim ts1 As New DataGridTableStyle()
        ' The grid applies this style only to a bound table whose name equals this mapping name,
        ' so it must stay "Kinetics" to match DefineColumns.
        ts1.MappingName = "Kinetics"

        ' Column 1
        Dim mycolumnTextBoxColumn10 As New _
           DataGridTextBoxColumn
        With mycolumnTextBoxColumn10
            ' Each column's MappingName must equal a column name created in DefineColumns. A style
            ' column whose name matches no table column does not appear in the grid.
            .MappingName = "ID"
            .HeaderText = "ID"
            .Width = 25
        End With

        ts1.GridColumnStyles.Add(mycolumnTextBoxColumn10)

        ' Column 2
        Dim mycolumnTextBoxColumn11 As New _
           DataGridTextBoxColumn
        With mycolumnTextBoxColumn11
            .MappingName = "TS"
            .HeaderText = "Timestamp"
            .Width = 110
            ' NullText is what the cell shows when its value is DBNull. ID has no NullText of its
            ' own, while TS and FileName show dashes.
            .NullText = "----------------"
        End With

        ts1.GridColumnStyles.Add(mycolumnTextBoxColumn11)

        'column3
        Dim mycolumnTextBoxcolumn12 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn12
            .MappingName = "FileName"
            .HeaderText = "File Name"
            .Width = 100
            .NullText = "-----------------"
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn12)

        'column4
        Dim mycolumnTextBoxcolumn13 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn13
            .MappingName = "Ratio"
            .HeaderText = "Ratio"
            .Width = 34
            ' An empty NullText leaves cells with no value blank, and every column from Ratio
            ' onward does the same.
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn13)

        'column5
        Dim mycolumnTextBoxcolumn14 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn14
            .MappingName = "NormDif"
            .HeaderText = "Norm Dif."
            .Width = 60
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn14)

        'column6
        Dim mycolumnTextBoxcolumn15 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn15
            .MappingName = "Exper"
            .HeaderText = "Exper."
            .Width = 50
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn15)

        'column7
        Dim mycolumnTextBoxcolumn16 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn16
            .MappingName = "Deriv"
            .HeaderText = "Deriv."
            .Width = 50
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn16)

        'column Integral
        Dim mycolumnTextBoxcolumn17 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn17
            .MappingName = "Integral"
            .HeaderText = "Integral"
            .Width = 50
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn17)

        'column Average
        Dim mycolumnTextBoxcolumn18 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn18
            .MappingName = "Average"
            .HeaderText = "Average"
            .Width = 50
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn18)

        'column Max
        Dim mycolumnTextBoxcolumn19 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn19
            .MappingName = "Max"
            .HeaderText = "Max"
            ' Widths are in pixels. At 27, Max and Min are the narrowest columns, just above ID at
            ' 25.
            .Width = 27
            .NullText = ""

        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn19)

        'column Min
        Dim mycolumnTextBoxcolumn20 As New _
            DataGridTextBoxColumn
        With mycolumnTextBoxcolumn20
            .MappingName = "Min"
            .HeaderText = "Min"
            .Width = 27
            .NullText = ""
        End With
        ts1.GridColumnStyles.Add(mycolumnTextBoxcolumn20)

        ' TableStyles rejects a second style with the same mapping name, so calling this method
        ' twice on one grid throws an ArgumentException.
        aDgridTarget.TableStyles.Add(ts1)

    End Sub
#End Region 'Define DataGrid Columns

    ''' <summary>
    ''' Creates new DataSet and DataTable objects on each call and replaces whatever the fields held
    ''' before.
    ''' </summary>
    Private Sub DefineColumns()
        'Create a DataSet object with one table
        myDSet = New DataSet("Kinetics")
        'Create the Datable object
        myDTbl = New DataTable("Kinetics")
        Dim acolumn As DataColumn

        'Create the columns in the table
        'ID - Text
        acolumn = New DataColumn("ID", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'TS - Text
        acolumn = New DataColumn("TS", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Filename - Text
        acolumn = New DataColumn("FileName", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Ratio - Text
        acolumn = New DataColumn("Ratio", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'NormDif- Text
        acolumn = New DataColumn("NormDif", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Exper - Text
        acolumn = New DataColumn("Exper", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Deriv - Text
        acolumn = New DataColumn("Deriv", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Integral - Text
        acolumn = New DataColumn("Integral", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Average - Text
        acolumn = New DataColumn("Average", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Max - Text
        acolumn = New DataColumn("Max", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Min - Text
        acolumn = New DataColumn("Min", GetType(String))
        myDTbl.Columns.Add(acolumn)

        'Add the table to the dataset
        myDSet.Tables.Add(myDTbl)

    End Sub


End Class
End Namespace
