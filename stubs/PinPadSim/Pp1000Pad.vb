' Stand-in for a Verifone PP1000SE PIN pad as DeviceHandler/PP1000SE.vb drives it over serial:
' 11 init, Q2 reset, 72 cancel, Z2 display, 70 PIN (710 KSN PIN), Z42 key (Z43 key), Z50 entry (Z51 data).
Namespace PinPadSim

    Friend Class Pp1000Pad
        Inherits PadSim

        Protected Overrides Sub OnCommand(cmd As String)
            If cmd = "11" OrElse cmd = "Q2" OrElse cmd.StartsWith("Z2") Then
                Accept()
            ElseIf cmd = "72" Then
                Accept() : CancelLater()
            ElseIf cmd.StartsWith("70") Then
                Accept() : PinLater(cmd.Substring(2).Split(FS)(0), "710", Delay)
            ElseIf cmd.StartsWith("Z42") Then
                Accept() : EntryLater(cmd, "Z43", True)
            ElseIf cmd.StartsWith("Z50") Then
                Accept() : EntryLater(cmd, "Z51", False)
            Else
                Reject()
            End If
        End Sub

        ''' <summary>The PP1000SE has no card reader.</summary>
        Protected Overrides Sub Swipe()
        End Sub

    End Class

End Namespace
