' Stand-in for a Verifone Vx700 as DeviceHandler/Vx700.vb drives it over serial: 11 init, S00/S01 reset,
' Q40 + S20000 reader on (unsolicited swipe 00;track2?%track1?, 03 = cancel), Q41 reader off, Z2 display,
' S95 serial number, Z62 PIN (710 KSN PIN), Z500 entry (Z51 data).
Namespace PinPadSim

    Friend Class Vx700Pad
        Inherits PadSim

        Protected Overrides Sub OnCommand(cmd As String)
            If cmd = "11" OrElse cmd = "S01" OrElse cmd = "Q40" OrElse cmd = "Q41" OrElse cmd.StartsWith("Z2") Then
                Accept()
            ElseIf cmd = "S00" OrElse cmd = "72" Then
                Accept() : CancelLater()
            ElseIf cmd = "S20000" Then
                Accept() : SwipeLater()
            ElseIf cmd = "S95" Then
                Accept() : Send(SerialNumberReply)
            ElseIf cmd.StartsWith("Z62.") Then
                Accept() : PinLater(cmd.Substring(4).Split(FS)(0), "710", Delay)
            ElseIf cmd.StartsWith("Z50") Then
                Accept() : EntryLater(cmd, "Z51", False)
            Else
                Reject()
            End If
        End Sub

        Protected Overrides Sub Swipe()
            If CancelSwipe Then Send("03") Else Send("00;" & Track2 & "?%" & Track1 & "?")
        End Sub

    End Class

End Namespace
