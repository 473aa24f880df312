''' <summary>J16-J21 through Charge on the serial pads: PP1000SE, VSP200, Vx700 and PinPad's own path.</summary>
Public Class SerialPadJobTests
    ''' <summary>
    ''' Track data passed to debit sales, so the card comes from the Track property rather than from
    ''' a swipe on the pad.
    ''' </summary>
    Private Const Track As String = "4111111111111111=25121011234567890000"

    ''' <summary>A socat pty pair with the pad stand-in on one end and a Charge on the other.</summary>
    Private Class Pad
        Implements IDisposable
        Public ReadOnly Charge As Charge
        Public ReadOnly Sim As PinPadSim.PadSim
        ''' <summary>
        ''' Event handlers bump these counters on whatever thread raises the events, while the test
        ''' thread polls them.
        ''' </summary>
        Public Swipes, Cancels, Errs As Integer
        Private ReadOnly m_Socat As Diagnostics.Process
        Private ReadOnly m_Dir As String
        Private ReadOnly m_Pump As SerialPump

        Public Sub New(ByVal device As Charge.DeviceType, ByVal family As String, ParamArray args As String())
            ' A unique temp directory per pad keeps concurrent tests from sharing pty link names.
            Dim dir = Path.Combine(Path.GetTempPath(), "simpad" & Guid.NewGuid().ToString("N"))
            m_Dir = dir
            Directory.CreateDirectory(dir)
            ' socat makes two linked raw ptys with echo off and exposes them as the links A and B
            ' in that directory.
            m_Socat = Diagnostics.Process.Start("socat", "pty,raw,echo=0,link=" & dir & "/A pty,raw,echo=0,link=" & dir & "/B")
            ' The links appear asynchronously, so the constructor waits until both exist. The loop
            ' has no time limit.
            Do Until File.Exists(dir & "/A") AndAlso File.Exists(dir & "/B") : Threading.Thread.Sleep(20) : Loop
            Dim a As New List(Of String) From {"--family", family, "--serial", dir & "/B", "--delay", "100", "--quiet"}
            a.AddRange(args)
            Sim = PinPadSim.PadSim.Start(a.ToArray())
            Charge = ChargeTests.NewCharge()
            ' Charge opens A. The 2-second SwipeTimeout is what the no-swipe cases run into.
            Charge.Device = device : Charge.ComPort = dir & "/A" : Charge.SwipeTimeout = 2
            Charge.Baud = "9600" : Charge.DataBits = "8" : Charge.Parity = "N"
            AddHandler Charge.CardSwipe, Sub() Swipes += 1
            AddHandler Charge.Cancel, Sub() Cancels += 1
            AddHandler Charge.Err, Sub() Errs += 1
            ' The pump starts before InitalizePinPad, because the pad's replies only reach Charge
            ' through DataReceived.
            m_Pump = New SerialPump(Charge)
            Assert.True(Charge.InitalizePinPad())
        End Sub

        ''' <summary>A sale of 5.00 with the card left to the pad unless a track is given.</summary>
        Public Function Sale(ByVal action As Charge.Command, Optional ByVal track As String = Nothing) As Boolean
            ' A track of Nothing leaves the card to the pad's swipe. A given track skips the
            ' swipe.
            Charge.Action = action : Charge.Amount = "5.00" : Charge.Track = track
            Return Charge.Process()
        End Function

        Public Function Shown(ByVal text As String) As Boolean
            Return Array.Exists(Sim.Received(), Function(r) r.Contains(text))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Pump.Dispose()
            Charge.Shutdown()
            Sim.Stop()
            m_Socat.Kill()
            m_Socat.WaitForExit()
            Directory.Delete(m_Dir, True)
        End Sub
    End Class

    ''' <summary>J16: the pad starts (with its serial number where it reports one), shows text, clears and shuts down.</summary>
    <Theory>
    <InlineData(Charge.DeviceType.ppdVerifone_1000, "pp1000se", "", "Z2" & ChrW(26) & "HELLO", True)>
    <InlineData(Charge.DeviceType.ppdVerifone_VSP200, "vsp200", "123456789", "72", True)>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx700, "vx700", "123456789", "Z2" & ChrW(26) & "Hello", False)>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx810, "pinpad", "123456789", "Z2" & ChrW(26) & "Hello", True)>
    Public Sub PadStartsShowsTextAndShutsDown(ByVal device As Charge.DeviceType, ByVal family As String, ByVal serial As String, ByVal shown As String, ByVal clears As Boolean)
        Using p As New Pad(device, family)
            Dim c = p.Charge
            ' Appending "" turns a Nothing serial into "", so the PP1000SE row, which reports no
            ' serial number, compares equal.
            Assert.Equal(serial, c.SerialNum & "")
            c.RefreshDisplay("Hello")
            ' ResetPPDisplay returns False only on the Vx700 row.
            Assert.Equal(clears, c.ResetPPDisplay())
            ' Each row names the exact display command its family received. The PP1000SE shows the
            ' text uppercased and the VSP200 sends "72".
            Assert.True(p.Shown(shown))
            c.Shutdown()
            ' Shutdown clears IsInitialized. Dispose calls Shutdown again afterwards.
            Assert.False(c.IsInitialized)
        End Using
    End Sub

    <Fact>
    Public Sub Vx810DuetPrintsTheReceipt()
        Using p As New Pad(Charge.DeviceType.ppdVerifone_Vx810_Duet, "pinpad")
            p.Charge.PrintReceipt("TOTAL 5.00")
            ' PrintReceipt sends the text after S4000 and a field separator.
            Assert.True(p.Shown("S4000" & ChrW(28) & "TOTAL 5.00"))
        End Using
    End Sub

    ''' <summary>J17: a swipe asked for by RequestCardSwipe and inside Process, then a swipe timeout.</summary>
    <Theory>
    <InlineData(Charge.DeviceType.ppdVerifone_VSP200, "vsp200")>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx700, "vx700")>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx810, "pinpad")>
    Public Sub SwipeFillsTheCardAndTimesOut(ByVal device As Charge.DeviceType, ByVal family As String)
        Using p As New Pad(device, family)
            Dim c = p.Charge
            ' RequestCardSwipe returns before the card arrives; the card comes with the CardSwipe
            ' event, hence the wait of up to 3 seconds.
            Assert.True(c.RequestCardSwipe())
            Dim deadline = Now.AddSeconds(3)
            Do Until p.Swipes = 1 OrElse Now > deadline : Threading.Thread.Sleep(50) : Loop
            ' GetCard returns the number masked to its last four digits.
            Assert.Equal("************1111", c.GetCard)
            Assert.Equal("1225", c.GetExpDate)
            Assert.Equal("CUSTOMER/TEST", c.GetMember)
            ' ClearProps empties the swiped card, so the Process that follows asks for a second
            ' swipe and Swipes reaches 2.
            c.ClearProps()
            Assert.True(p.Sale(Charge.Command.Credit_Sale))
            Assert.Equal(2, p.Swipes)
            Assert.Equal("CAPTURED", c.GetResult())
        End Using
        Using p As New Pad(device, family, "--no-swipe")
            Assert.False(p.Sale(Charge.Command.Credit_Sale))
            Assert.Equal(36, p.Charge.ErrorCode)
        End Using
        If family <> "vsp200" Then Return
        ' a card without track 1: the VSP200 reports it with code 01
        Using p As New Pad(device, family, "--track1", "")
            Assert.True(p.Charge.RequestCardSwipe())
            Dim deadline = Now.AddSeconds(3)
            Do Until p.Swipes = 1 OrElse Now > deadline : Threading.Thread.Sleep(50) : Loop
            Assert.Equal("************1111", p.Charge.GetCard)
            Assert.True(p.Sale(Charge.Command.Credit_Sale))
            Assert.Equal("CAPTURED", p.Charge.GetResult())
        End Using
    End Sub

    ''' <summary>J18: manual entry where the pad offers it; the PIN of a debit sale, its block and KSN in the
    ''' request; the customer cancelling the PIN.</summary>
    <Theory>
    <InlineData(Charge.DeviceType.ppdVerifone_1000, "pp1000se", False, True)>
    <InlineData(Charge.DeviceType.ppdVerifone_VSP200, "vsp200", True, False)>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx700, "vx700", True, True)>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx810, "pinpad", True, True)>
    Public Sub ManualEntryAndPinEntry(ByVal device As Charge.DeviceType, ByVal family As String, ByVal manual As Boolean, ByVal pin As Boolean)
        ' The keys feed manual entry with the card number and then the expiry.
        Using p As New Pad(device, family, "--keys", "4111111111111111,1230")
            Dim c = p.Charge
            If manual Then
                Assert.True(c.RequestManualCardEntry())
                Assert.Equal("************1111", c.GetCard)
                Assert.Equal("1230", c.GetExpDate)
            End If
            If pin Then
                ' A debit sale given a Track still takes the PIN from the pad. GetXMLRequest shows
                ' the 20-character KSN and 16-character PIN block as asterisks.
                Assert.True(p.Sale(Charge.Command.Debit_Sale, Track))
                Assert.Equal("CAPTURED", c.GetResult())
                Assert.Contains("<KEY_SERIAL_NUMBER>" & StrDup(20, "*"c) & "</KEY_SERIAL_NUMBER><PIN_BLOCK>" & StrDup(16, "*"c) & "<", c.GetXMLRequest)
            End If
        End Using
        If Not pin Then Return
        ' With --pin C the customer cancels at the PIN prompt, and Process fails with 34.
        Using p As New Pad(device, family, "--pin", "C")
            Assert.False(p.Sale(Charge.Command.Debit_Sale, Track))
            Assert.Equal(34, p.Charge.ErrorCode)
        End Using
        If family <> "vx700" Then Return
        ' The cashier's cancel during a PIN that never comes returns once the pad's 30-second PIN wait ends.
        Using p As New Pad(device, family, "--pin", "T")
            ' One second in, the cashier's cancel is issued from another thread while Process
            ' waits for a PIN that never comes.
            Dim cancel = Threading.Tasks.Task.Delay(1000).ContinueWith(Function(t) p.Charge.CancelTransaction())
            Dim sale = Threading.Tasks.Task.Run(Function() p.Sale(Charge.Command.Debit_Sale, Track))
            ' Both tasks must finish: the sale within 60 seconds, covering the pad's own PIN wait,
            ' and then the cancel.
            Assert.True(sale.Wait(60000) AndAlso cancel.Wait(5000))
            Assert.False(sale.Result)
        End Using
    End Sub

    ''' <summary>J19: payment type (Vx810), cashback and amount confirmation inside Process; the customer
    ''' rejecting the amount.</summary>
    <Theory>
    <InlineData(Charge.DeviceType.ppdVerifone_1000, "pp1000se", "Y,10.00,Y", "N")>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx810, "pinpad", "DEBIT,Y,10.00,Y", "CREDIT,N")>
    Public Sub CustomerPromptsShapeTheSale(ByVal device As Charge.DeviceType, ByVal family As String, ByVal keys As String, ByVal reject As String)
        ' Only the Vx810 row prompts for payment type, so its key list starts with that answer.
        Dim payType = family = "pinpad"
        Using p As New Pad(device, family, "--keys", keys)
            Dim c = p.Charge
            c.PromptForPaymentType = payType : c.EnableCredit = True : c.EnableDebit = True
            c.PromptForCashback = True : c.CashbackLimit = "40.00" : c.PromptForAmountConfirmation = True
            ' On the Vx810 a Credit_Sale becomes debit through the customer's choice, while the
            ' PP1000SE row starts as a debit sale. Either way the request carries DEBIT.
            Assert.True(p.Sale(If(payType, Charge.Command.Credit_Sale, Charge.Command.Debit_Sale), Track))
            Assert.Equal("CAPTURED", c.GetResult())
            Assert.Contains("<PAYMENT_TYPE>DEBIT</PAYMENT_TYPE>", c.GetXMLRequest)
            Assert.Contains("<CASHBACK_AMNT>10.00</CASHBACK_AMNT>", c.GetXMLRequest)
            ' The customer takes 10.00 cashback and confirms, so the amount shown is the 5.00 sale
            ' plus cashback, 15.00.
            Assert.True(p.Shown("15.00"))
        End Using
        ' The reject keys answer N at the amount prompt (after CREDIT on the Vx810), giving code
        ' 34 and its description.
        Using p As New Pad(device, family, "--keys", reject)
            p.Charge.PromptForPaymentType = payType : p.Charge.EnableCredit = True : p.Charge.EnableDebit = True
            p.Charge.PromptForAmountConfirmation = True
            Assert.False(p.Sale(Charge.Command.Credit_Sale, Track))
            Assert.Equal(34, p.Charge.ErrorCode)
            Assert.Equal("Customer rejected the transaction amount", p.Charge.ErrorDescription)
        End Using
    End Sub

    ''' <summary>J21: the cashier's CancelTransaction during the swipe wait, and the customer's cancel key.</summary>
    <Theory>
    <InlineData(Charge.DeviceType.ppdVerifone_VSP200, "vsp200")>
    <InlineData(Charge.DeviceType.ppdVerifone_Vx700, "vx700")>
    <InlineData(Charge.DeviceType.ppdVerifone_SC5000, "pinpad")>
    Public Sub CashierAndCustomerCancelTheSwipe(ByVal device As Charge.DeviceType, ByVal family As String)
        Using p As New Pad(device, family, "--no-swipe")
            ' The timer fires once after 500 ms (its period is -1) and cancels from another thread
            ' during the swipe wait.
            Dim cancel As New Threading.Timer(Sub() p.Charge.CancelTransaction(), Nothing, 500, -1)
            Assert.False(p.Sale(Charge.Command.Credit_Sale))
            Assert.Equal(34, p.Charge.ErrorCode)
        End Using
        ' With --cancel the customer presses cancel during the swipe wait, which raises Cancel
        ' once and fails with 34.
        Using p As New Pad(device, family, "--cancel")
            Assert.False(p.Sale(Charge.Command.Credit_Sale))
            Assert.Equal(34, p.Charge.ErrorCode)
            Assert.Equal(1, p.Cancels)
            ' the swipe wait ended with the cancel: no timeout comes after it
            Threading.Thread.Sleep(3000)
            Assert.Equal(0, p.Errs)
        End Using
    End Sub

End Class
