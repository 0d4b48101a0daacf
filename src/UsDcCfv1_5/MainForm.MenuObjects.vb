#Region " Imports "

Imports OpenNETCF.IO.Serial
Imports OpenNETCF.Windows.Forms
Imports System.Data.DataTable
Imports System.Windows.Forms.DataGrid
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.WindowsCE.Forms


#End Region

Namespace UsDcCfv1_5
    Partial Public Class MainForm
        Inherits System.Windows.Forms.Form

#Region " Menu Objects "

        '++*************#  MAIN MENU OBJECTS  #***************


#End Region

#Region " MenuItem-Context Menu Objects "

        '++****************** MENU ITEM CONTEXT MENUS ********************

#End Region

    End Class
End Namespace
