' Keeps a row of VertBar panels on a host control in the same way, adding each bar to both this
' list and the host's Controls. Remove takes the last bar off both.
Namespace UsDcCfv1_6
Public Class VertBarArray
    Inherits CollectionBase

    Private ReadOnly m_HostForm As Control

    Public Function AddNewVertBar() As VertBar
        Dim NewVertBar As New VertBar
        Me.List.Add(NewVertBar)
        m_HostForm.Controls.Add(NewVertBar)
        NewVertBar.Location = New Point(20 * (Me.Count - 1) + 5, 20)
        ' Bars start 20 pixels down and stop 4 pixels short of the host's bottom, so a host 124
        ' high gives bars 100 high.
        Dim VertHeight As Integer = m_HostForm.Height - 20 - 4
        NewVertBar.Size = New Size(16, VertHeight)
        Return NewVertBar
    End Function


    Public Sub New(ByVal host As Control, ByVal NumVertBars As Integer)
        m_HostForm = host

        Dim NewVertBar As VertBar

        For I As Integer = 0 To NumVertBars - 1
            NewVertBar = Me.AddNewVertBar
        Next

    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VertBar
        Get
            Return CType(List.Item(Index), VertBar)
        End Get
    End Property

    Public Sub Remove()
        If Count > 0 Then
            Dim Item As VertBar
            Item = Me(Count - 1)
            m_HostForm.Controls.Remove(Item)
            List.RemoveAt(Count - 1)
        End If
    End Sub

End Class
End Namespace
