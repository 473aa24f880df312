' Stand-in for a Verifone MX8xx pad (MX830/850/860/870/880/760) as DeviceHandler/Mx800Series.vb drives it,
' over TCP or serial: forms (XIFM/XSPV/XSFM, answered by XEVT events), Q13 swipe, Z62 PIN, XGCD manual
' entry, XVER unit id and S00 signature capture (S01 header, then S02 packets of the signature bytes).
Namespace PinPadSim

    Friend Class MxPad
        Inherits PadSim

        Private m_Form As String
        Private m_Props As New Dictionary(Of String, String)
        Private Shared ReadOnly PayIds As String() = {"CREDIT", "DEBIT", "EBT", "GIFT"}

        Protected Overrides Sub OnCommand(cmd As String)
            Dim f As String() = cmd.Split(FS)
            Select Case f(0)
                Case "72"
                    Accept() : CancelLater()
                Case "XCLS"
                    Accept() : CancelLater() : m_Form = Nothing
                    Send("XCLS" & FS & "1")
                Case "XVER"
                    Accept()
                    ' The unit id reply always carries the fixed model text MX800 SIM and firmware
                    ' 1.0, whereas a real pad reports its own model and firmware.
                    Send("XVER" & FS & "1" & FS & "MODEL=MX800 SIM/UNITID=" & UnitId & "/FW=1.0/")
                Case "Q13"
                    Accept() : SwipeLater()
                Case "XIFM"
                    Accept()
                    ' Only form names listed in FormKind can load here, so any other form answers
                    ' 0, whereas a real pad can show any form it holds.
                    m_Form = If(FormKind(f(1)) Is Nothing OrElse Array.IndexOf(NoForms, f(1).ToUpper) >= 0, Nothing, f(1))
                    m_Props.Clear()
                    Send("XIFM" & FS & If(m_Form Is Nothing, "0", "1"))
                Case "XSPV"
                    Accept()
                    m_Props(f(1) & "." & f(2)) = f(4)
                    Send("XSPV" & FS & "1")
                Case "XSFM"
                    Accept()
                    If Send("XSFM" & FS & If(m_Form Is Nothing, "0", "1")) AndAlso m_Form IsNot Nothing Then FormLater()
                Case "XGCD"
                    Accept() : ManualLater()
                Case "S00"
                    Accept() : SignatureLater()
                Case Else
                    If cmd.StartsWith("Z62.") Then
                        ' The PIN block here is masked with the first 8 bytes of SHA-256 of the
                        ' KSN, not encrypted with DUKPT keys as a real pad does, so a real host
                        ' key cannot decrypt it.
                        Accept() : PinLater(f(0).Substring(4), "73.00000", Delay)
                    ElseIf cmd.StartsWith("S03") OrElse cmd.StartsWith("S04") Then
                        Accept()
                    Else
                        Reject()
                    End If
            End Select
        End Sub

        Protected Overrides Sub Swipe()
            If CancelSwipe Then Raw(EOT) Else Send("81." & Track1 & FS & Track2 & FS & "M")
        End Sub

        ''' <summary>What the customer does on a form: entry, yesno, paytype, cashback; show = nothing.</summary>
        Private Shared Function FormKind(name As String) As String
            Select Case name.ToUpper
                Case "SWIPE", "SWIPE860", "DISPLAY", "DISP860", "SIGCAP", "SIG860" : Return "show"
                Case "CARD_ENT", "CARD_830", "CARD860", "EXP_ENT", "EXP_830", "EXP860", "RETR_N", "RETR830", "RETN860" : Return "entry"
                Case "RETR_YN", "RYN_830", "RYN860" : Return "yesno"
                Case "PMT_TYPE", "PTYPE830", "PTYPE860" : Return "paytype"
                Case "CASH_870", "CASH_830" : Return "cashback"
            End Select
            Return Nothing
        End Function

        Private Sub FormLater()
            Dim form As String = m_Form
            Dim kind As String = FormKind(form)
            If kind = "show" Then Return
            Dim k As String = Key()
            If NoAnswer(k) Then Return
            Dim ev As String
            If IsCancel(k) Then
                ev = "0" & FS & "1" & FS & "3" & FS
            ElseIf kind = "entry" Then
                ev = "0" & FS & "1" & FS & "2" & FS & k
            Else
                Dim id As String = Nothing
                Select Case kind
                    Case "yesno" : id = If(k.ToUpper.StartsWith("Y"), "2", "3")
                    Case "paytype"
                        Dim shown As New List(Of String)
                        For i As Integer = 2 To 5
                            If m_Props.ContainsKey(i & ".VISIBLE") Then shown.Add(i.ToString)
                        Next
                        Dim n As Integer = Array.IndexOf(PayIds, k.ToUpper)
                        If n >= 0 AndAlso shown.Contains((n + 2).ToString) Then id = (n + 2).ToString
                        If IsNumeric(k) AndAlso Val(k) >= 1 AndAlso Val(k) <= shown.Count Then id = shown(CInt(Val(k)) - 1)
                    Case "cashback"
                        For Each p As KeyValuePair(Of String, String) In m_Props
                            If p.Key.EndsWith(".CAPTION") AndAlso Val(p.Value.Replace("$", "")) = Val(k.Replace("$", "")) Then id = p.Key.Split("."c)(0)
                        Next
                End Select
                If id Is Nothing Then Log("customer can't answer " & k & " on " & form) : Return
                ev = "2" & FS & id & FS & "0"
            End If
            Later(Delay, Sub() Send("XEVT" & FS & ev & FS & form))
        End Sub

        ''' <summary>XGCD: two keys, account then expiry; reply XGCD FS 1 FS acct|exp, or FS 0 FS CANCELLED.</summary>
        Private Sub ManualLater()
            Dim acct As String = Key()
            If NoAnswer(acct) Then Return
            Dim exp As String = If(IsCancel(acct), Nothing, Key())
            If Not IsCancel(acct) AndAlso NoAnswer(exp) Then Return
            If IsCancel(acct) OrElse IsCancel(exp) Then
                Later(Delay, Sub() Send("XGCD" & FS & "0" & FS & "CANCELLED"))
            Else
                Later(Delay, Sub() Send("XGCD" & FS & "1" & FS & acct & "|" & exp))
            End If
        End Sub

        ''' <summary>S01 total/packet size/packet count, then S02 Y|N count bytes per 64-byte packet.</summary>
        Private Sub SignatureLater()
            If NoAnswer(Signature) Then Return
            Later(Delay, Sub()
                             If IsCancel(Signature) Then Send("S01" & "00000" & "0000" & "00000") : Return
                             Dim size As Integer = 64
                             Dim count As Integer = (Signature.Length + size - 1) \ size
                             If Not Send("S01" & Signature.Length.ToString("00000") & size.ToString("0000") & count.ToString("00000")) Then Return
                             For i As Integer = 0 To count - 1
                                 Dim part As String = Mid(Signature, i * size + 1, size)
                                 If Not Send("S02" & If(i < count - 1, "Y", "N") & part.Length.ToString("0000") & part) Then Return
                             Next
                         End Sub)
        End Sub

    End Class

End Namespace
