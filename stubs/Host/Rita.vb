' Stand-in for the RiTA/PAYware and IPCharge payment engines and the Bin Manager, which can't be had
' here: answers one <TRANSACTION> request, as src/RitaAPI.vb BuildRitaXML writes it, with one
' <RESPONSE>, as ParseRitaXML, ParseSettleResults and ParseDCCInquiryResults read it. Every answer is
' computed from the request and the shared Ledger.
Namespace SIMHost

    Public Class Rita
        Private Shared ReadOnly Leaf As New Regex("<([A-Za-z_][\w:.-]*)>([^<]*)</\1>")
        Private ReadOnly m_L As Ledger
        Private m_F As Dictionary(Of String, String)
        Private m_Out As StringBuilder

        Public Sub New(ledger As Ledger)
            m_L = ledger
        End Sub

        ''' <summary>The reply to one request (with or without the TIM passthrough ending), without
        ''' any ending of its own.</summary>
        Public Function Answer(request As String) As String
            SyncLock m_L.Sync
                m_Out = New StringBuilder
                Try
                    Dispatch(Regex.Replace(If(request, ""), "[\r\n.]*$", ""))
                Catch ex As Exception
                    m_Out = New StringBuilder
                    Fail("HOST ERROR " & ex.Message)
                End Try
                Return "<RESPONSE>" & m_Out.ToString() & "</RESPONSE>"
            End SyncLock
        End Function

        ''' <summary>What a URL host that is down answers: RESULT_CODE 990099 makes Charge.DoDialBackup
        ''' send the same request over the dial line. The ledger is not touched.</summary>
        Public Function Offline() As String
            SyncLock m_L.Sync
                m_Out = New StringBuilder
                Result("OFFLINE", "HOST OFFLINE, USE DIAL BACKUP")
                Return "<RESPONSE>" & m_Out.ToString() & "</RESPONSE>"
            End SyncLock
        End Function

        ''' <summary>Bin Manager: LOOKUP of ACCT_NUM gives the CARD_TYPE from Ledger.BinTable.</summary>
        Public Function BinAnswer(request As String) As String
            Dim cmd As String = Regex.Match(request, "<COMMAND>([^<]*)</COMMAND>").Groups(1).Value.Trim().ToUpper()
            Dim acct As String = Regex.Match(request, "<ACCT_NUM>([^<]*)</ACCT_NUM>").Groups(1).Value.Trim()
            If cmd <> "LOOKUP" OrElse acct = "" Then
                Return "<RESPONSE><RESULT>ERROR</RESULT><RESPONSE_TEXT>EXPECTED LOOKUP WITH ACCT_NUM</RESPONSE_TEXT></RESPONSE>"
            End If
            Return "<RESPONSE><CARD_TYPE>" & Ledger.BinType(acct) & "</CARD_TYPE></RESPONSE>"
        End Function

        Private Sub Dispatch(xml As String)
            If Not Regex.IsMatch(xml, "^\s*(<\?[^>]*\?>\s*)?<TRANSACTION>[\s\S]*</TRANSACTION>\s*$") Then
                Fail("NOT A TRANSACTION REQUEST")
                Exit Sub
            End If
            m_F = New Dictionary(Of String, String)
            Dim sf As Match = Regex.Match(xml, "<SEARCHFIELDS>([\s\S]*?)</SEARCHFIELDS>")
            If sf.Success Then
                For Each m As Match In Leaf.Matches(sf.Groups(1).Value)
                    m_F("SF_" & m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
                Next
                xml = xml.Remove(sf.Index, sf.Length)
            End If
            For Each m As Match In Leaf.Matches(xml)
                m_F(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
            Next

            Dim cmd As String = F("COMMAND").ToUpper()
            Dim pt As String = F("PAYMENT_TYPE").ToUpper()
            If cmd = "" Then Fail("MISSING COMMAND") : Exit Sub
            If cmd = "SETUP_REQUEST_V2" Then
                If F("USER_ID") = "" OrElse F("USER_PW") = "" Then Fail("MISSING USER_ID OR USER_PW") : Exit Sub
            ElseIf F("DEVICEKEY") <> "" Then
                If Not m_L.DeviceKeys.ContainsKey(F("DEVICEKEY")) Then Fail("UNKNOWN DEVICEKEY") : Exit Sub
            ElseIf F("USER_ID") = "" OrElse F("USER_PW") = "" OrElse F("CLIENT_ID") = "" Then
                Fail("MISSING USER_ID, USER_PW OR CLIENT_ID") : Exit Sub
            End If

            Select Case cmd
                Case "SALE", "PRE_AUTH", "CREDIT", "POST_AUTH", "VOICE_AUTH", "COMMERCIAL"
                    Select Case pt
                        Case "GIFT" : DoGift(cmd)
                        Case "EBT" : DoEbt(cmd)
                        Case "CHECK" : DoCheck(cmd)
                        Case Else
                            If pt = "DEBIT" AndAlso F("PIN_BLOCK") = "" Then DoInterac(cmd, Nothing) Else DoCard(cmd, pt)
                    End Select
                Case "VERIFY" : DoCheck(cmd)
                Case "VOID" : DoVoid(pt)
                Case "COMPLETION" : DoCompletion()
                Case "ADD_TIP", "RESET_TIP" : DoTip(cmd)
                Case "SIGNATURE" : DoSignature()
                Case "STATUS" : DoStatus()
                Case "SETTLE", "LOCAL_SETTLE" : DoBatch(pt, True)
                Case "INQUIRY"
                    If F("MODIFIER").ToUpper() = "DCC_UPDATE" Then DoDccUpdate() Else DoBatch(pt, False)
                Case "ACTIVATE", "BLOCK_ACTIVATE", "REGISTER", "ADD_VALUE", "REMOVE_VALUE", "DEACTIVATE", "GIFT_CLOSE"
                    DoGift(cmd)
                Case "BALANCE"
                    If pt = "EBT" Then DoEbt(cmd) Else DoGift(cmd)
                Case "LAST_TRAN" : DoLastTran()
                Case "SETUP_REQUEST_V2" : DoSetup()
                Case "KEY_LOAD" : DoKeyLoad()
                Case "MAC_UPDATE" : DoMacUpdate()
                Case "MAC_REVERSAL" : DoMacReversal()
                Case "TKENQ", "TKREGENQ", "TKREG", "TKEXP", "LPTKSEARCH" : DoToken(cmd)
                Case Else : Fail("UNSUPPORTED COMMAND " & cmd)
            End Select
        End Sub

        ' ---- request and reply helpers ----

        Private Function F(name As String) As String
            Dim v As String = Nothing
            If m_F.TryGetValue(name, v) Then Return v.Trim()
            Return ""
        End Function

        ''' <summary>The card number: ACCT_NUM, else the account of TRACK_DATA (track 1 %BPAN^NAME^...,
        ''' track 2 ;PAN=YYMM...?), else the raw track.</summary>
        Private Function Card() As String
            If F("ACCT_NUM") <> "" Then Return F("ACCT_NUM")
            Dim tr As String = F("TRACK_DATA")
            Dim m As Match = Regex.Match(tr, "^%?[Bb]([\d ]+)\^")
            If Not m.Success Then m = Regex.Match(tr, "^;?(\d+)=")
            If m.Success Then Return m.Groups(1).Value.Replace(" ", "")
            Return tr
        End Function

        ''' <summary>Reads an amount; False after an ERROR reply when it is missing but required, or
        ''' not a number.</summary>
        Private Function Amount(name As String, required As Boolean, ByRef value As Decimal) As Boolean
            value = 0D
            If F(name) = "" Then
                If required Then Fail("MISSING " & name)
                Return Not required
            End If
            If Decimal.TryParse(F(name), NumberStyles.Number, CultureInfo.InvariantCulture, value) AndAlso value >= 0D Then Return True
            Fail("INVALID " & name)
            Return False
        End Function

        Private Sub Add(tag As String, value As String)
            If String.IsNullOrEmpty(value) Then Exit Sub
            m_Out.Append("<" & tag & ">" & System.Security.SecurityElement.Escape(value) & "</" & tag & ">")
        End Sub

        Private Sub Result(res As String, text As String)
            Add("TERMINATION_STATUS", If(res = "ERROR" OrElse res = "OFFLINE", "NOT_PROCESSED", "SUCCESS"))
            Add("RESULT", res)
            Add("RESULT_CODE", Ledger.ResultCodes(res))
            Add("RESPONSE_TEXT", text)
        End Sub

        Private Sub Fail(text As String)
            Result("ERROR", text)
        End Sub

        ''' <summary>The usual fields of a transaction reply.</summary>
        Private Sub Report(t As Tran, text As String)
            Result(t.Result, text)
            Add("TROUTD", t.TroutD.ToString())
            Add("INTRN_SEQ_NUM", t.TroutD.ToString())
            Add("AUTH_CODE", t.AuthCode)
            Add("TRANS_AMOUNT", Ledger.Money(t.Amount + t.Tip))
            Add("INVOICE", t.Invoice)
            If t.PayType = "CREDIT" OrElse t.PayType = "DEBIT" Then Add("PAYMENT_MEDIA", Ledger.Brand(t.Card))
        End Sub

        Private Function NewTran(cmd As String, pt As String, card As String, amt As Decimal, why As String, okResult As String) As Tran
            Dim t As Tran = m_L.Add(cmd, pt, card, amt, If(why = "", okResult, "DECLINED"))
            t.Invoice = F("INVOICE")
            Return t
        End Function

        ''' <summary>The transaction TROUTD names, if it can still be changed; else Nothing after an ERROR reply.</summary>
        Private Function Target(allowSettled As Boolean) As Tran
            If F("TROUTD") = "" Then Fail("MISSING TROUTD") : Return Nothing
            Dim t As Tran = m_L.Find(F("TROUTD"))
            If t Is Nothing Then Fail("UNKNOWN TROUTD " & F("TROUTD")) : Return Nothing
            If t.Result = "VOIDED" Then Fail("TROUTD " & F("TROUTD") & " ALREADY VOIDED") : Return Nothing
            If t.Result <> "CAPTURED" AndAlso t.Result <> "APPROVED" Then Fail("TROUTD " & F("TROUTD") & " NOT APPROVED") : Return Nothing
            If t.Settled AndAlso Not allowSettled Then Fail("TROUTD " & F("TROUTD") & " ALREADY SETTLED") : Return Nothing
            Return t
        End Function

        Private Sub VoidTran(t As Tran)
            m_L.Undo(t)
            t.Result = "VOIDED"
            t.Sign = 0
            m_L.Last = t
        End Sub

        ' ---- credit and debit cards ----

        Private Sub DoCard(cmd As String, pt As String)
            Dim card As String = Me.Card()
            Dim amt As Decimal
            If card = "" Then Fail("MISSING ACCT_NUM OR TRACK_DATA") : Exit Sub
            If Not Amount("TRANS_AMOUNT", True, amt) Then Exit Sub
            Dim forced As Boolean = (cmd = "POST_AUTH" OrElse cmd = "VOICE_AUTH")
            If forced AndAlso F("AUTH_CODE") = "" Then Fail("MISSING AUTH_CODE") : Exit Sub
            If pt = "DEBIT" AndAlso F("KEY_SERIAL_NUMBER") = "" Then Fail("MISSING KEY_SERIAL_NUMBER") : Exit Sub
            Dim why As String = Ledger.Decline(card, amt)
            Dim t As Tran = NewTran(cmd, If(pt = "", "CREDIT", pt), card, amt, why, If(cmd = "PRE_AUTH", "APPROVED", "CAPTURED"))
            If why = "" Then
                t.Sign = If(cmd = "PRE_AUTH", 0, If(cmd = "CREDIT", -1, 1))
                If forced Then t.AuthCode = F("AUTH_CODE")
            End If
            Report(t, If(why = "", "APPROVAL", why))
            If why = "" Then Dcc(card, amt) : Loyalty(amt)
        End Sub

        ''' <summary>Loyalty of an approved sale with LTY_TOKEN_ID: token and STORE_ID come back with a
        ''' reward of 1% of the amount.</summary>
        Private Sub Loyalty(amt As Decimal)
            If F("LTY_TOKEN_ID") = "" Then Exit Sub
            Add("LTY_TOKEN_ID", F("LTY_TOKEN_ID"))
            Add("STORE_ID", F("STORE_ID"))
            Add("REWARD_AMOUNT", Ledger.Money(Math.Round(amt / 100D, 2)))
        End Sub

        ''' <summary>DCC fields of a sale with DCC_IND, from the rate table.</summary>
        Private Sub Dcc(card As String, amt As Decimal)
            Dim ind As String = F("DCC_IND").ToUpper()
            If ind = "" OrElse ind = "0" OrElse ind = "N" Then Exit Sub
            Dim row As String() = Ledger.DccRate(F("DCC_CUSTOMER_CURRENCY"), card)
            If row Is Nothing Then Exit Sub
            Dim exp As Integer = CInt(row(1))
            Dim foreign As Decimal = Math.Round(amt * Decimal.Parse(row(2), CultureInfo.InvariantCulture), exp, MidpointRounding.AwayFromZero)
            Add("DCC_MERCHANT_CURRENCY", Ledger.DccMerchant)
            Add("DCC_CUSTOMER_CURRENCY", row(0))
            Add("DCC_EXPONENT", row(1))
            Add("DCC_RATE", row(2))
            Add("DCC_CUSTOMER_AMOUNT", foreign.ToString("F" & exp, CultureInfo.InvariantCulture))
        End Sub

        Private Sub DoVoid(pt As String)
            Dim t As Tran = Target(False)
            If t Is Nothing Then Exit Sub
            If pt = "DEBIT" AndAlso t.PayType = "DEBIT" AndAlso F("PIN_BLOCK") = "" Then DoInterac("VOID", t) : Exit Sub
            VoidTran(t)
            Report(t, "VOID ACCEPTED")
        End Sub

        Private Sub DoCompletion()
            Dim t As Tran = Target(False)
            Dim amt As Decimal
            If t Is Nothing Then Exit Sub
            If t.Command <> "PRE_AUTH" OrElse t.Result <> "APPROVED" Then Fail("TROUTD " & t.TroutD & " IS NOT AN OPEN PRE_AUTH") : Exit Sub
            If Not Amount("TRANS_AMOUNT", False, amt) Then Exit Sub
            If F("TRANS_AMOUNT") = "" Then amt = t.Amount
            Dim why As String = Ledger.Decline(t.Card, amt)
            If why = "" AndAlso t.PayType = "GIFT" Then
                If Not m_L.Gift.ContainsKey(t.Card) OrElse m_L.Gift(t.Card) < amt Then why = "INSUFFICIENT FUNDS"
            End If
            If why <> "" Then
                Result("DECLINED", why)
                Add("TROUTD", t.TroutD.ToString())
                Exit Sub
            End If
            If t.PayType = "GIFT" Then
                m_L.Gift(t.Card) -= amt
                t.Purse = "GIFT"
                t.Delta = -amt
            End If
            t.Command = "COMPLETION"
            t.Amount = amt
            t.Result = "CAPTURED"
            t.Sign = 1
            m_L.Last = t
            Report(t, "APPROVAL")
            If t.PayType = "GIFT" Then Add("AVAIL_BALANCE", Ledger.Money(m_L.Gift(t.Card)))
        End Sub

        Private Sub DoTip(cmd As String)
            Dim t As Tran = Target(False)
            Dim tip As Decimal
            If t Is Nothing Then Exit Sub
            If t.Result <> "CAPTURED" Then Fail("TROUTD " & t.TroutD & " IS NOT CAPTURED") : Exit Sub
            If cmd = "ADD_TIP" AndAlso Not Amount("TIP_AMOUNT", True, tip) Then Exit Sub
            t.Tip = tip
            m_L.Last = t
            Report(t, If(cmd = "ADD_TIP", "TIP ADDED", "TIP RESET"))
        End Sub

        Private Sub DoSignature()
            Dim t As Tran = Target(True)
            If t Is Nothing Then Exit Sub
            If F("SIGNATUREDATA") = "" Then Fail("MISSING SIGNATUREDATA") : Exit Sub
            t.Signature = F("SIGNATUREDATA")
            t.MimeType = F("MIMETYPE")
            Result("STORED", "SIGNATURE STORED")
            Add("TROUTD", t.TroutD.ToString())
        End Sub

        Private Sub DoStatus()
            Dim t As Tran = m_L.Find(F("TROUTD"))
            If t Is Nothing Then Fail("UNKNOWN TROUTD " & F("TROUTD")) : Exit Sub
            Result("OK", "TRANSACTION FOUND")
            Add("STATUS", t.Result)
            Add("TROUTD", t.TroutD.ToString())
            Add("AUTH_CODE", t.AuthCode)
            Add("TRANS_AMOUNT", Ledger.Money(t.Amount + t.Tip))
        End Sub

        ' ---- batch ----

        Private Shared Function InBatch(t As Tran) As Boolean
            Return t.Sign <> 0 AndAlso Not t.Settled AndAlso t.Result = "CAPTURED"
        End Function

        ''' <summary>Totals the open batch of PAYMENT_TYPE (all types when empty), one CREDIT_ELEMENT
        ''' each; SETTLE closes it and lists open pre-auths as SETTLE_EXCEPTION_DETAIL.</summary>
        Private Sub DoBatch(pt As String, close As Boolean)
            Dim types As New List(Of String)
            If pt <> "" Then types.Add(pt)
            For Each t In m_L.Trans
                If pt = "" AndAlso InBatch(t) AndAlso Not types.Contains(t.PayType) Then types.Add(t.PayType)
            Next
            If types.Count = 0 Then types.Add("CREDIT")
            Dim res As String = If(close, "SETTLED", "OK")
            Result(res, If(close, "BATCH SETTLED", "BATCH OPEN"))
            Add("INTRN_SEQ_NUM", m_L.NextSeq().ToString())
            For Each ty In types
                Dim n As Integer = 0
                Dim bal As Decimal = 0D
                Dim first As String = "", last As String = ""
                For Each t In m_L.Trans
                    If t.PayType <> ty OrElse Not InBatch(t) Then Continue For
                    n += 1
                    bal += t.Sign * (t.Amount + t.Tip)
                    If first = "" Then first = t.TroutD.ToString()
                    last = t.TroutD.ToString()
                    If close Then t.Settled = True
                Next
                Dim seq As String = m_L.BatchSeq(close).ToString()
                m_Out.Append("<CREDIT_ELEMENT>")
                Add("BATCH_SEQ_NUM", seq)
                Add("BATCH_NUM", seq)
                Add("RESULT", res)
                Add("RESULT_CODE", Ledger.ResultCodes(res))
                Add("RESPONSE_TEXT", ty & If(close, " BATCH SETTLED", " BATCH OPEN"))
                Add("BATCH_COUNT", n.ToString())
                Add("BATCH_BALANCE", Ledger.Money(bal))
                Add("TRANS_SEQ_FIRST", first)
                Add("TRANS_SEQ_LAST", last)
                m_Out.Append("</CREDIT_ELEMENT>")
            Next
            If Not close Then Exit Sub
            For Each t In m_L.Trans
                If t.Command = "PRE_AUTH" AndAlso t.Result = "APPROVED" AndAlso types.Contains(t.PayType) Then
                    m_Out.Append("<SETTLE_EXCEPTION_DETAIL>")
                    Add("SEQ_NUM", t.TroutD.ToString())
                    Add("REASON", "PRE_AUTH NOT COMPLETED")
                    m_Out.Append("</SETTLE_EXCEPTION_DETAIL>")
                End If
            Next
        End Sub

        Private Sub DoDccUpdate()
            Result("OK", "DCC RATES")
            For Each row In Ledger.DccRates
                m_Out.Append("<DCC_UPDATE_ELEMENT>")
                Add("DCC_EXPONENT", row(1))
                Add("DCC_RATE", row(2))
                Add("DCC_CUSTOMER_CURRENCY", row(0))
                m_Out.Append("</DCC_UPDATE_ELEMENT>")
            Next
        End Sub

        ' ---- stored value: gift, EBT; checks ----

        Private Sub DoGift(cmd As String)
            Dim card As String = Me.Card()
            Dim amt As Decimal
            If card = "" Then Fail("MISSING ACCT_NUM OR TRACK_DATA") : Exit Sub
            Dim noAmount As Boolean = (cmd = "BALANCE" OrElse cmd = "DEACTIVATE" OrElse cmd = "GIFT_CLOSE" OrElse cmd = "REGISTER")
            If Not Amount("TRANS_AMOUNT", Not noAmount, amt) Then Exit Sub
            If cmd = "VOICE_AUTH" OrElse cmd = "COMMERCIAL" Then Fail("UNSUPPORTED GIFT COMMAND " & cmd) : Exit Sub
            Dim active As Boolean = m_L.Gift.ContainsKey(card)
            Dim prev As Decimal = If(active, m_L.Gift(card), 0D)
            Dim spend As Boolean = (cmd = "SALE" OrElse cmd = "REMOVE_VALUE" OrElse cmd = "POST_AUTH" OrElse cmd = "PRE_AUTH")
            Dim opens As Boolean = (cmd = "ACTIVATE" OrElse cmd = "BLOCK_ACTIVATE" OrElse cmd = "REGISTER")
            Dim approved As Decimal = amt
            Dim why As String = Ledger.Decline(card, amt)
            If why = "" AndAlso opens AndAlso active Then why = "CARD ALREADY ACTIVE"
            If why = "" AndAlso Not opens AndAlso Not active Then why = "CARD NOT ACTIVE"
            If why = "" AndAlso spend AndAlso amt > prev Then
                Dim part As String = F("PARTIAL_REDEMPTION_FLAG").ToUpper()
                If cmd <> "PRE_AUTH" AndAlso prev > 0D AndAlso (part = "1" OrElse part = "Y" OrElse part = "TRUE") Then approved = prev Else why = "INSUFFICIENT FUNDS"
            End If
            Dim delta As Decimal = 0D
            Select Case cmd
                Case "ACTIVATE", "BLOCK_ACTIVATE", "REGISTER", "ADD_VALUE", "CREDIT" : delta = amt
                Case "SALE", "REMOVE_VALUE", "POST_AUTH" : delta = -approved
                Case "DEACTIVATE", "GIFT_CLOSE"
                    delta = -prev
                    approved = prev
            End Select
            Dim t As Tran = NewTran(cmd, "GIFT", card, approved, why, If(cmd = "BALANCE" OrElse cmd = "PRE_AUTH", "APPROVED", "CAPTURED"))
            If why = "" Then
                t.Purse = "GIFT"
                t.Delta = delta
                If cmd = "DEACTIVATE" OrElse cmd = "GIFT_CLOSE" Then m_L.Gift.Remove(card) Else m_L.Gift(card) = prev + delta
                t.Sign = If(cmd = "SALE" OrElse cmd = "POST_AUTH", 1, If(cmd = "CREDIT", -1, 0))
            End If
            Report(t, If(why = "", "APPROVAL", why))
            Dim now As Decimal = If(m_L.Gift.ContainsKey(card), m_L.Gift(card), 0D)
            Add("PREVIOUS_BALANCE", Ledger.Money(prev))
            Add("AVAIL_BALANCE", Ledger.Money(now))
            Add("CARD_BAL", Ledger.Money(now))
            If why = "" AndAlso approved < amt Then
                Add("APPROVED_AMOUNT", Ledger.Money(approved))
                Add("DIFF_AMOUNT_DUE", Ledger.Money(amt - approved))
            End If
        End Sub

        ''' <summary>EBT purchase (SALE, POST_AUTH), return (CREDIT) and BALANCE against the card's food
        ''' stamp and cash benefit purses; EBT_TYPE CASH_BENEFITS picks cash, anything else food stamp.</summary>
        Private Sub DoEbt(cmd As String)
            Dim card As String = Me.Card()
            Dim amt As Decimal
            If card = "" Then Fail("MISSING ACCT_NUM OR TRACK_DATA") : Exit Sub
            If cmd <> "SALE" AndAlso cmd <> "POST_AUTH" AndAlso cmd <> "CREDIT" AndAlso cmd <> "BALANCE" Then Fail("UNSUPPORTED EBT COMMAND " & cmd) : Exit Sub
            If Not Amount("TRANS_AMOUNT", cmd <> "BALANCE", amt) Then Exit Sub
            Dim i As Integer = If(F("EBT_TYPE").ToUpper() = "CASH_BENEFITS", 1, 0)
            Dim why As String = Ledger.Decline(card, amt)
            Dim p As Decimal() = If(why = "", m_L.EbtPurse(card), Nothing)
            If why = "" AndAlso cmd <> "CREDIT" AndAlso amt > p(i) Then why = "INSUFFICIENT FUNDS"
            Dim t As Tran = NewTran(cmd, "EBT", card, amt, why, If(cmd = "BALANCE", "APPROVED", "CAPTURED"))
            If why = "" AndAlso cmd <> "BALANCE" Then
                t.Delta = If(cmd = "CREDIT", amt, -amt)
                t.Purse = If(i = 1, "CB", "FS")
                t.Sign = If(cmd = "CREDIT", -1, 1)
                p(i) += t.Delta
            End If
            Report(t, If(why = "", "APPROVAL", why))
            If p Is Nothing Then Exit Sub
            Add("FS_AVAIL_BALANCE", Ledger.Money(p(0)))
            Add("CB_AVAIL_BALANCE", Ledger.Money(p(1)))
            Add("AVAIL_BALANCE", Ledger.Money(p(i)))
        End Sub

        ''' <summary>Checks: declined when the ABA routing number (ABA_NUM, else the first nine digits of
        ''' MICR) fails its checksum or the amount is over the limit.</summary>
        Private Sub DoCheck(cmd As String)
            Dim aba As String = F("ABA_NUM")
            Dim amt As Decimal
            If aba = "" Then aba = Regex.Match(F("MICR"), "\d{9}").Value
            If aba = "" Then Fail("MISSING ABA_NUM") : Exit Sub
            If cmd <> "SALE" AndAlso cmd <> "CREDIT" AndAlso cmd <> "VERIFY" Then Fail("UNSUPPORTED CHECK COMMAND " & cmd) : Exit Sub
            If Not Amount("TRANS_AMOUNT", cmd <> "VERIFY", amt) Then Exit Sub
            Dim why As String = If(Not Ledger.AbaOk(aba), "INVALID ROUTING NUMBER", If(amt > Ledger.MaxAmount, "AMOUNT OVER LIMIT", ""))
            Dim t As Tran = NewTran(cmd, "CHECK", aba & "/" & F("ACCT_NUM") & "/" & F("CHECK_NUM"), amt, why, If(cmd = "VERIFY", "APPROVED", "CAPTURED"))
            If why = "" Then t.Sign = If(cmd = "SALE", 1, If(cmd = "CREDIT", -1, 0))
            Report(t, If(why = "", "APPROVAL", why))
        End Sub

        ' ---- Interac (Charge.Interac.vb): pending first leg, MAC_UPDATE, MAC_REVERSAL, KEY_LOAD ----

        ''' <summary>First leg of an Interac SALE, CREDIT or VOID (PAYMENT_TYPE DEBIT without PIN_BLOCK):
        ''' held as MAC_UPDATE_PENDING with MAC_DATA for the pad to MAC.</summary>
        Private Sub DoInterac(cmd As String, orig As Tran)
            Dim card As String = If(orig Is Nothing, Me.Card(), orig.Card)
            Dim amt As Decimal
            If cmd <> "SALE" AndAlso cmd <> "CREDIT" AndAlso cmd <> "VOID" Then Fail("UNSUPPORTED INTERAC COMMAND " & cmd) : Exit Sub
            If card = "" Then Fail("MISSING ACCT_NUM OR TRACK_DATA") : Exit Sub
            If orig IsNot Nothing Then
                amt = orig.Amount
            ElseIf Not Amount("TRANS_AMOUNT", True, amt) Then
                Exit Sub
            End If
            Dim t As Tran = NewTran(cmd, "DEBIT", card, amt, "", "MAC_UPDATE_PENDING")
            t.Pending = True
            If orig IsNot Nothing Then t.RefTroutD = orig.TroutD
            Report(t, "MAC UPDATE PENDING")
            Add("MAC_DATA", MacData(t))
        End Sub

        ''' <summary>What the pad MACs for a pending transaction: TROUTD, amount in cents, last 4 digits.</summary>
        Private Shared Function MacData(t As Tran) As String
            Return t.TroutD.ToString("000000") & CLng(t.Amount * 100D).ToString("00000000") & Right(t.Card, 4)
        End Function

        ''' <summary>Second leg: MAC_BLOCK must be the MAC of the pending MAC_DATA under the TAK of the key
        ''' set in use (as the SC5x pad computes it), else the transaction is declined with MAC ERROR.</summary>
        Private Sub DoMacUpdate()
            Dim t As Tran = m_L.Find(F("TROUTD"))
            If t Is Nothing OrElse Not t.Pending Then Fail("NO PENDING TRANSACTION FOR TROUTD " & F("TROUTD")) : Exit Sub
            If F("MAC_BLOCK") = "" Then Fail("MISSING MAC_BLOCK") : Exit Sub
            If t.Command <> "VOID" AndAlso F("PIN_BLOCK") = "" Then Fail("MISSING PIN_BLOCK") : Exit Sub
            t.Pending = False
            Dim why As String = ""
            Dim k As KeySet = Nothing
            If Not m_L.Keys.TryGetValue(F("KEY_POINTER"), k) Then k = m_L.CurrentKeys(F("KEY_SERIAL_NUMBER"))
            If k IsNot Nothing AndAlso Not F("MAC_BLOCK").Equals(Ledger.Mac(k.Tak, MacData(t)), StringComparison.OrdinalIgnoreCase) Then
                why = "MAC ERROR"
                t.Result = "DECLINED"
            ElseIf t.Command = "VOID" Then
                Dim o As Tran = m_L.Find(t.RefTroutD.ToString())
                If o Is Nothing OrElse o.Result <> "CAPTURED" OrElse o.Settled Then why = "NOTHING TO VOID" Else VoidTran(o)
                t.Result = If(why = "", "VOIDED", "DECLINED")
            Else
                why = Ledger.Decline(t.Card, t.Amount)
                t.Result = If(why = "", "CAPTURED", "DECLINED")
                If why = "" Then
                    t.AuthCode = Ledger.AuthCode(t.Card, t.Amount)
                    t.Sign = If(t.Command = "CREDIT", -1, 1)
                End If
            End If
            m_L.Last = t
            Report(t, If(why <> "", why, If(t.Result = "VOIDED", "VOID ACCEPTED", "APPROVAL")))
            KeyFields(True)
        End Sub

        Private Sub DoMacReversal()
            Dim t As Tran = Nothing
            If F("TROUTD") <> "" Then t = m_L.Find(F("TROUTD"))
            If t Is Nothing Then
                Dim amt As Decimal
                Decimal.TryParse(F("TRANS_AMOUNT"), NumberStyles.Number, CultureInfo.InvariantCulture, amt)
                For Each x In m_L.Trans
                    If x.PayType = "DEBIT" AndAlso x.Card = Me.Card() AndAlso x.Amount = amt AndAlso x.Result = "CAPTURED" Then t = x
                Next
            End If
            If t Is Nothing OrElse t.PayType <> "DEBIT" OrElse t.Result <> "CAPTURED" OrElse t.Settled Then
                Fail("NO DEBIT TRANSACTION TO REVERSE")
                Exit Sub
            End If
            VoidTran(t)
            Report(t, "REVERSAL ACCEPTED")
            KeyFields(False)
        End Sub

        ''' <summary>Key part of a MAC_UPDATE or MAC_REVERSAL reply. The key set is the one KEY_POINTER
        ''' names, else the terminal's (KEY_SERIAL_NUMBER) current one; none gives FORCE_KEY_LOAD 1. After
        ''' KeyRotateEvery uses it is replaced. A pointer other than the request's comes with its keys.</summary>
        Private Sub KeyFields(countUse As Boolean)
            Dim kp As String = F("KEY_POINTER")
            Dim k As KeySet = Nothing
            If Not m_L.Keys.TryGetValue(kp, k) Then k = m_L.CurrentKeys(F("KEY_SERIAL_NUMBER"))
            If k Is Nothing Then
                Add("KEY_POINTER", kp)
                Add("FORCE_KEY_LOAD", "1")
                Exit Sub
            End If
            If countUse Then
                k.Uses += 1
                If k.Uses >= Ledger.KeyRotateEvery Then k = m_L.NewKeys(k.Ksn)
            End If
            If k.Pointer <> kp Then
                Add("TAK", k.Tak)
                Add("TPK", k.Tpk)
                Add("MAC_BLOCK", k.MacBlock)
                Add("MAC_DATA", k.MacData)
            End If
            Add("KEY_POINTER", k.Pointer)
            Add("FORCE_KEY_LOAD", "0")
        End Sub

        Private Sub DoKeyLoad()
            If F("KEY_SERIAL_NUMBER") = "" Then Fail("MISSING KEY_SERIAL_NUMBER") : Exit Sub
            Dim k As KeySet = m_L.NewKeys(F("KEY_SERIAL_NUMBER"))
            Result("APPROVED", "KEY LOAD APPROVED")
            Add("KEY_POINTER", k.Pointer)
            Add("TAK", k.Tak)
            Add("TPK", k.Tpk)
            Add("MAC_BLOCK", k.MacBlock)
            Add("MAC_DATA", k.MacData)
            Add("FORCE_KEY_LOAD", "0")
        End Sub

        ' ---- admin, reports, loss-prevention tokens ----

        ''' <summary>Registers a device: DEVICEKEY derived from SERIAL_NUM and DEVTYPE, CLIENT_ID as sent or
        ''' derived too. Later requests may authenticate with that DEVICEKEY.</summary>
        Private Sub DoSetup()
            Dim serial As String = F("SERIAL_NUM"), dev As String = F("DEVTYPE")
            If serial = "" OrElse dev = "" Then Fail("MISSING SERIAL_NUM OR DEVTYPE") : Exit Sub
            Dim h As String = Ledger.Hex("DEVICE|" & serial & "|" & dev)
            Dim cid As String = F("CLIENT_ID")
            If cid = "" Then cid = (Convert.ToInt64(h.Substring(32, 8), 16) Mod 900000 + 100000).ToString()
            m_L.DeviceKeys(h.Substring(0, 32)) = cid
            Result("OK", "DEVICE REGISTERED")
            Add("DEVICEKEY", h.Substring(0, 32))
            Add("CLIENT_ID", cid)
            Add("TERMINAL_NAME", dev & "-" & serial)
        End Sub

        Private Sub DoLastTran()
            Dim t As Tran = m_L.Last
            If t Is Nothing Then Fail("NO TRANSACTION ON FILE") : Exit Sub
            Report(t, "LAST TRANSACTION")
            Add("COMMAND", t.Command)
            Add("PAYMENT_TYPE", t.PayType)
        End Sub

        ''' <summary>TKENQ gives the card's LPTOKEN; TKREGENQ also its registration STATUS and TKCOUNT; TKREG
        ''' registers it; TKEXP and LPTKSEARCH list registered tokens (MINTKCOUNT, MAX_NUM_RECORDS_RETURNED).</summary>
        Private Sub DoToken(cmd As String)
            If cmd = "TKEXP" OrElse cmd = "LPTKSEARCH" Then
                Dim min As Integer, max As Integer
                If Not Integer.TryParse(F("SF_MINTKCOUNT"), min) Then min = 1
                If Not Integer.TryParse(F("MAX_NUM_RECORDS_RETURNED"), max) Then max = Integer.MaxValue
                Dim n As Integer = 0
                Result("OK", "TOKEN REPORT")
                For Each kv In m_L.Tokens
                    If kv.Value < min OrElse n >= max Then Continue For
                    n += 1
                    m_Out.Append("<RECORD>")
                    Add("LPTOKEN", kv.Key)
                    Add("TKCOUNT", kv.Value.ToString())
                    m_Out.Append("</RECORD>")
                Next
                Add("RECORD_COUNT", n.ToString())
                Exit Sub
            End If
            Dim card As String = Me.Card()
            If card = "" Then Fail("MISSING ACCT_NUM OR TRACK_DATA") : Exit Sub
            If Not Ledger.Luhn(card) Then Result("DECLINED", "INVALID CARD NUMBER") : Exit Sub
            Dim tok As String = Ledger.Token(card)
            Dim count As Integer = 0
            m_L.Tokens.TryGetValue(tok, count)
            If cmd = "TKREG" Then
                count += 1
                m_L.Tokens(tok) = count
            End If
            Result("OK", If(cmd = "TKREG", "TOKEN REGISTERED", "TOKEN FOUND"))
            Add("LPTOKEN", tok)
            If cmd = "TKENQ" Then Exit Sub
            Add("STATUS", If(count > 0, "REGISTERED", "NOT_REGISTERED"))
            Add("TKCOUNT", count.ToString())
        End Sub
    End Class
End Namespace
