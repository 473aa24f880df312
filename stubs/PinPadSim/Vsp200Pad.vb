' Stand-in for a Verifone VSP200 as DeviceHandler/VSP200.vb drives it over serial: 11 init, 72 cancel,
' Q40 + Q1 reader on (unsolicited swipe 81.track2 FS track1; 01.track2 for a card without track 1,
' --track1 ""), S00 reader off, S95 serial number,
' S160 manual entry (00 account FS YYMM; 03 cancel).
Namespace PinPadSim

    Friend Class Vsp200Pad
        Inherits PadSim

        Protected Overrides Sub OnCommand(cmd As String)
            Select Case cmd
                Case "11", "Q40" : Accept()
                Case "72", "S00" : Accept() : CancelLater()
                Case "Q1" : Accept() : SwipeLater()
                Case "S95" : Accept() : Send(SerialNumberReply)
                Case "S160"
                    Accept()
                    Dim acct As String = Key()
                    If NoAnswer(acct) Then Return
                    Dim exp As String = If(IsCancel(acct), Nothing, Key())
                    If IsCancel(acct) OrElse IsCancel(exp) Then
                        Later(Delay, Sub() Send("03"))
                    ElseIf Not NoAnswer(exp) Then
                        Later(Delay, Sub() Send("00" & acct & FS & Mid(exp, 3, 2) & Left(exp, 2)))
                    End If
                Case Else : Reject()
            End Select
        End Sub

        Protected Overrides Sub Swipe()
            If CancelSwipe Then Raw(EOT) Else If Track1 = "" Then Send("01." & Track2) Else Send("81." & Track2 & FS & Track1)
        End Sub

    End Class

End Namespace
