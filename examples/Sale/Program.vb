' A credit sale through IPCharge over HTTP.
'   mono Sale.exe URL [CARD] [AMOUNT]
Module Program
    Sub Main(ByVal args As String())
        Dim charge As New SIM.Charge
        charge.PaymentEngine = SIM.Charge.PaymentSoftware.IPCharge
        charge.CommMethod = SIM.Charge.CommType.URL
        ' Arguments are read by position, so a card can be given only after a URL, and an amount
        ' only after both. Any argument left out takes the default written beside it.
        charge.URL = If(args.Length > 0, args(0), "http://127.0.0.1:9101/ipcharge")
        charge.UserID = "user"
        charge.UserPW = "secret"
        charge.ClientID = "100010001"
        charge.Action = SIM.Charge.Command.Credit_Sale
        charge.Card = If(args.Length > 1, args(1), "4111111111111111")
        charge.ExpDate = "1230"
        charge.Amount = If(args.Length > 2, args(2), "12.50")
        ' The result, auth code and TROUTD are read only after Process returns True. On False,
        ' ErrorDescription is printed instead.
        If charge.Process() Then
            Console.WriteLine("Result: " & charge.GetResult())
            Console.WriteLine("Auth code: " & charge.GetAuthCode())
            Console.WriteLine("TROUTD: " & charge.GetTroutD())
        Else
            Console.WriteLine("Failed: " & charge.ErrorDescription)
        End If
    End Sub
End Module
