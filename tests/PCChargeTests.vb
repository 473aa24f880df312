''' <summary>PCChargeAPI: the PCCharge request and its replies, against the host stand-in.</summary>
Public Class PCChargeTests

    Private Shared Function Sale(ByVal card As String) As PCChargeAPI
        Dim pcc As New PCChargeAPI
        pcc.Action = "1" : pcc.User = "pos1" : pcc.UserPW = "pw" : pcc.MerchantNumber = "M1" : pcc.Processor = "FDC"
        pcc.Card = card : pcc.ExpDate = "1230" : pcc.Amount = "10.00"
        Return pcc
    End Function

    <Fact>
    Public Sub SaleRequestCarriesTheSetFieldsWithCardDataMasked()
        ' The request opens with ACTION and carries the card in full. It holds only fields that
        ' were set, which is why the gift request below has just three elements.
        Dim xml = Sale("4111111111111111").BuildPCCXML()
        Assert.StartsWith("<XML_REQUEST><ACTION>1</ACTION>", xml)
        Assert.Contains("<ACCT_NUM>4111111111111111</ACCT_NUM>", xml)
        Assert.DoesNotContain("<TROUTD>", xml)
        ' MaskRequest hides the card number in the text that goes to the log, while the request
        ' sent to the host still carries it.
        Assert.DoesNotContain("4111111111111111", objLog.MaskRequest(xml))
        ' An object with nothing set builds "0" in place of XML.
        Assert.Equal("0", New PCChargeAPI().BuildPCCXML())
    End Sub

    <Fact>
    Public Sub GiftCommandRequest()
        Dim pcc As New PCChargeAPI
        pcc.Action = "28" : pcc.Card = "6035710000000000" : pcc.Amount = "50.00"
        Assert.Equal("<XML_REQUEST><ACTION>28</ACTION><ACCT_NUM>6035710000000000</ACCT_NUM><AMOUNT>50.00</AMOUNT></XML_REQUEST>", pcc.BuildPCCXML())
    End Sub

    <Fact>
    Public Sub HostApprovalAndDeclineParse()
        Dim pcc = Sale("4111111111111111")
        Assert.True(pcc.ParsePCCXML(SIMHost.PCChargeHost.Answer(pcc.BuildPCCXML())))
        Assert.Equal("CAPTURED", pcc.RespResult)
        Assert.NotEqual("", pcc.RespTroutD)
        Dim declined = Sale("4111111111111112")
        Assert.True(declined.ParsePCCXML(SIMHost.PCChargeHost.Answer(declined.BuildPCCXML())))
        Assert.Equal("DECLINED", declined.RespResult)
        ' Text that is not XML makes ParsePCCXML return False and sets ErrorCode to 20.
        Assert.False(declined.ParsePCCXML("not xml"))
        Assert.Equal(20, declined.ErrorCode)
    End Sub

    <Fact>
    Public Sub KeyLoadReplySplitsIntoKeys()
        Dim pcc As New PCChargeAPI
        ' The key-load reply is semicolon-separated NAME=value pairs, not XML. Parsing it also
        ' sets RespCommand to CMD_MAC, along with the four key fields.
        Assert.True(pcc.ParseOMCResponse("TPK=E21B;TAK=6834;MACBLOCK=3834F52D;MACDATA=FFFF98"))
        Assert.Equal("CMD_MAC", pcc.RespCommand)
        Assert.Equal("E21B", pcc.RespTPK)
        Assert.Equal("6834", pcc.RespTAK)
        Assert.Equal("3834F52D", pcc.RespMACBlock)
        Assert.Equal("FFFF98", pcc.RespMACData)
    End Sub

    <Fact>
    Public Sub ClearRespOnlyKeepsTheRequest()
        Dim pcc = Sale("4111111111111111")
        pcc.ParsePCCXML(SIMHost.PCChargeHost.Answer(pcc.BuildPCCXML()))
        ' Clear(True) empties only the reply fields, so the card survives. Clear() with no
        ' argument also wipes the request, so building falls back to "0".
        pcc.Clear(True)
        Assert.Equal("", pcc.RespResult)
        Assert.Equal("4111111111111111", pcc.Card)
        pcc.Clear()
        Assert.Equal("0", pcc.BuildPCCXML())
    End Sub
End Class
