' Stand-in for the books of the payment hosts (RiTA/PAYware, IPCharge, the Bin Manager), which can't be
' had here: one in-memory ledger shared by every listener, and the rules its answers follow, kept as
' plain data. The approval rule (Decline) is the one the PCCharge stand-in uses too.
Namespace SIMHost

    ''' <summary>One transaction as the host remembers it.</summary>
    Public Class Tran
        Public TroutD As Integer
        Public Command As String
        Public PayType As String
        Public Card As String
        Public Amount As Decimal
        Public Tip As Decimal
        Public AuthCode As String
        Public Result As String
        Public Invoice As String
        ''' <summary>+1 adds to the open batch, -1 subtracts (returns), 0 is not in the batch.</summary>
        Public Sign As Integer
        Public Settled As Boolean
        ''' <summary>Change made to a stored-value purse (Purse: GIFT, FS or CB), undone by a void.</summary>
        Public Purse As String
        Public Delta As Decimal
        ''' <summary>Interac: waiting for MAC_UPDATE; RefTroutD is the transaction a pending VOID voids.</summary>
        Public Pending As Boolean
        Public RefTroutD As Integer
        Public Signature As String
        Public MimeType As String
    End Class

    ''' <summary>Interac key set issued by KEY_LOAD (or a rotation), found by its KEY_POINTER.</summary>
    Public Class KeySet
        Public Pointer As String
        Public Ksn As String
        Public Tak As String
        Public Tpk As String
        Public MacData As String
        Public MacBlock As String
        Public Uses As Integer
    End Class

    Public Class Ledger
        ''' <summary>Approval rule: declined above this amount.</summary>
        Public Const MaxAmount As Decimal = 999.99D
        ''' <summary>Interac keys rotate (new KEY_POINTER) after this many MAC_UPDATEs on one key set.</summary>
        Public Const KeyRotateEvery As Integer = 3
        ''' <summary>Balances a new EBT card starts with: food stamp, cash benefits.</summary>
        Public Const EbtFoodStart As Decimal = 500D
        Public Const EbtCashStart As Decimal = 200D

        Public Shared ReadOnly ResultCodes As New Dictionary(Of String, String) From {
            {"OK", "1"}, {"SETTLED", "2"}, {"CAPTURED", "4"}, {"APPROVED", "5"}, {"DECLINED", "6"},
            {"VOIDED", "7"}, {"STORED", "8"}, {"MAC_UPDATE_PENDING", "10"}, {"ERROR", "99"},
            {"OFFLINE", "990099"}}

        ''' <summary>BIN table: first six digits low, high, card type; first match wins, else C (credit).
        ''' M, V, DB and O are the debit-capable types (BinManager.vb turns them into DEBIT).</summary>
        Public Shared ReadOnly BinTable As String()() = {
            New String() {"400500", "400599", "V"},
            New String() {"401200", "401299", "DB"},
            New String() {"510000", "512999", "M"},
            New String() {"627500", "627599", "O"},
            New String() {"601100", "601199", "C"}}

        ''' <summary>Card brands by leading digits (PAYMENT_MEDIA); first match wins.</summary>
        Public Shared ReadOnly Brands As String()() = {
            New String() {"34", "AMEX"}, New String() {"37", "AMEX"}, New String() {"4", "VISA"},
            New String() {"5", "MC"}, New String() {"6", "DISC"}}

        ''' <summary>DCC rates: customer currency, exponent, rate per merchant unit, BIN prefix that
        ''' selects it when the request names no currency. Merchant currency is DccMerchant.</summary>
        Public Const DccMerchant As String = "840"
        Public Shared ReadOnly DccRates As String()() = {
            New String() {"978", "2", "0.9150", "45"},
            New String() {"826", "2", "0.7900", "54"},
            New String() {"124", "2", "1.3600", "49"},
            New String() {"392", "0", "149.50", "35"}}

        Public ReadOnly Sync As New Object
        Public ReadOnly Trans As New List(Of Tran)
        Public ReadOnly Gift As New Dictionary(Of String, Decimal)
        Public ReadOnly Ebt As New Dictionary(Of String, Decimal())
        Public ReadOnly Tokens As New Dictionary(Of String, Integer)
        Public ReadOnly DeviceKeys As New Dictionary(Of String, String)
        Public ReadOnly Keys As New Dictionary(Of String, KeySet)
        ''' <summary>When set, a new key set leaves the terminal's earlier ones in Keys, still found by
        ''' their KEY_POINTER (as a host may until the terminal has taken the new keys).</summary>
        Public KeepOldKeys As Boolean
        Public Last As Tran
        Private m_Seq As Integer = 1000
        Private m_BatchSeq As Integer = 0
        Private m_KeyGen As Integer = 0

        ''' <summary>Next number of the host's sequence (TROUTD, INTRN_SEQ_NUM).</summary>
        Public Function NextSeq() As Integer
            m_Seq += 1
            Return m_Seq
        End Function

        ''' <summary>The number the next settled batch gets; Take moves past it.</summary>
        Public Function BatchSeq(take As Boolean) As Integer
            If take Then m_BatchSeq += 1
            Return If(take, m_BatchSeq, m_BatchSeq + 1)
        End Function

        Public Function Add(cmd As String, payType As String, card As String, amount As Decimal, result As String) As Tran
            Dim t As New Tran With {.TroutD = NextSeq(), .Command = cmd, .PayType = payType, .Card = card,
                .Amount = amount, .Result = result}
            If result = "CAPTURED" OrElse result = "APPROVED" Then t.AuthCode = AuthCode(card, amount)
            Trans.Add(t)
            Last = t
            Return t
        End Function

        Public Function Find(troutd As String) As Tran
            For Each t In Trans
                If t.TroutD.ToString() = troutd.Trim() Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>Issues a new Interac key set for the terminal ksn.</summary>
        Public Function NewKeys(ksn As String) As KeySet
            m_KeyGen += 1
            For Each old In New List(Of KeySet)(Keys.Values)
                If old.Ksn = ksn AndAlso Not KeepOldKeys Then Keys.Remove(old.Pointer)
            Next
            Dim k As New KeySet With {.Ksn = ksn, .Pointer = m_KeyGen.ToString("0000")}
            k.Tak = Hex("TAK|" & ksn & "|" & k.Pointer).Substring(0, 32)
            k.Tpk = Hex("TPK|" & ksn & "|" & k.Pointer).Substring(0, 32)
            k.MacData = "KEYLOAD" & k.Pointer & Right("0000000000000000" & ksn, 16)
            k.MacBlock = Mac(k.Tak, k.MacData)
            Keys(k.Pointer) = k
            Return k
        End Function

        ''' <summary>The key set in force (the newest) for a terminal ksn, or Nothing.</summary>
        Public Function CurrentKeys(ksn As String) As KeySet
            Dim found As KeySet = Nothing
            For Each k In Keys.Values
                If k.Ksn = ksn AndAlso (found Is Nothing OrElse String.CompareOrdinal(k.Pointer, found.Pointer) > 0) Then found = k
            Next
            Return found
        End Function

        ''' <summary>EBT purses of a card (0 food stamp, 1 cash benefits), opened on first sight.</summary>
        Public Function EbtPurse(card As String) As Decimal()
            If Not Ebt.ContainsKey(card) Then Ebt(card) = New Decimal() {EbtFoodStart, EbtCashStart}
            Return Ebt(card)
        End Function

        ''' <summary>Undoes what a transaction did to a purse (used by voids and reversals).</summary>
        Public Sub Undo(t As Tran)
            Select Case t.Purse
                Case "GIFT"
                    If Gift.ContainsKey(t.Card) Then Gift(t.Card) -= t.Delta Else Gift(t.Card) = -t.Delta
                Case "FS"
                    EbtPurse(t.Card)(0) -= t.Delta
                Case "CB"
                    EbtPurse(t.Card)(1) -= t.Delta
            End Select
            t.Delta = 0
        End Sub

        ' ---- rules, as plain functions ----

        ''' <summary>The approval rule: the reason for a decline, or "" when approved.</summary>
        Public Shared Function Decline(card As String, amount As Decimal) As String
            If Not Luhn(card) Then Return "INVALID CARD NUMBER"
            If amount > MaxAmount Then Return "AMOUNT OVER LIMIT"
            Return ""
        End Function

        Public Shared Function Luhn(card As String) As Boolean
            If String.IsNullOrEmpty(card) OrElse Not Regex.IsMatch(card, "^\d+$") Then Return False
            Dim sum As Integer = 0
            For i = 0 To card.Length - 1
                Dim d As Integer = AscW(card(card.Length - 1 - i)) - 48
                If i Mod 2 = 1 Then
                    d *= 2
                    If d > 9 Then d -= 9
                End If
                sum += d
            Next
            Return sum Mod 10 = 0
        End Function

        ''' <summary>ABA routing number checksum: 3,7,1 weights over nine digits, total a multiple of 10.</summary>
        Public Shared Function AbaOk(aba As String) As Boolean
            If aba Is Nothing OrElse Not Regex.IsMatch(aba, "^\d{9}$") Then Return False
            Dim w As Integer() = {3, 7, 1}
            Dim sum As Integer = 0
            For i = 0 To 8
                sum += (AscW(aba(i)) - 48) * w(i Mod 3)
            Next
            Return sum Mod 10 = 0
        End Function

        Public Shared Function BinType(card As String) As String
            Dim bin As String = Left(card & "000000", 6)
            For Each row In BinTable
                If String.CompareOrdinal(bin, row(0)) >= 0 AndAlso String.CompareOrdinal(bin, row(1)) <= 0 Then Return row(2)
            Next
            Return "C"
        End Function

        Public Shared Function Brand(card As String) As String
            For Each row In Brands
                If card.StartsWith(row(0)) Then Return row(1)
            Next
            Return "OTHER"
        End Function

        ''' <summary>Rate row for a currency, else for the card's BIN prefix; Nothing when none.</summary>
        Public Shared Function DccRate(currency As String, card As String) As String()
            For Each row In DccRates
                If currency <> "" AndAlso row(0) = currency Then Return row
                If currency = "" AndAlso card.StartsWith(row(3)) Then Return row
            Next
            Return Nothing
        End Function

        Public Shared Function AuthCode(card As String, amount As Decimal) As String
            Return Hex(card & "|" & Money(amount)).Substring(0, 6)
        End Function

        Public Shared Function Token(card As String) As String
            Return "LP" & Hex("LP|" & card).Substring(0, 18)
        End Function

        Public Shared Function Money(d As Decimal) As String
            Return d.ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The SC5x pad's MAC (stubs/Components/SC5x.vb): CBC-MAC under the hex key (DES or
        ''' triple DES) of the latin-1 text zero-padded to 8 bytes, zero IV, first 4 bytes as hex.</summary>
        Public Shared Function Mac(keyHex As String, data As String) As String
            Dim key(keyHex.Length \ 2 - 1) As Byte
            For i = 0 To key.Length - 1
                key(i) = Convert.ToByte(keyHex.Substring(i * 2, 2), 16)
            Next
            Dim bytes As Byte() = Encoding.GetEncoding(28591).GetBytes(data)
            Dim alg As System.Security.Cryptography.SymmetricAlgorithm = System.Security.Cryptography.TripleDES.Create()
            If key.Length = 8 Then alg = System.Security.Cryptography.DES.Create()
            alg.Mode = System.Security.Cryptography.CipherMode.CBC
            alg.Padding = System.Security.Cryptography.PaddingMode.Zeros
            alg.IV = New Byte(7) {}
            alg.Key = key
            Dim c As Byte() = alg.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)
            If c.Length = 0 Then c = alg.CreateEncryptor().TransformFinalBlock(New Byte(7) {}, 0, 8)
            Return BitConverter.ToString(c, c.Length - 8, 4).Replace("-", "")
        End Function

        ''' <summary>Upper-case hex SHA-1 of the text.</summary>
        Public Shared Function Hex(s As String) As String
            Using sha As New System.Security.Cryptography.SHA1Managed
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(s))).Replace("-", "")
            End Using
        End Function
    End Class
End Namespace
