Namespace UsDcCfv1_6
Public Class TransAct
    Public myTicks As Integer
    Public mySource As Boolean
    Public myBA() As Byte

    Public Sub New(ByVal aSrc As Boolean, ByVal aBA() As Byte)
        'THIS MARKS AN EVENT TO THE UNIT - EITHER A TIMER PING FROM THE MOBILE 
        'DEVICE, OR A "UNIT BEGINS TRANSMITTING DATA" INDICATION
        ReDim myBA(aBA.Length - 1)
        ' COPY THE BYTES SO LATER CHANGES TO THE CALLER'S ARRAY DO NOT ALTER THIS RECORD. AN EMPTY
        ' ARRAY GIVES AN EMPTY RECORD.
        Array.Copy(aBA, 0, myBA, 0, aBA.Length)
        mySource = aSrc
        ' MILLISECONDS SINCE BOOT. THIS WRAPS NEGATIVE AFTER ABOUT 24.9 DAYS.
        myTicks = System.Environment.TickCount
    End Sub

    Public Overrides Function ToString() As String
        Dim Result As String

        Result = "TransAct: "
        Result += String.Format("Ticks={0} ", myTicks)
        If mySource Then
            Result += "Src=sensor Data="
        Else
            Result += "Src=RUI Data="
        End If
        For ix = 0 To myBA.Length - 1
            ' HEX WITHOUT PADDING, SO 5 PRINTS AS "5", NOT "05".
            Result += String.Format(" {0:x}", myBA(ix))
        Next

        Return Result
    End Function

End Class
End Namespace
