' Keeps a row of small numbered Label controls on a host control, holding each label both in this
' list and in the host's Controls so the two stay in step. The constructor stores the host first,
' since AddNewLabel adds to it, and then adds the requested count. AddNewLabel appends a label,
' and Remove takes the last one off both.
Namespace UsDcCfv1_6
Public Class LabelArray
    Inherits CollectionBase

    Private ReadOnly HostForm As Control

    Private Const LabelWidth As Integer = 16
    Private Const LabelHeight As Integer = 16

    Public Function AddNewLabel() As Control
        Dim NewLabel As New Label
        List.Add(NewLabel)
        HostForm.Controls.Add(NewLabel)
        NewLabel.Text = Me.Count.ToString
        NewLabel.Font = New Font("Arial", 8, FontStyle.Regular)
        NewLabel.TextAlign = ContentAlignment.TopCenter
        ' Labels sit 20 pixels apart from x 5, so the third label gives a Count of 3 and an x of
        ' 20 * 2 + 5 = 45.
        NewLabel.Location = New Point(20 * (Me.Count - 1) + 5, 0)
        NewLabel.Size = New Size(LabelWidth, LabelHeight)
        NewLabel.ForeColor = Color.White
        Return NewLabel
    End Function


    Public Sub New(ByVal host As Control, ByVal NumLabels As Integer)
        HostForm = host

        Dim NewLabel As Control

        For I As Integer = 0 To NumLabels - 1
            NewLabel = Me.AddNewLabel
        Next

    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Label
        Get
            Return CType(List.Item(Index), Label)
        End Get
    End Property

    Public Sub Remove()
        If Count > 0 Then
            Dim Item As Label
            Item = Me(Count - 1)
            HostForm.Controls.Remove(Item)
            List.RemoveAt(Count - 1)
        End If
    End Sub

End Class
End Namespace
