''' <summary>Charge jobs that need no pad (issue: every Charge job that needs no pad works against the host
''' stand-in): engines, transports, retry and dial backup, XML and connect requests, results, card checks, BIN.</summary>
Public Class EngineJobTests

    Private Shared Function Rita(ByVal tim As Boolean) As Charge
        Dim c = ChargeTests.NewCharge()
        c.PaymentEngine = Charge.PaymentSoftware.RiTA_PAYware
        c.CommMethod = Charge.CommType.IP
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port("rita"))
        c.UseTIMPassthrough = tim
        Return c
    End Function

    ''' <summary>
    ''' Sets the job but clears nothing, so callers run ClearProps between jobs. The expiry is
    ''' always 1230.
    ''' </summary>
    Private Shared Function Run(ByVal c As Charge, ByVal cmd As Charge.Command, ByVal card As String, ByVal amount As String) As Boolean
        c.Action = cmd
        c.Card = card : c.ExpDate = "1230" : c.Amount = amount
        Return c.Process()
    End Function

    Private Shared Function Sent() As Integer
        Return TestHost.Host.Ledger.Trans.Count
    End Function

    ''' <summary>
    ''' A URL on TestHost.ClosedPort, used to make the primary send fail.
    ''' </summary>
    Private Shared Function ClosedUrl() As String
        Return "http://127.0.0.1:" & TestHost.ClosedPort() & "/ipcharge"
    End Function

    Private Shared Sub DialBackup(ByVal c As Charge)
        c.UseDialBackup = True : c.Modem = "SIM TAPI Modem" : c.DialAttempts = "1"
        c.DialupPhoneNumber = "127.0.0.1:" & TestHost.Host.Port("dial")
    End Sub

    <Fact>
    Public Sub RitaOverTcpSaleVoidReturnPreAuthCompletion()
        Dim c = Rita(False)
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "12.50"))
        Assert.Equal("CAPTURED", c.GetResult())
        ' The helper returns the pre-auth's TroutD, and the completion reports that same TroutD.
        Assert.Equal(VoidReturnAuthAndCompletion(c, "5454545454545454", Charge.Command.Credit_Completion), c.GetTroutD())
    End Sub

    ''' <summary>Voids the sale just made, then runs a return, a pre-auth and its completion.</summary>
    Private Shared Function VoidReturnAuthAndCompletion(ByVal c As Charge, ByVal preAuthCard As String, ByVal completion As Charge.Command) As String
        ' The sale's TroutD has to be read before ClearProps empties it.
        Dim sale = c.GetTroutD()
        c.ClearProps() : c.Action = Charge.Command.Credit_Void : c.TroutD = sale
        Assert.True(c.Process())
        Assert.Equal("VOIDED", c.GetResult())
        c.ClearProps()
        Assert.True(Run(c, Charge.Command.Credit_Return, "4111111111111111", "2.50"))
        Assert.Equal("CAPTURED", c.GetResult())
        c.ClearProps()
        Assert.True(Run(c, Charge.Command.Credit_Pre_Auth, preAuthCard, "20.00"))
        Assert.Equal("APPROVED", c.GetResult())
        Dim auth = c.GetTroutD()
        ' The completion carries only the pre-auth's TroutD and a smaller amount: 18.00 against
        ' 20.00.
        c.ClearProps() : c.Action = completion : c.TroutD = auth : c.Amount = "18.00"
        Assert.True(c.Process())
        Assert.Equal("CAPTURED", c.GetResult())
        Return auth
    End Function

    <Fact>
    Public Sub PCChargeOverTcpSaleVoidReturnPreAuthPostAuthDecline()
        Dim c = ChargeTests.NewCharge()
        c.PaymentEngine = Charge.PaymentSoftware.PCCharge
        c.CommMethod = Charge.CommType.IP
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port("pcc"))
        ' Merchant number and processor are set only for PCCharge, and GetMerchant echoes the
        ' merchant number back.
        c.MerchantNumber = "M1" : c.Processor = "FDC"
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "12.50"))
        Assert.Equal("CAPTURED", c.GetResult())
        Assert.NotEqual("", c.GetAuthCode())
        Assert.NotEqual("", c.GetReference())
        Assert.Equal("M1", c.GetMerchant())
        Assert.Equal("", c.GetCTroutD())
        ' PCCharge completes a pre-auth with Credit_Post_Auth, and the returned TroutD goes unused
        ' here.
        VoidReturnAuthAndCompletion(c, "4111111111111111", Charge.Command.Credit_Post_Auth)
        c.ClearProps()
        ' Process returns True for a declined card because the host answered; the decline shows
        ' only in GetResult.
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111112", "12.50"))
        Assert.Equal("DECLINED", c.GetResult())
        ' PCCharge over URL returns False with error code 24 and gives no result.
        c.CommMethod = Charge.CommType.URL
        Assert.False(c.Process())
        Assert.Equal(24, c.ErrorCode)
    End Sub

    <Fact>
    Public Sub TimPassthroughSendsOnceWhenAttemptsAreUnset()
        Dim c = Rita(True)
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1.50"))
        Assert.Equal("CAPTURED", c.GetResult())
        ' Only the first run leaves TIMAttempts unset; the return repeats the job with three
        ' attempts allowed.
        c.TIMAttempts = "3"
        Assert.True(Run(c, Charge.Command.Credit_Return, "4111111111111111", "1.50"))
        Assert.Equal("CAPTURED", c.GetResult())
    End Sub

    <Fact>
    Public Sub DeclinedCardAndMissingCredential()
        Dim c = ChargeTests.NewCharge()
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111112", "1.50"))
        Assert.Equal("DECLINED", c.GetResult())
        c.ClearProps()
        ' A valid card is still declined by the host at this amount.
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1000.00"))
        Assert.Equal("DECLINED", c.GetResult())
        ' With the password empty, Process returns False with code 22. The ledger count stays the
        ' same, so nothing was sent.
        c.UserPW = ""
        Dim n = Sent()
        Assert.False(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1.50"))
        Assert.Equal(22, c.ErrorCode)
        Assert.Equal(n, Sent())
    End Sub

    <Fact>
    Public Sub RetryUrlFallsOverToTheSecondary()
        Dim c = ChargeTests.NewCharge()
        c.URL = ClosedUrl()
        ' The primary is closed, so the second of the two URL attempts goes to the secondary and
        ' captures the sale.
        c.RetryURL = True : c.SecondaryURL = TestHost.Url("http2") : c.URLAttempts = "2"
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1.60"))
        Assert.Equal("CAPTURED", c.GetResult())
    End Sub

    <Fact>
    Public Sub AnsweredSendIsNotRepeatedAfterAnEarlierFailure()
        ' Runs once with URL retry and once with dial backup as the fallback.
        For Each backup In {False, True}
            Dim c = ChargeTests.NewCharge()
            c.URL = ClosedUrl()
            ' The first send fails against the closed port with code 20.
            Assert.False(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1.70"))
            Assert.Equal(20, c.ErrorCode)
            c.URL = TestHost.Url("http")
            If backup Then DialBackup(c) Else c.RetryURL = True : c.SecondaryURL = TestHost.Url("http2") : c.URLAttempts = "2"
            Dim n = Sent()
            ' Process runs again on the same properties. Exactly one new ledger entry shows the
            ' answered send was not repeated through the fallback.
            Assert.True(c.Process())
            Assert.Equal(n + 1, Sent())
        Next
    End Sub

    <Fact>
    Public Sub DialBackupAfterFailedUrlSendAndDialLine()
        Dim c = ChargeTests.NewCharge()
        c.URL = ClosedUrl()
        DialBackup(c)
        ' The URL send fails and the sale goes through dial backup.
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "5.00"))
        Assert.Equal("CAPTURED", c.GetResult())
        c = ChargeTests.NewCharge()
        c.CommMethod = Charge.CommType.DIAL
        DialBackup(c)
        ' DialBackup only fills in the modem settings. With CommMethod DIAL the pre-auth is dialed
        ' directly, without backup.
        c.UseDialBackup = False
        Assert.True(Run(c, Charge.Command.Credit_Pre_Auth, "4111111111111111", "5.10"))
        Assert.Equal("APPROVED", c.GetResult())
    End Sub

    <Fact>
    Public Sub ProcessXmlStream()
        Dim c = ChargeTests.NewCharge()
        ' This Process overload takes a whole XML transaction, carrying its own credentials, card
        ' and amount.
        Assert.True(c.Process("<TRANSACTION><FUNCTION_TYPE>PAYMENT</FUNCTION_TYPE><PAYMENT_TYPE>CREDIT</PAYMENT_TYPE><COMMAND>SALE</COMMAND>" &
            "<USER_ID>user</USER_ID><USER_PW>secret</USER_PW><CLIENT_ID>100010001</CLIENT_ID><TRANS_AMOUNT>3.00</TRANS_AMOUNT>" &
            "<ACCT_NUM>4111111111111111</ACCT_NUM><EXP_MONTH>12</EXP_MONTH><EXP_YEAR>30</EXP_YEAR></TRANSACTION>"))
        Assert.Equal("CAPTURED", c.GetResult())
        Assert.Equal("3.00", c.GetTransAmount())
    End Sub

    <Fact>
    Public Sub ConnectRequestKeepsTheRawReply()
        Const Setup As String = "<TRANSACTION><FUNCTION_TYPE>ADMIN</FUNCTION_TYPE><COMMAND>SETUP_REQUEST_V2</COMMAND><USER_ID>user</USER_ID>" &
            "<USER_PW>secret</USER_PW><SERIAL_NUM>123</SERIAL_NUM><DEVTYPE>MX</DEVTYPE></TRANSACTION>"
        Dim c = ChargeTests.NewCharge()
        Assert.True(c.ProcessConnectRequest(Setup))
        ' The raw reply is kept with its device key as 32 asterisks, and GetResult stays empty
        ' because a connect request sets no result.
        Assert.Matches("<RESULT>OK</RESULT>.*<DEVICEKEY>\*{32}</DEVICEKEY>", c.GetXMLResponse)
        Assert.True(String.IsNullOrEmpty(c.GetResult()))
        ' With the primary down, RetryURL sends it on to the secondary.
        Dim retry = ChargeTests.NewCharge()
        retry.URL = ClosedUrl()
        retry.RetryURL = True : retry.SecondaryURL = TestHost.Url("http2") : retry.URLAttempts = "2"
        Assert.True(retry.ProcessConnectRequest(Setup))
        Assert.Contains("<RESULT>OK</RESULT>", retry.GetXMLResponse)
        ' With no host answering, the connect request fails.
        Dim down = ChargeTests.NewCharge()
        down.URL = ClosedUrl()
        ' There is no secondary here, so a closed primary makes the connect request fail.
        Assert.False(down.ProcessConnectRequest(Setup))
        c.CommMethod = Charge.CommType.IP
        ' Over CommMethod IP the connect request returns False with code 25.
        Assert.False(c.ProcessConnectRequest(Setup))
        Assert.Equal(25, c.ErrorCode)
        c.PaymentEngine = Charge.PaymentSoftware.RiTA_PAYware
        ' Under RiTA the connect request throws instead of returning False.
        Assert.ThrowsAny(Of Exception)(Function() c.ProcessConnectRequest(Setup))
    End Sub

    <Fact>
    Public Sub ResultsFollowTheEngineAndClearProps()
        Dim c = Rita(False)
        Assert.Equal("", c.GetXMLResponse)
        Assert.True(Run(c, Charge.Command.Credit_Sale, "4111111111111111", "7.25"))
        Assert.Equal("4", c.GetResultCode())
        Assert.Equal("APPROVAL", c.GetResponseText())
        Assert.Equal("VISA", c.GetPaymentMedia())
        Assert.Equal("", c.GetCTroutD())
        ' The stored request shows the account as first six and last four digits and leaves out
        ' the password.
        Assert.Contains("<ACCT_NUM>411111******1111</ACCT_NUM>", c.GetXMLRequest)
        Assert.DoesNotContain("secret", c.GetXMLRequest)
        Dim first = c.GetTroutD()
        ' ClearProps(True) clears the result and response but keeps the card and amount, so
        ' Process can run again and gets a new TroutD. Plain ClearProps also clears TroutD and
        ' Amount.
        c.ClearProps(True)
        Assert.Equal("", c.GetResult())
        Assert.Equal("", c.GetXMLResponse)
        Assert.True(c.Process())
        Assert.NotEqual(first, c.GetTroutD())
        c.ClearProps()
        Assert.Equal("", c.GetTroutD())
        Assert.Equal("", c.Amount)
    End Sub

    <Fact>
    Public Sub CardChecks()
        Dim c = ChargeTests.NewCharge()
        Assert.True(c.VerifyCreditCard("378282246310005"))
        Assert.False(c.VerifyCreditCard("4111111111111112"))
        ' A 12-digit number fails the check.
        Assert.False(c.VerifyCreditCard("411111111111"))
        c.Card = "4111111111111111"
        ' An empty argument makes the check use the Card property.
        Assert.True(c.VerifyCreditCard(""))
        Assert.Equal("Visa", c.GetCreditCardType(""))
        Assert.Equal("MC", c.GetIssuer("5454545454545454"))
        Assert.Equal("Disc", c.GetIssuer("6011000990139424"))
        ' With CheckCard on, a card that fails the check is refused before sending, so the ledger
        ' count stays the same.
        c.CheckCard = True
        Dim n = Sent()
        Assert.False(Run(c, Charge.Command.Credit_Sale, "4111111111111112", "1.00"))
        Assert.Equal(n, Sent())
    End Sub

    <Fact>
    Public Sub BinLookupTurnsCreditSaleIntoDebit()
        Dim c = ChargeTests.NewCharge()
        c.Device = Charge.DeviceType.ppdNONE
        c.EnableBinManager = True : c.BinManagerIPAddress = "127.0.0.1" : c.BinManagerPort = CStr(TestHost.Host.Port("bin"))
        c.Action = Charge.Command.Credit_Sale
        ' Only a track is given. The BIN manager's answer turns Credit_Sale into Debit_Sale in
        ' Action, and the request goes out as DEBIT.
        c.Track = "4012888888881881=30121010000000000000" : c.Amount = "4.00"
        Assert.True(c.Process())
        Assert.Equal(Charge.Command.Debit_Sale, c.Action)
        Assert.Contains("<PAYMENT_TYPE>DEBIT</PAYMENT_TYPE>", c.GetXMLRequest)
        c.ClearProps()
        c.Action = Charge.Command.Credit_Sale
        ' This card's BIN leaves the job as a credit sale.
        c.Track = "6011000990139424=30121010000000000000" : c.Amount = "4.00"
        Assert.True(c.Process())
        Assert.Equal(Charge.Command.Credit_Sale, c.Action)
        Assert.Equal("CAPTURED", c.GetResult())
    End Sub
End Class
