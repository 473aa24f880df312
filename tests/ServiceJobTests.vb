Imports System.Text.RegularExpressions

''' <summary>Charge jobs that need no pad (batch, gift, EBT, check, loss prevention and loyalty, admin,
''' DCC, signature store, logging, request extras) against the host stand-in.</summary>
Public Class ServiceJobTests

    ''' <summary>A Charge set up for RiTA over TCP.</summary>
    Private Shared Function RitaCharge() As Charge
        Dim c As New Charge
        c.PaymentEngine = Charge.PaymentSoftware.RiTA_PAYware
        c.CommMethod = Charge.CommType.IP
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port("rita"))
        c.UserID = "user" : c.UserPW = "secret" : c.ClientID = "100010001"
        c.Timeout = 10
        Return c
    End Function

    ''' <summary>Runs cmd on c (IPCharge over HTTP when Nothing) and asserts a reply came back.</summary>
    Private Shared Function Run(ByVal c As Charge, ByVal cmd As Charge.Command, Optional ByVal card As String = "", Optional ByVal amount As String = "") As Charge
        ' Nothing gets a fresh Charge. A Charge passed in keeps all its other properties between
        ' calls.
        If c Is Nothing Then c = ChargeTests.NewCharge()
        c.Action = cmd : c.Card = card : c.Amount = amount
        ' The error description becomes the assertion message, so a failure shows why Process
        ' returned False.
        Assert.True(c.Process(), c.ErrorDescription)
        Return c
    End Function

    <Fact>
    Public Sub BatchInquiryAndSettleOverRita()
        Dim c = RitaCharge()
        ' With the password emptied, settlement fails with code 22.
        c.UserPW = "" : c.Action = Charge.Command.Batch_Settle
        Assert.False(c.Process())
        Assert.Equal(22, c.ErrorCode)

        ' Other tests share the stand-in's books, so whatever they left open is settled first.
        Run(RitaCharge(), Charge.Command.Batch_Settle)
        ' One 20.00 sale opens the batch, so the inquiry sees a count of 1 and a balance of 20.00.
        Run(RitaCharge(), Charge.Command.Credit_Sale, "4111111111111111", "20.00")
        c = Run(RitaCharge(), Charge.Command.Batch_Inquiry)
        Assert.Equal("OK", c.GetBatchResult())
        Assert.Equal("1", c.GetBatchStatus())
        Dim count = c.GetBatchCount(), balance = c.GetBatchBalance()
        Assert.Equal("1", count)
        Assert.Equal("20.00", balance)
        ' STX seq FS status FS code FS result, GS blocks (RS seq FS result FS code FS text FS FS count FS balance ...), GS exceptions, ETX
        c = Run(RitaCharge(), Charge.Command.Batch_Settle)
        ' The pattern requires SUCCESS, code 2 and one SETTLED block whose count and balance equal
        ' the inquiry's. Regex.Escape keeps the balance's dot literal.
        Assert.Matches("^\x02\d+\x1CSUCCESS\x1C2\x1CSETTLED\x1D1\x1E\d+\x1CSETTLED\x1C2\x1C[^\x1C]*\x1C\x1C" & count & "\x1C" & Regex.Escape(balance) & "\x1C", c.GetSettlementDetails())
        ' After settlement the batch is empty: count 0 and balance 0.00.
        c = Run(RitaCharge(), Charge.Command.Batch_Inquiry)
        Assert.Equal("0", c.GetBatchCount())
        Assert.Equal("0.00", c.GetBatchBalance())
    End Sub

    <Fact>
    Public Sub BatchInquiryAndSettleOverPCCharge()
        Dim c As New Charge
        c.PaymentEngine = Charge.PaymentSoftware.PCCharge
        c.CommMethod = Charge.CommType.IP
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port("pcc"))
        c.UserID = "pos1" : c.MerchantNumber = "M1" : c.Processor = "FDC" : c.Timeout = 10
        ' Other tests share the stand-in's books, so whatever they left open is settled first.
        Run(c, Charge.Command.Batch_Settle)
        Run(c, Charge.Command.Credit_Sale, "4111111111111111", "12.50")
        Run(c, Charge.Command.Batch_Inquiry)
        Assert.Equal("OPEN", c.GetBatchStatus())
        Dim count = c.GetBatchCount(), balance = c.GetBatchBalance(), batch = c.GetBatchNumber()
        Assert.Equal("1", count)
        ' The balance is compared as a decimal, so 12.5 matches however many decimal places the
        ' reply carries.
        Assert.Equal(12.5D, CDec(balance))
        Run(c, Charge.Command.Batch_Settle)
        Assert.Equal("SETTLED", c.GetBatchResult())
        Assert.Equal("CLOSED", c.GetBatchStatus())
        ' Settlement repeats the batch's count and balance, and its internal settlement number
        ' equals the batch number seen before.
        Assert.Equal(count, c.GetBatchCount())
        Assert.Equal(balance, c.GetBatchBalance())
        Assert.Equal(batch, c.GetBatchInternalSettlementNumber())
        Assert.Equal("1", c.GetNumberOfBatches())
        Run(c, Charge.Command.Batch_Inquiry)
        Assert.Equal("0", c.GetBatchCount())
        ' The next open batch is numbered one higher; a settled batch 7 is followed by 8.
        Assert.Equal(CStr(CInt(batch) + 1), c.GetBatchNumber())
    End Sub

    <Fact>
    Public Sub GiftActivateAddValueBalanceAndRedeem()
        Const card = "6035710000000018"
        ' Activation with 25.00 returns that as the balance. Adding 10.00 brings it to the 35.00
        ' the inquiry shows.
        Assert.Equal("25.00", Run(Nothing, Charge.Command.Gift_Activate, card, "25.00").GetAvailBalance())
        Run(Nothing, Charge.Command.Gift_Add_Value, card, "10.00")
        Assert.Equal("35.00", Run(Nothing, Charge.Command.Gift_Balance_Inquiry, card).GetAvailBalance())
        ' A second activation of the same card is declined, and so is a 40.00 redemption against
        ' the 35.00 balance.
        Assert.Equal("DECLINED", Run(Nothing, Charge.Command.Gift_Activate, card, "5.00").GetResult())
        Assert.Equal("DECLINED", Run(Nothing, Charge.Command.Gift_Redemption, card, "40.00").GetResult())
        ' With partial redemption the balance is taken and the rest is due.
        Dim c = ChargeTests.NewCharge()
        c.PartialRedemptionFlag = "1"
        Run(c, Charge.Command.Gift_Redemption, card, "40.00")
        Assert.Equal("CAPTURED", c.GetResult())
        ' With PartialRedemptionFlag "1", the 40.00 redemption takes all 35.00, leaving 5.00 due
        ' and a balance of 0.00.
        Assert.Equal("35.00", c.GetApprovedAmount())
        Assert.Equal("5.00", c.GetDiffDueAmount())
        Assert.Equal("0.00", c.GetAvailBalance())
    End Sub

    <Fact>
    Public Sub EbtPurchaseAndBalanceByPurse()
        Const card = "5413330000000001"
        Dim c = ChargeTests.NewCharge()
        ' With no pad device, the EBT purchase runs from the card number alone.
        c.Device = Charge.DeviceType.ppdNONE : c.EBTType = Charge.EBT_Type.Food_Stamp
        Run(c, Charge.Command.EBT_Purchase, card, "20.00")
        Assert.Equal("CAPTURED", c.GetResult())
        ' After 20.00 comes from food stamps, that purse shows 480.00 while the cash-benefits
        ' purse stays at 200.00.
        Assert.Equal("480.00", c.GetFoodStampAvailBalance())
        Assert.Equal("200.00", c.GetCashBenefitsAvailBalance())
        c = ChargeTests.NewCharge()
        c.Device = Charge.DeviceType.ppdNONE : c.EBTType = Charge.EBT_Type.Cash_Benefits
        ' 250.00 is more than the 200.00 cash-benefits purse, so it is declined. The inquiry then
        ' shows that purse unchanged.
        Assert.Equal("DECLINED", Run(c, Charge.Command.EBT_Purchase, card, "250.00").GetResult())
        Run(c, Charge.Command.EBT_Inquiry, card)
        Assert.Equal("APPROVED", c.GetResult())
        Assert.Equal("200.00", c.GetAvailBalance())
    End Sub

    <Fact>
    Public Sub CheckSaleVoidAndVerify()
        Dim c = ChargeTests.NewCharge()
        c.ABANumber = "011000015" : c.CheckNUmber = "1234" : c.FirstName = "JOHN" : c.LastName = "DOE"
        Assert.Equal("CAPTURED", Run(c, Charge.Command.Check_Sale_MICR, "", "45.00").GetResult())
        Dim v = ChargeTests.NewCharge()
        ' The void names the check sale by its TroutD alone.
        v.TroutD = c.GetTroutD()
        Assert.Equal("VOIDED", Run(v, Charge.Command.Check_Void_Check).GetResult())
        c = ChargeTests.NewCharge()
        ' This routing number fails verification with INVALID ROUTING NUMBER, while the sale's
        ' routing number was accepted.
        c.ABANumber = "011000016" : c.CheckNUmber = "1235"
        Run(c, Charge.Command.Check_MICR_Verify)
        Assert.Equal("DECLINED", c.GetResult())
        Assert.Equal("INVALID ROUTING NUMBER", c.GetResponseText())
    End Sub

    <Fact>
    Public Sub LossPreventionTokenRegistrationAndReports()
        Const card = "6011000000000004"
        ' The inquiry returns a token starting with LP. Registering the same card returns that
        ' same token.
        Dim token = Run(Nothing, Charge.Command.Loss_Prevention_Token_Inquiry, card).GetLPToken()
        Assert.StartsWith("LP", token)
        Dim c = Run(Nothing, Charge.Command.Loss_Prevention_Token_Registration, card)
        Assert.Equal(token, c.GetLPToken())
        Assert.Equal("REGISTERED", Run(Nothing, Charge.Command.Loss_Prevention_Token_Registration_Inquiry, card).GetStatus())
        c = ChargeTests.NewCharge()
        c.LossPreventionMaxRecords = "50"
        ' The export, limited to 50 records, includes the registered token.
        Assert.Contains(token, Run(c, Charge.Command.Loss_Prevention_Token_Export).GetXMLResponse)
        ' Without a client ID the summary needs both the master key and the reseller ID.
        c = ChargeTests.NewCharge()
        c.ClientID = "" : c.LossPreventionMasterKey = "MK" : c.LossPreventionSFMinTKCount = "1"
        c.Action = Charge.Command.Loss_Prevention_Token_Summary
        Assert.False(c.Process())
        Assert.Equal(22, c.ErrorCode)
        ' Adding the reseller ID lets the same summary request succeed.
        c.LossPreventionMasterResellerID = "R1"
        Assert.Contains(token, Run(c, Charge.Command.Loss_Prevention_Token_Summary).GetXMLResponse)
    End Sub

    <Fact>
    Public Sub LoyaltyFieldsGoWithASale()
        Dim c = ChargeTests.NewCharge()
        c.LoyaltyTokenID = "LTY77" : c.StoreID = "ST9"
        Run(c, Charge.Command.Credit_Sale, "4111111111111111", "50.00")
        Assert.Equal("LTY77", c.GetLoyaltyTokenID())
        Assert.Equal("ST9", c.GetStoreID())
        Assert.Equal("0.50", c.GetRewardAmount())
    End Sub

    <Fact>
    Public Sub SetupGivesADeviceKeyThatSalesAndLastTranUse()
        Dim c = ChargeTests.NewCharge()
        c.SerialNum = "123-456-789" : c.DevType = "MX915"
        ' Setup returns a 32-character device key. The terminal name joins DevType and the serial
        ' number with a hyphen.
        Dim key = Run(c, Charge.Command.Admin_Setup_Request_V2).GetDeviceKey()
        Assert.Equal(32, key.Length)
        Assert.Equal("MX915-123-456-789", c.GetTerminalName())
        Dim s = ChargeTests.NewCharge()
        ' With user ID and password emptied, the device key alone authorizes the sale.
        s.UserID = "" : s.UserPW = "" : s.DeviceKey = key
        Assert.Equal("CAPTURED", Run(s, Charge.Command.Credit_Sale, "4111111111111111", "2.00").GetResult())
        Dim l = ChargeTests.NewCharge()
        l.Action = Charge.Command.Last_Tran
        ' Last_Tran fails with 22 without a device key. With the key it returns the sale made
        ' under that key.
        Assert.False(l.Process())
        Assert.Equal(22, l.ErrorCode)
        l.DeviceKey = key
        Assert.Equal(s.GetTroutD(), Run(l, Charge.Command.Last_Tran).GetTroutD())
        ' With no DevType the pad's type goes out.
        c = ChargeTests.NewCharge()
        c.SerialNum = "123-456-789" : c.Device = Charge.DeviceType.ppdVerifone_Mx870
        ' With no DevType, the Mx870 device puts MX870 in the terminal name.
        Assert.Equal("MX870-123-456-789", Run(c, Charge.Command.Admin_Setup_Request_V2).GetTerminalName())
    End Sub

    <Fact>
    Public Sub DccSaleAndRateUpdate()
        Dim c = ChargeTests.NewCharge()
        c.DCCIndicator = "1"
        ' With DCC on, the rate 0.9150 turns 100.00 in currency 840 into 91.50 in currency 978.
        Run(c, Charge.Command.Credit_Sale, "4500000000000007", "100.00")
        Assert.Equal("840", c.GetDCCMerchantCurrency())
        Assert.Equal("978", c.GetDCCCustomerCurrency())
        Assert.Equal("0.9150", c.GetDCCRate())
        Assert.Equal("91.50", c.GetDCCCustomerAmount())
        c = RitaCharge()
        c.Modifier = "DCC_UPDATE"
        Run(c, Charge.Command.Batch_Inquiry)
        ' The update details run from STX and a sequence number to ETX. Each record in between is
        ' RS, one digit, FS, a rate, FS and a three-digit currency code.
        Assert.Matches("^\x02\d+(\x1E\d\x1C[\d.]+\x1C\d{3})+\x03$", c.GetDCCUpdateDetails())
        Assert.Contains(ChrW(30) & "2" & ChrW(28) & "0.9150" & ChrW(28) & "978", c.GetDCCUpdateDetails())
    End Sub

    <Fact>
    Public Sub SignatureIsStoredAgainstTheSale()
        Dim s = Run(Nothing, Charge.Command.Credit_Sale, "4111111111111111", "3.00")
        Dim c = ChargeTests.NewCharge()
        c.TroutD = s.GetTroutD() : c.SignatureData = "R0lGODlhAQABAAAAACw=" : c.MimeType = Charge.Mime_Type.png
        Assert.Equal("STORED", Run(c, Charge.Command.Credit_Store_Signature).GetResult())
        Assert.Contains("<SIGNATUREDATA>R0lGODlhAQABAAAAACw=</SIGNATUREDATA><MIMETYPE>image/png</MIMETYPE>", c.GetXMLRequest)
        ' A TroutD of "1" matches no sale, so storing returns ERROR while Process still returns
        ' True.
        c.TroutD = "1"
        Assert.Equal("ERROR", Run(c, Charge.Command.Credit_Store_Signature).GetResult())
    End Sub

    <Fact>
    Public Sub ProcessLogsAtTheChargesLevel()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim logFile = Path.Combine(dir, "SIMEvent.log")
        ' Deletes the log and any rolled copies, so the reads below see only this test's writes.
        For Each f In Directory.GetFiles(dir, "SIMEvent.log*") : File.Delete(f) : Next
        Dim c = ChargeTests.NewCharge()
        c.LoggingLevel = 2
        Run(c, Charge.Command.Credit_Sale, "4111111111111111", "4.00")
        Dim text = File.ReadAllText(logFile)
        Assert.Contains("Transaction Complete", text)
        Assert.Contains("Transaction Type: Credit_Sale", text)
        ' The logged request shows the card as its first six and last four digits.
        Assert.Contains("<ACCT_NUM>411111******1111</ACCT_NUM>", text)
        Assert.DoesNotContain("4111111111111111", text)
        ' The "Verify Processor Enter" entries are not written at level 2.
        Assert.DoesNotContain("Verify Processor Enter", text)
        ' Level 1 writes errors only.
        c.LoggingLevel = 1 : c.UserPW = ""
        Assert.False(c.Process())
        text = File.ReadAllText(logFile)
        Assert.Contains("ERROR 22", text)
        ' Only one "Transaction Type" line exists: the failed run at level 1 added its error but
        ' no transaction entry.
        Assert.Single(Regex.Matches(text, "Transaction Type"))
    End Sub

    <Fact>
    Public Sub OtherNvpTrackCheckAndTapiList()
        Dim c = ChargeTests.NewCharge()
        ' SetOtherNVP adds a name/value pair that goes out as an element of its own in the
        ' request.
        c.SetOtherNVP("LANE_ID", "7")
        Run(c, Charge.Command.Credit_Sale, "4111111111111111", "1.00")
        Assert.Contains("<LANE_ID>7</LANE_ID>", c.GetXMLRequest)
        ' A 16-digit number passes. A 17-digit number, or one with "=2512" appended, fails.
        Assert.True(c.ValidateTrackII("4111111111111111"))
        Assert.False(c.ValidateTrackII("41111111111111111"))
        Assert.False(c.ValidateTrackII("4111111111111111=2512"))
        Assert.Equal("SIM TAPI Modem", c.GetTAPIDeviceListAsString())
    End Sub
End Class
