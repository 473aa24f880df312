''' <summary>J24 USB HID and J25 OPOS card readers, alone and through Charge.</summary>
Public Class CardReaderTests
    Private Const Stripe As String = "%B4111111111111111^DOE/JOHN^2512101?;4111111111111111=2512101?"

    ''' <summary>
    ''' Sets or, with Nothing, removes the named process environment variable. The tests put a
    ''' stripe under a SIM_ name before a read and remove it so that the next read finds nothing and
    ''' times out.
    ''' </summary>
    Private Shared Sub Swipe(ByVal name As String, ByVal stripe As String)
        Environment.SetEnvironmentVariable(name, stripe)
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 5 seconds and returns quietly on timeout, so the assertion that
    ''' follows is what reports a read that never came.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(5)
        Do Until done() OrElse Now > deadline : Threading.Thread.Sleep(50) : Loop
    End Sub

    ''' <summary>
    ''' ClearProps first, so no card or result from the previous job carries over. No card is set,
    ''' so Process has to take the card from the reader.
    ''' </summary>
    Private Shared Function Sale(ByVal c As Charge) As Boolean
        c.ClearProps()
        c.Action = Charge.Command.Credit_Sale : c.Amount = "5.00"
        Return c.Process()
    End Function

    <Fact>
    Public Sub UsbReaderReadsASwipeAndReportsBadReadAndTimeout()
        ' The handlers only count events; the assertions compare these counters after each
        ' request.
        Dim usb As New USB_HID, errors = 0, swipes = 0
        AddHandler usb.USBError, Sub() errors += 1
        AddHandler usb.CardSwipe, Sub() swipes += 1
        Try
            ' listed with a keyboard plugged in, then again once it is gone
            Swipe("SIM_HID_KEYBOARD", "1")
            ' The keyboard is listed first, so index 0 below is the swipe reader only once the
            ' keyboard is gone.
            Assert.Equal(New Object() {"USB Keyboard (HID)", "USB Swipe Reader (HID)"}, usb.GetDeviceList())
            Swipe("SIM_HID_KEYBOARD", Nothing)
            Assert.Equal(New Object() {"USB Swipe Reader (HID)"}, usb.GetDeviceList())
            usb.USBDeviceListIndex = 0
            Swipe("SIM_HID_SWIPE", Stripe)
            usb.RequestCardSwipe(3)
            Assert.Equal(1, swipes)
            Assert.Equal("4111111111111111", usb.GetCard)
            ' The stripe's expiry field 2512, written year then month, comes back month then year
            ' as 1225.
            Assert.Equal("1225", usb.GetExpDate)
            Assert.Equal("DOE/JOHN", usb.GetMember)
            Swipe("SIM_HID_SWIPE", "no track here")
            usb.RequestCardSwipe(3)
            ' A stripe with no track raises USBError rather than CardSwipe.
            Assert.Equal(1, errors)
            Assert.Equal(20, g_ErrorCode)
            ' With nothing to read, the 2-second request ends in a timeout. Task.Run with a
            ' 10-second wait stops a hung call from hanging the test.
            Swipe("SIM_HID_SWIPE", Nothing)
            ' The read the timeout leaves behind cannot be aborted; the call still returns.
            Assert.True(Threading.Tasks.Task.Run(Sub() usb.RequestCardSwipe(2)).Wait(10000))
            ' The count is 2 because both the bad read and the timeout raised USBError.
            Assert.Equal(2, errors)
            Assert.Equal(36, g_ErrorCode)
        Finally
            Swipe("SIM_HID_SWIPE", Nothing)
            Swipe("SIM_HID_KEYBOARD", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub OposReaderDeliversASwipeAndTimesOut()
        ' ActivateMSR returns once the reader is on. The stripe arrives later through CardSwipe as
        ' a Hashtable, hence WaitFor.
        Dim msr As New OPOSHandler.OPOS_MSR, got As Hashtable = Nothing, timeouts = 0
        AddHandler msr.CardSwipe, Sub(v) got = v
        AddHandler msr.SwipeTimout, Sub() timeouts += 1
        msr.DeviceName = "MSR1" : msr.TimeOut = "1"
        Try
            Swipe("SIM_OPOS_SWIPE", Stripe)
            Assert.True(msr.ActivateMSR(Nothing).Result)
            WaitFor(Function() got IsNot Nothing)
            Assert.Equal("4111111111111111", got("ACCOUNT"))
            Assert.Equal("1225", got("EXPDATE"))
            Assert.Equal("DOE/JOHN", got("MEMBER"))
            ' TRACKII is track 2 without the leading ";" and the trailing "?".
            Assert.Equal("4111111111111111=2512101", got("TRACKII"))
            Swipe("SIM_OPOS_SWIPE", Nothing)
            ' The second activation has no stripe to deliver, so only SwipeTimout fires.
            Assert.True(msr.ActivateMSR(Nothing).Result)
            WaitFor(Function() timeouts > 0)
            Assert.Equal(1, timeouts)
            Assert.Equal(36, g_ErrorCode)
        Finally
            ' Turns the reader off in Finally so that other tests do not find it still active.
            msr.DeactivateMSR(Nothing)
            Swipe("SIM_OPOS_SWIPE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ChargeReadsTheUsbReader()
        Dim c = ChargeTests.NewCharge(), swipes = 0, errors = 0
        AddHandler c.CardSwipe, Sub() swipes += 1
        AddHandler c.Err, Sub() errors += 1
        ' ppdNONE leaves no pin pad, so the card has to come from the USB reader.
        c.Device = Charge.DeviceType.ppdNONE
        c.UseUSBCardReader = True : c.USBDeviceIndex = 0 : c.SwipeTimeout = 2
        Try
            ' The caller has not listed the devices first.
            Swipe("SIM_HID_SWIPE", Stripe)
            ' The cardholder name appears in the request only because Process took it from the
            ' stripe.
            Assert.True(Sale(c))
            Assert.Equal("CAPTURED", c.GetResult())
            Assert.Contains("<CARDHOLDER>DOE/JOHN</CARDHOLDER>", c.GetXMLRequest)
            Assert.True(c.RequestCardSwipe())
            ' The count is 2 because Process and RequestCardSwipe each raised CardSwipe once.
            Assert.Equal(2, swipes)
            ' Through Charge the account number comes back masked, unlike USB_HID's own GetCard.
            Assert.Equal("************1111", c.GetCard)
            Assert.Equal("1225", c.GetExpDate)
            Assert.Equal("DOE/JOHN", c.GetMember)
            Assert.Equal("USB Swipe Reader (HID)", c.GetUSBDeviceListAsString())
            ' A bad read ends Process with the reader's error, not a swipe timeout.
            Swipe("SIM_HID_SWIPE", "no track here")
            Assert.False(Sale(c))
            Assert.Equal(20, c.ErrorCode)
            Swipe("SIM_HID_SWIPE", Nothing)
            Assert.False(Sale(c))
            Assert.Equal(36, c.ErrorCode)
            ' Err was raised once for the bad read and once for the timeout.
            Assert.Equal(2, errors)
        Finally
            Swipe("SIM_HID_SWIPE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ChargeReadsTheOposReaderNamedInSIMData()
        Dim xml = Path.Combine(Path.GetDirectoryName(GetType(Charge).Assembly.Location), "SIMData.xml")
        Dim saved = File.ReadAllText(xml)
        Try
            ' Names an OPOS reader in SIMData.xml next to the Charge assembly. Neither a pin pad
            ' nor a USB reader is set, so Charge turns to this reader.
            File.WriteAllText(xml, saved.Replace("</SIMData>", "<NCR><MSR name=""MSR1""/></NCR></SIMData>"))
            Dim c = ChargeTests.NewCharge(), swipes = 0
            AddHandler c.CardSwipe, Sub() swipes += 1
            c.Device = Charge.DeviceType.ppdNONE : c.SwipeTimeout = 2
            Swipe("SIM_OPOS_SWIPE", Stripe)
            ' RequestCardSwipe returns before the swipe is delivered, so the test waits for the
            ' event.
            Assert.True(c.RequestCardSwipe())
            WaitFor(Function() swipes = 1)
            Assert.Equal("************1111", c.GetCard)
            Assert.Equal("1225", c.GetExpDate)
            Assert.Equal("DOE/JOHN", c.GetMember)
            ' Process waits for the swipe and sends the sale.
            Assert.True(Sale(c))
            Assert.Equal(2, swipes)
            Assert.Equal("CAPTURED", c.GetResult())
            Swipe("SIM_OPOS_SWIPE", Nothing)
            Assert.False(Sale(c))
            Assert.Equal(36, c.ErrorCode)
        Finally
            ' Puts the original SIMData.xml back even when an assertion fails, so other tests see
            ' the file unchanged.
            File.WriteAllText(xml, saved)
            Swipe("SIM_OPOS_SWIPE", Nothing)
        End Try
    End Sub
End Class
