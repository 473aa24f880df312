''' <summary>Canadian Interac debit and key loads through Charge, on the SC5x pad stand-in.</summary>
Public Class InteracTests

    Private Shared Function NewCharge(Optional pcc As Boolean = False, Optional device As Charge.DeviceType = Charge.DeviceType.ppdVerifone_SC5000_Interac) As Charge
        Dim c As New Charge
        c.ClearProps()
        c.PaymentEngine = If(pcc, Charge.PaymentSoftware.PCCharge, Charge.PaymentSoftware.RiTA_PAYware)
        c.CommMethod = Charge.CommType.IP
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port(If(pcc, "pcc", "rita")))
        c.UserID = "pos1" : c.UserPW = "secret" : c.ClientID = "100010001"
        If pcc Then c.Path = TestHost.PccFolder : c.MerchantNumber = "M1" : c.Processor = "GSAR"
        c.Timeout = 10 : c.SwipeTimeout = 5
        c.Device = device : c.ComPort = "COM1"
        Assert.True(c.InitalizePinPad())
        Return c
    End Function

    Private Shared Function Run(c As Charge, cmd As Charge.Command, amount As String, Optional troutd As String = "") As Charge
        c.Action = cmd : c.Amount = amount : c.TroutD = troutd
        Assert.True(c.Process(), c.ErrorDescription)
        Return c
    End Function

    Private Shared Sub Pad(name As String, value As String)
        Environment.SetEnvironmentVariable("SIM_SC5X_" & name, value)
    End Sub

    Private Shared Function Pointer() As String
        Return If(File.Exists("DeviceExt.txt"), File.ReadAllText("DeviceExt.txt").Trim(), "")
    End Function

    ''' <summary>Runs body in a folder of its own (DeviceExt.txt is read from the current one), with no
    ''' key pointer yet and a customer who swipes and enters a PIN.</summary>
    Private Shared Sub OnPad(body As Action)
        Dim old = Environment.CurrentDirectory
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sim-interac-" & Diagnostics.Process.GetCurrentProcess().Id)).FullName
        Environment.CurrentDirectory = dir
        Pad("TRACK", "4506445006931933=2512101") : Pad("PIN", "1234")
        Try
            File.Delete("DeviceExt.txt")
            body()
        Finally
            Environment.CurrentDirectory = old
            Directory.Delete(dir, True)
            For Each name In {"TRACK", "PIN", "KEYLOAD_CODE", "TIP", "SURCHARGE", "CONFIRM"}
                Pad(name, Nothing)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub RitaSaleReturnAndVoidWithMac()
        OnPad(Sub()
                  Dim sale = Run(NewCharge(), Charge.Command.Debit_Sale, "12.50")
                  Assert.Equal("CAPTURED", sale.GetResult())
                  Dim first = Pointer()
                  Assert.NotEqual("", first)
                  Assert.Equal("CAPTURED", Run(NewCharge(), Charge.Command.Debit_Return, "5.00").GetResult())
                  ' The host rotates the keys on this third MAC_UPDATE: the pad loads them and the new pointer is kept.
                  Assert.Equal("VOIDED", Run(NewCharge(), Charge.Command.Debit_Void, "12.50", sale.GetTroutD()).GetResult())
                  Assert.NotEqual(first, Pointer())
                  Assert.Equal("CAPTURED", Run(NewCharge(), Charge.Command.Debit_Sale, "3.00").GetResult())
                  ' The next rotation the pad refuses, while the host still knows the old pointer: the
                  ' captured sale is reversed under the unchanged pointer, and that is the answer.
                  Run(NewCharge(), Charge.Command.Debit_Sale, "4.00")
                  Dim kept = Pointer()
                  TestHost.Host.Ledger.KeepOldKeys = True : Pad("KEYLOAD_CODE", "01")
                  Try
                      Assert.Equal("VOIDED", Run(NewCharge(), Charge.Command.Debit_Sale, "6.00").GetResult())
                  Finally
                      TestHost.Host.Ledger.KeepOldKeys = False
                  End Try
                  Assert.Equal(kept, Pointer())
              End Sub)
    End Sub

    <Fact>
    Public Sub RitaDeclinesRefusedKeysAndForcedKeyLoad()
        OnPad(Sub()
                  Assert.Equal("DECLINED", Run(NewCharge(), Charge.Command.Debit_Sale, "1000.00").GetResult())
                  ' A changed pointer whose keys the pad refuses: the captured sale is reversed, the pointer kept.
                  File.WriteAllText("DeviceExt.txt", "9999")
                  Pad("KEYLOAD_CODE", "01")
                  Dim c = Run(NewCharge(), Charge.Command.Debit_Sale, "8.00")
                  Assert.Equal("VOIDED", c.GetResult())
                  Assert.Equal("9999", Pointer())
                  Pad("KEYLOAD_CODE", Nothing)
                  Assert.Equal("CAPTURED", Run(NewCharge(), Charge.Command.Debit_Sale, "9.00").GetResult())
                  Assert.NotEqual("9999", Pointer())
                  ' The host has lost the terminal's keys: it asks for a key load.
                  Dim before = Pointer()
                  TestHost.Host.Ledger.Keys.Clear()
                  Run(NewCharge(), Charge.Command.Debit_Sale, "10.00")
                  Assert.NotEqual(before, Pointer())
                  Assert.Equal("CAPTURED", Run(NewCharge(), Charge.Command.Debit_Sale, "11.00").GetResult())

                  c = NewCharge()
                  c.DeviceKey = "UNKNOWN"
                  c.Action = Charge.Command.Debit_Sale : c.Amount = "4.00"
                  Assert.False(c.Process())
                  Assert.Equal(37, c.ErrorCode)
                  Pad("SURCHARGE", "N")
                  c = NewCharge()
                  c.PromptForSurchargeConfirmation = True : c.Surcharge = "1.00"
                  c.Action = Charge.Command.Debit_Sale : c.Amount = "4.00"
                  Assert.False(c.Process())
                  Assert.Equal(34, c.ErrorCode)
                  ' With the tip prompt on, an amount refused on the pad leaves no tip: the sale ends False.
                  Pad("SURCHARGE", Nothing) : Pad("CONFIRM", "N")
                  c = NewCharge()
                  c.PromptForTip = True
                  c.Action = Charge.Command.Debit_Sale : c.Amount = "4.00"
                  Assert.False(c.Process())
              End Sub)
    End Sub

    <Fact>
    Public Sub PccSaleWithTipReturnAndVoidThroughFileDrop()
        OnPad(Sub()
                  Pad("TIP", "250")
                  Dim sale = NewCharge(True, Charge.DeviceType.ppdVerifone_Vx810_Interac)
                  sale.PromptForTip = True
                  Run(sale, Charge.Command.Debit_Sale, "10.00")
                  Assert.Equal("CAPTURED", sale.GetResult())
                  Assert.Contains("<AMOUNT>12.50</AMOUNT>", sale.GetXMLRequest())
                  Assert.Contains("<GRATUITYAMOUNT>2.50</GRATUITYAMOUNT>", sale.GetXMLRequest())
                  ' The key load before the first sale marks the pad's record initialised (KSNInitialized, 24th byte).
                  Assert.Equal("1", File.ReadAllText(Path.Combine(TestHost.PccFolder, "GSARDebitMsg.txt")).Substring(23, 1))
                  Assert.Equal("CAPTURED", Run(NewCharge(True), Charge.Command.Debit_Return, "5.00").GetResult())
                  Assert.Equal("VOIDED", Run(NewCharge(True), Charge.Command.Debit_Void, "10.00", sale.GetTroutD()).GetResult())
              End Sub)
    End Sub

    <Fact>
    Public Sub KeyLoadRequestOnRitaAndPcc()
        OnPad(Sub()
                  Dim c = NewCharge(device:=Charge.DeviceType.ppdVerifone_Vx810_Duet_Interac)
                  Assert.True(c.KeyLoadRequest())
                  Assert.NotEqual("", Pointer())
                  Dim p = NewCharge(True, Charge.DeviceType.ppdVerifone_Vx810_Duet_Interac)
                  Assert.True(p.KeyLoadRequest())
                  Assert.Equal("APPROVED", p.GetResult())
              End Sub)
    End Sub

    <Fact>
    Public Sub RefusedKeyLoadGivesError38()
        OnPad(Sub()
                  Pad("KEYLOAD_CODE", "01")
                  Dim c = NewCharge()
                  Assert.False(c.KeyLoadRequest())
                  Assert.Equal(38, c.ErrorCode)
                  Assert.Equal("", Pointer())
                  ' PCCharge is told the pad's own code.
                  Dim p = NewCharge(True)
                  Assert.False(p.KeyLoadRequest())
                  Assert.Equal(38, p.ErrorCode)
                  Assert.Equal("01", p.GetRespCode())
                  Pad("KEYLOAD_CODE", Nothing)
                  c.ClearProps()
                  c.ClientID = ""
                  Assert.False(c.KeyLoadRequest())
                  Assert.Equal(38, c.ErrorCode)
              End Sub)
    End Sub
End Class
