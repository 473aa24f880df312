Imports System.Security.Cryptography

''' <summary>The device layer through PinPad, as Charge drives it, against the PIN pad stand-ins.</summary>
Public Class PinPadTests

    ''' <summary>
    ''' Field separator (character 28) that the MX command strings place between their parts, as in
    ''' the XSPV display command checked below.
    ''' </summary>
    Private Shared ReadOnly FS As String = ChrW(28)

    ''' <summary>
    ''' Polls cond until it is true or secs seconds pass. It is used for events raised on another
    ''' thread after a call has already returned.
    ''' </summary>
    Private Shared Function WaitFor(cond As Func(Of Boolean), secs As Double) As Boolean
        Return MxPadJobTests.WaitFor(cond, secs)
    End Function

    <Fact>
    Public Sub MxOverTcpSwipesTakesThePinAnAnswerAndASignature()
        Dim port = TestHost.ClosedPort()
        Dim sim = PinPadSim.PadSim.Start({"--family", "mx", "--tcp", port.ToString, "--delay", "100", "--quiet", "--keys", "Y,N"})
        Dim pad As New PinPad, swiped = False
        ' CardSwipe is raised after RequestCardSwipe has returned, so the test waits on this flag
        ' before reading the card.
        AddHandler pad.CardSwipe, Sub() swiped = True
        pad.Device = PinPad.DeviceType.ppdVerifone_Mx830
        pad.MxCommSetting = PinPad.MxCommType.IP
        pad.MxIPAddress = "127.0.0.1" : pad.MxPort = port.ToString : pad.TimeOut = "5"
        Try
            Assert.True(pad.Initialize())
            Assert.Equal("123456789", pad.RequestDeviceID())
            pad.RefreshDisplay("Hello")
            Assert.Contains("XSPV" & FS & "1" & FS & "CAPTION" & FS & "STRING" & FS & "Hello", sim.Received)
            Assert.True(pad.RequestCardSwipe(5))
            Assert.True(WaitFor(Function() swiped, 5))
            Assert.Equal("4111111111111111", pad.GetCard)
            Assert.Equal("1225", pad.GetExpDate)
            Assert.Equal("CUSTOMER/TEST", pad.GetMember)
            Assert.True(pad.Process())
            Assert.Matches("^[0-9A-F]{16}$", pad.GetPinBlock)
            Assert.Equal("FFFF9876543210000001", pad.GetKSN)
            Assert.True(pad.RequestAmountConfirmation("12.50"))
            Assert.False(pad.RequestAmountConfirmation("12.50"))
            Assert.True(pad.RequestCustomerSignature(5, ""))
            Assert.Equal("10,40;30,10;50,40;70,10;90,40", Text.Encoding.ASCII.GetString(Convert.FromBase64String(pad.GetSignatureData)))
        Finally
            sim.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Vx700OverSerialSwipesAndTakesThePin()
        Using pty As New MxPadJobTests.Pty
            Dim sim = PinPadSim.PadSim.Start({"--family", "vx700", "--serial", pty.B, "--delay", "100", "--quiet"})
            Dim pad As New PinPad, swiped = False
            AddHandler pad.CardSwipe, Sub() swiped = True
            pad.Device = PinPad.DeviceType.ppdVerifone_Vx700
            pad.ComPort = pty.A : pad.Baud = "9600" : pad.DataBits = "8" : pad.Parity = "N" : pad.TimeOut = "5"
            Try
                ' The pump raises DataReceived on the pad's port whenever bytes wait. It has to
                ' stay alive across every call that waits for a reply from the pad.
                Using New SerialPump(pad)
                    Assert.True(pad.Initialize())
                    Assert.True(pad.RequestCardSwipe(5))
                    Assert.True(WaitFor(Function() swiped, 5))
                    Assert.Equal("4111111111111111", pad.GetCard)
                    Assert.Equal("1225", pad.GetExpDate)
                    pad.Amount = "7.00"
                    Assert.True(pad.Process())
                    Assert.Matches("^[0-9A-F]{16}$", pad.GetPinBlock)
                    Assert.Equal("FFFF9876543210000001", pad.GetKSN)
                End Using
            Finally
                pad.ClosePort()
                sim.Stop()
            End Try
        End Using
    End Sub

    ''' <summary>An Interac pad (the SC5x control) as PinPad drives it; the customer comes from SIM_SC5X_* variables.</summary>
    Private Shared Function Sc5x(ParamArray env As String()) As PinPad
        ' env must hold name/value pairs: i steps by two and reads env(i + 1) as the value.
        For i = 0 To env.Length - 1 Step 2
            ' The customer's answers live in process-wide environment variables, so each test that
            ' sets them clears them in Finally.
            Environment.SetEnvironmentVariable("SIM_SC5X_" & env(i), env(i + 1))
        Next
        Dim pad As New PinPad
        pad.Device = PinPad.DeviceType.ppdVerifone_SC5000_Interac
        pad.ComPort = "COM1" : pad.Baud = "9600" : pad.DataBits = "8" : pad.Parity = "N"
        Assert.True(pad.Initialize())
        Return pad
    End Function

    Private Shared Sub ClearEnv()
        For Each n In {"TIP", "CASHBACK", "SURCHARGE", "CONFIRM", "PIN", "ACCOUNT", "CANCEL"}
            ' Setting a variable to Nothing removes it, so the next test starts with no answers
            ' preset.
            Environment.SetEnvironmentVariable("SIM_SC5X_" & n, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub Sc5xConfirmsTheAmountsAndItsCancelKeyEndsTheWait()
        Try
            ' The customer adds a tip of 250 and cashback of 2000 and declines the surcharge. The
            ' getters return those strings as given, and the declined surcharge reads back as "0".
            Dim pad = Sc5x("TIP", "250", "CASHBACK", "2000", "SURCHARGE", "N"), cancels = 0
            AddHandler pad.Cancel, Sub() cancels += 1
            Assert.True(pad.ConfirmTransData("12.50", PinPad.LanguageCode.English, True, True, True, "1.00", "5"))
            Assert.Equal("250", pad.GetTipAmount)
            Assert.Equal("2000", pad.GetCashBackAmount)
            Assert.Equal("0", pad.GetSurchargeFlag)
            Environment.SetEnvironmentVariable("SIM_SC5X_CONFIRM", "N")
            Dim t0 = Now
            ' With CONFIRM set to N the call fails well inside its 5-second timeout. It raises
            ' Cancel exactly once and leaves g_ErrorCode at 34.
            Assert.False(pad.ConfirmTransData("12.50", PinPad.LanguageCode.English, False, False, False, "", "5"))
            Assert.True((Now - t0).TotalSeconds < 3)
            Assert.True(WaitFor(Function() cancels = 1, 2))
            Assert.Equal(34, Global.SIM.Globals.g_ErrorCode)
        Finally
            ClearEnv()
        End Try
    End Sub

    ''' <summary>CBC-MAC under a triple-DES key, zero-padded, first 4 bytes as hex (the MAC the pad checks and gives).</summary>
    Private Shared Function Mac(keyHex As String, data As String) As String
        ' One byte per two hex digits, so each 32-digit key gives 16 bytes, a two-key triple-DES
        ' key.
        Dim key(keyHex.Length \ 2 - 1) As Byte
        For i = 0 To key.Length - 1 : key(i) = Convert.ToByte(keyHex.Substring(i * 2, 2), 16) : Next
        Dim des = TripleDES.Create()
        ' ECB with no padding makes each call encrypt exactly one 8-byte block. The CBC chaining
        ' is done by hand in the loop below.
        des.Mode = CipherMode.ECB : des.Padding = PaddingMode.None : des.Key = key
        ' chain starts as eight zero bytes, which acts as the initial vector.
        Dim bytes = Text.Encoding.ASCII.GetBytes(data), chain(7) As Byte
        For off = 0 To bytes.Length - 1 Step 8
            ' XORs the next block into the chain. A short last block XORs only the bytes it has,
            ' which is the same as zero padding: "KEYLOAD0001" has 11 bytes, taken as 8 and then
            ' 3.
            For i = 0 To Math.Min(7, bytes.Length - off - 1) : chain(i) = chain(i) Xor bytes(off + i) : Next
            chain = des.CreateEncryptor().TransformFinalBlock(chain, 0, 8)
        Next
        ' Keeps the first 4 bytes of the final block, giving 8 uppercase hex digits.
        Return BitConverter.ToString(chain, 0, 4).Replace("-", "")
    End Function

    <Fact>
    Public Sub Sc5xInteracRequestUsesTheLoadedKeys()
        Const TPK = "0123456789ABCDEFFEDCBA9876543210", TAK = "89ABCDEF0123456776543210FEDCBA98"
        Try
            Dim pad = Sc5x("PIN", "1234", "ACCOUNT", "2"), cancels = 0
            AddHandler pad.Cancel, Sub() cancels += 1
            ' An all-zero MAC is refused: the call still returns True, but the pad answers 01. The
            ' correct MAC over the same check data gets 00.
            Assert.True(pad.KeyLoadRequest(PinPad.LanguageCode.English, "00000000", TPK, TAK, "KEYLOAD0001"))
            Assert.Equal("01", pad.GetKeyLoadResponseCode)
            Assert.True(pad.KeyLoadRequest(PinPad.LanguageCode.English, Mac(TAK, "KEYLOAD0001"), TPK, TAK, "KEYLOAD0001"))
            Assert.Equal("00", pad.GetKeyLoadResponseCode)
            ' Once the keys are loaded, the pad MACs the message text under the TAK. The test
            ' recomputes that MAC with Mac to compare.
            Assert.True(pad.PerformInteracRequest(PinPad.LanguageCode.English, "0", "12.50", "4506445006931933", "SALE 12.50"))
            Assert.Matches("^[0-9A-F]{16}$", pad.GetPinBlock)
            Assert.Equal(Mac(TAK, "SALE 12.50"), pad.GetMacBlock)
            Assert.Equal("2", pad.GetDebitType)
            Assert.Equal("FFFF5C5000000001", pad.GetKSN)
            ' With CANCEL set to PIN, the customer cancels at the PIN prompt. The request fails
            ' fast and Cancel fires once.
            Environment.SetEnvironmentVariable("SIM_SC5X_CANCEL", "PIN")
            Dim t0 = Now
            Assert.False(pad.PerformInteracRequest(PinPad.LanguageCode.English, "0", "12.50", "4506445006931933", "SALE 12.50"))
            Assert.True((Now - t0).TotalSeconds < 3)
            Assert.True(WaitFor(Function() cancels = 1, 2))
        Finally
            ClearEnv()
        End Try
    End Sub
End Class
