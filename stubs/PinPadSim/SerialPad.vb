' Stand-in for the Verifone 2000, SC5000, Vx810 and Vx810 Duet as PinPad.vb drives them itself over
' serial: 11 init (STX or SI framing), Q2/Q41/Q42/Z1/Z8 housekeeping, 72 cancel, Z2 display (a "slide"
' or "swipe" prompt makes the customer swipe: 81.track1 FS track2), 70/Z62 PIN (710 KSN PIN, at least
' 3 s after the ACK since the host sleeps 2 s and reopens its port), S95 serial number (no ACK first),
' S13 selection (10 + option index, 03 = cancel), Z50 entry (Z51 data), S4000 print (Duet).
Namespace PinPadSim

    Friend Class SerialPad
        Inherits PadSim

        Protected Overrides Sub OnCommand(cmd As String)
            Dim f As String() = cmd.Split(FS)
            If cmd = "11" OrElse cmd = "Q2" OrElse cmd = "Q41" OrElse cmd = "Q42" OrElse cmd = "Z1" OrElse cmd = "Z8" OrElse f(0) = "S4000" Then
                Accept()
            ElseIf cmd = "72" Then
                Accept() : CancelLater()
            ElseIf cmd.StartsWith("Z2") Then
                Accept()
                If cmd.ToUpper.Contains("SLIDE") OrElse cmd.ToUpper.Contains("SWIPE") Then SwipeLater()
            ElseIf cmd.StartsWith("Z62.") OrElse cmd.StartsWith("70") Then
                Accept() : PinLater(f(0).Substring(If(cmd.StartsWith("70"), 2, 4)), "710", Math.Max(Delay, 3000))
            ElseIf cmd = "S95" Then
                Send(SerialNumberReply)
            ElseIf cmd.StartsWith("S13") Then
                Accept()
                Dim k As String = Key()
                If NoAnswer(k) Then Return
                Dim code As String = Nothing
                For i As Integer = 2 To f.Length - 1
                    If f(i).ToUpper.StartsWith(k.ToUpper) OrElse Val(k) = i - 1 Then code = (8 + i).ToString : Exit For
                Next
                If IsCancel(k) Then code = "03"
                If code Is Nothing Then Log("customer can't answer " & k) : Return
                Later(Delay, Sub() Send(code))
            ElseIf cmd.StartsWith("Z50") Then
                Accept() : EntryLater(cmd, "Z51", False)
            Else
                Reject()
            End If
        End Sub

        Protected Overrides Sub Swipe()
            If CancelSwipe Then Raw(EOT) Else Send("81." & Track1 & FS & Track2)
        End Sub

    End Class

End Namespace
