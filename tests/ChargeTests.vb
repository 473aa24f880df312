''' <summary>Charge, as the point-of-sale program uses it, against the host stand-in.</summary>
Public Class ChargeTests

    ''' <summary>A Charge set up for IPCharge over HTTP with the stand-in's credentials.</summary>
    Friend Shared Function NewCharge() As Charge
        Dim c As New Charge
        c.PaymentEngine = Charge.PaymentSoftware.IPCharge
        c.CommMethod = Charge.CommType.URL
        c.URL = TestHost.Url("http")
        c.UserID = "user" : c.UserPW = "secret" : c.ClientID = "100010001"
        c.Timeout = 10
        Return c
    End Function

    <Fact>
    Public Sub CreditSaleComesBackApproved()
        Dim c = NewCharge()
        c.Action = Charge.Command.Credit_Sale
        c.Card = "4111111111111111" : c.ExpDate = "1230" : c.Amount = "12.50"
        Assert.True(c.Process())
        Assert.Equal("CAPTURED", c.GetResult())
        Assert.NotEqual("", c.GetAuthCode())
        Assert.NotEqual("", c.GetTroutD())
        ' A whole amount passes, and so does "." under a culture that writes a comma: the host reads
        ' "." whatever the culture, so there "12,50" is refused rather than sent.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            For Each amount In {"5", "12.50", "12,50"}
                c.ClearProps() : c.Action = Charge.Command.Credit_Sale
                c.Card = "4111111111111111" : c.ExpDate = "1230" : c.Amount = amount
                Assert.Equal(amount <> "12,50", c.Process())
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
