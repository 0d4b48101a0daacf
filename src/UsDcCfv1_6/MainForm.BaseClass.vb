Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports System.IO.Ports
Imports OpenNETCF.WindowsCE
Imports Microsoft.Win32
Imports Microsoft.VisualBasic

Namespace UsDcCfv1_6
Partial Public Class MainForm

    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
End Namespace
