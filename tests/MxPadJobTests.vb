Imports System.Text.RegularExpressions

''' <summary>The pad jobs of Charge on the MX family, over TCP and over serial, against the pad and host stand-ins.</summary>
Public Class MxPadJobTests

    ''' <summary>A socat pty pair: the library opens A, the pad stand-in B.</summary>
    Friend Class Pty
        Implements IDisposable
        ''' <summary>
        ''' A and B are links inside a private temporary folder, which socat points at the two ends
        ''' of its pseudo-terminal pair.
        ''' </summary>
        Public ReadOnly A, B As String
        Private ReadOnly m_Dir As String
        Private ReadOnly m_Socat As Diagnostics.Process

        Public Sub New()
            m_Dir = Path.Combine(Path.GetTempPath(), "pad-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(m_Dir)
            A = Path.Combine(m_Dir, "A") : B = Path.Combine(m_Dir, "B")
            m_Socat = Diagnostics.Process.Start("socat", "pty,raw,echo=0,link=" & A & " pty,raw,echo=0,link=" & B)
            ' socat makes the links after the process has started, so the constructor polls up to
            ' five seconds for both before any port is opened on them.
            Assert.True(WaitFor(Function() File.Exists(A) AndAlso File.Exists(B), 5))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' socat is killed and waited for before the folder is deleted, so the pseudo-terminals
            ' are gone when their links are removed.
            m_Socat.Kill()
            m_Socat.WaitForExit()
            Directory.Delete(m_Dir, True)
        End Sub
    End Class

    ''' <summary>The MX stand-in and a Charge joined to it: an MX880 over TCP or an MX850 over serial.</summary>
    Private Class Rig
        Implements IDisposable
        Public ReadOnly Sim As PinPadSim.PadSim
        ''' <summary>
        ''' Each rig takes its Charge from ChargeTests.NewCharge and then points it at this pad;
        ''' Port is set only over TCP, and m_Pty and m_Pump only over serial, which is why Dispose
        ''' checks them for Nothing.
        ''' </summary>
        Public ReadOnly C As Charge = ChargeTests.NewCharge()
        Public ReadOnly Port As Integer
        Private ReadOnly m_Pty As Pty
        Private ReadOnly m_Pump As SerialPump

        Public Sub New(serial As Boolean, ParamArray args As String())
            ' The simulator always runs the mx family with a 100 delay and quietly; the test's own
            ' flags, such as --no-swipe or --keys, are appended after these.
            Dim a As New List(Of String)({"--family", "mx", "--delay", "100", "--quiet"})
            a.AddRange(args)
            C.SwipeTimeout = 5
            ' Over serial the library gets end A at 9600 baud, 8 data bits and no parity while the
            ' simulator gets end B, and a SerialPump is bound to the Charge.
            If serial Then
                m_Pty = New Pty
                a.AddRange({"--serial", m_Pty.B})
                C.Device = Charge.DeviceType.ppdVerifone_Mx850
                C.MxCommSetting = Charge.MxCommType.Serial
                C.ComPort = m_Pty.A : C.Baud = "9600" : C.DataBits = "8" : C.Parity = "N"
                m_Pump = New SerialPump(C)
            Else
                ' Over TCP the simulator listens on the port from TestHost.ClosedPort, and the
                ' Charge's Mx address and port point at it on the loopback address.
                Port = TestHost.ClosedPort()
                a.AddRange({"--tcp", Port.ToString})
                C.Device = Charge.DeviceType.ppdVerifone_Mx880
                C.MxCommSetting = Charge.MxCommType.IP
                C.MxIPAddress = "127.0.0.1" : C.MxPort = Port.ToString
            End If
            ' The simulator starts last, once the pseudo-terminal or port it needs is ready.
            Sim = PinPadSim.PadSim.Start(a.ToArray)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The Charge is shut down before the simulator stops, and the pump and pseudo-terminal
            ' are disposed after both ends that use them.
            C.Shutdown()
            Sim.Stop()
            If m_Pump IsNot Nothing Then m_Pump.Dispose()
            If m_Pty IsNot Nothing Then m_Pty.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Polls every 20 ms against the wall clock until cond holds or the deadline passes, then tests
    ''' cond once more, so a condition that turns true right at the deadline is still reported.
    ''' </summary>
    Friend Shared Function WaitFor(cond As Func(Of Boolean), secs As Double) As Boolean
        Dim t = Now.AddSeconds(secs)
        Do Until cond() OrElse Now > t
            Threading.Thread.Sleep(20)
        Loop
        Return cond()
    End Function

    ''' <summary>The request as built, before GetXMLRequest masks it.</summary>
    Private Shared Function Sent(c As Charge) As String
        ' Reads the private m_XMLRequest field by reflection to see the unmasked request,
        ' including the track and PIN block; renaming that field breaks every test that uses Sent.
        Return CStr(GetType(Charge).GetField("m_XMLRequest", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c))
    End Function

    Private Shared Function Sale(c As Charge, cmd As Charge.Command, amount As String) As Boolean
        c.Action = cmd : c.Amount = amount
        Return c.Process()
    End Function

    Private Const Track2 As String = "4111111111111111=25121011234567890000"
    ''' <summary>
    ''' STX and ETX frame each command sent to the pad, and FS separates fields inside messages such
    ''' as XSPV.
    ''' </summary>
    Private Shared ReadOnly STX As String = ChrW(2), ETX As String = ChrW(3), FS As String = ChrW(28)

    ''' <summary>Open connections the pad stand-in holds on its port.</summary>
    Private Shared Function Connections(port As Integer) As Integer
        ' Counts rows of the Linux /proc/net/tcp table whose local port is port in four hex digits
        ' (5000 gives :1388) and whose state is 01, established.
        Return Regex.Matches(File.ReadAllText("/proc/net/tcp"), ":" & port.ToString("X4") & " [0-9A-F]{8}:[0-9A-F]{4} 01 ").Count
    End Function

    ' J16
    <Theory, InlineData(False), InlineData(True)>
    Public Sub InitializeReadsTheSerialNumberAndDrivesThePad(serial As Boolean)
        Using r As New Rig(serial)
            Dim c = r.C
            Assert.True(c.InitalizePinPad())
            Assert.Equal("123456789", c.SerialNum)
            c.RefreshDisplay("Hello")
            Assert.Contains("XSPV" & FS & "1" & FS & "CAPTION" & FS & "STRING" & FS & "Hello", r.Sim.Received)
            ' On this pad ResetPPDisplay is expected to return False.
            Assert.False(c.ResetPPDisplay())
            Assert.Contains("UNITID=123-456-789/", c.SendMxCommand(STX & "XVER" & ETX, True, False, "5"))
            Assert.Equal("1", c.SendMxCommand(STX & "72" & ETX, False, False, "5"))
            If Not serial Then
                c.CloseMXIPConnection()
                ' Over TCP, closing the connection drops the count to zero; the next SendMxCommand
                ' opens exactly one new connection, and Shutdown closes it again. WaitFor is used
                ' because the table changes only after the close completes.
                Assert.True(WaitFor(Function() Connections(r.Port) = 0, 2))
                Assert.Contains("UNITID=", c.SendMxCommand(STX & "XVER" & ETX, True, False, "5"))
                Assert.Equal(1, Connections(r.Port))
                c.Shutdown()
                Assert.True(WaitFor(Function() Connections(r.Port) = 0, 2))
            End If
        End Using
    End Sub

    ' J17
    <Theory, InlineData(False), InlineData(True)>
    Public Sub SwipeFillsTheCardAndProcessAsksForOneWhenNoneIsGiven(serial As Boolean)
        Using r As New Rig(serial)
            Dim c = r.C, swipes = 0
            ' RequestCardSwipe returns at once and the CardSwipe event arrives later, so the count
            ' is awaited with WaitFor instead of being checked straight away.
            AddHandler c.CardSwipe, Sub() swipes += 1
            c.InitalizePinPad()
            Assert.True(c.RequestCardSwipe())
            Assert.True(WaitFor(Function() swipes = 1, 5))
            Assert.Equal("************1111", c.GetCard)
            Assert.Equal("1225", c.GetExpDate)
            Assert.Equal("CUSTOMER/TEST", c.GetMember)
            ' A card already swiped is used as is, so the count stays 1; after ClearProps the card
            ' is gone and Process asks the pad itself, raising the count to 2 and putting the full
            ' track into the unmasked request.
            Assert.True(Sale(c, Charge.Command.Credit_Sale, "12.50"))
            Assert.Equal(1, swipes)
            c.ClearProps()
            Assert.True(Sale(c, Charge.Command.Credit_Sale, "13.50"))
            Assert.Equal(2, swipes)
            Assert.Equal("CAPTURED", c.GetResult)
            Assert.Contains("<TRACK_DATA>" & Track2 & "</TRACK_DATA>", Sent(c))
        End Using
        If serial Then Return
        ' over SSL the reader is turned off with the model's display form shown
        Dim dir = Path.Combine(Path.GetTempPath(), "padtls-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' openssl makes a one-day self-signed certificate with CN SIMPAD and exports it to pad.pfx
        ' with an empty password; stderr is read to the end before WaitForExit so the process
        ' cannot block on a full pipe.
        For Each args In {"req -x509 -newkey rsa:2048 -nodes -subj /CN=SIMPAD -days 1 -keyout k.pem -out c.pem",
                          "pkcs12 -export -in c.pem -inkey k.pem -out pad.pfx -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1"}
            Dim p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("openssl", args) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True})
            p.StandardError.ReadToEnd() : p.WaitForExit()
        Next
        Try
            Using r As New Rig(False, "--tls", Path.Combine(dir, "pad.pfx"))
                Dim c = r.C, swipes = 0
                AddHandler c.CardSwipe, Sub() swipes += 1
                ' MxSSLCertificate is set to the certificate's CN, and the swipe must still arrive
                ' over the encrypted link without an XIFM TXT_DISPLAY message in what the pad
                ' received.
                c.MxSSL = True : c.MxSSLCertificate = "SIMPAD"
                Assert.True(c.InitalizePinPad())
                Assert.True(c.RequestCardSwipe())
                Assert.True(WaitFor(Function() swipes = 1, 5))
                Assert.DoesNotContain("XIFM" & FS & "TXT_DISPLAY", r.Sim.Received)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub SwipeTimeoutAndBadReadEndTheSale(serial As Boolean)
        ' The pad never reports a swipe, so inside Process the SwipeTimeout of 2 seconds ends the
        ' sale with 36.
        Using r As New Rig(serial, "--no-swipe")
            Dim c = r.C, errs = 0
            AddHandler c.Err, Sub() errs += 1
            c.SwipeTimeout = 2
            c.InitalizePinPad()
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "12.50"))
            Assert.Equal(36, c.ErrorCode)
            ' the pad still answers: its swipe watch ended with the wait
            Assert.True(c.InitalizePinPad())
            ' without Process the pad's own timer reports the timeout
            c.ClearProps()
            ' Outside Process, RequestCardSwipe still returns True, and the same code arrives
            ' later through the Err event.
            Assert.True(c.RequestCardSwipe())
            Assert.True(WaitFor(Function() errs = 1, 5))
            Assert.Equal(36, c.ErrorCode)
        End Using
        ' Given --track 12, the simulator's swipe makes the sale fail with code 27.
        Using r As New Rig(serial, "--track", "12")
            Dim c = r.C
            c.InitalizePinPad()
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "12.50"))
            Assert.Equal(27, c.ErrorCode)
        End Using
    End Sub

    ' J18
    <Theory, InlineData(False), InlineData(True)>
    Public Sub ManualEntryAndTheDebitPinReachTheRequest(serial As Boolean)
        ' Keyed answers are comma-separated and used in order, here the card number and then the
        ' expiry date.
        Using r As New Rig(serial, "--keys", "5454545454545454,1230")
            Dim c = r.C
            c.InitalizePinPad()
            Assert.True(c.RequestManualCardEntry())
            Assert.Equal("************5454", c.GetCard)
            Assert.Equal("1230", c.GetExpDate)
            c.ClearProps()
            ' Setting Track skips the swipe, so the debit sale only asks for the PIN; the unmasked
            ' request carries a 16-hex-digit PIN block and the key serial number, and the masked
            ' GetXMLRequest must not show the block.
            c.Track = Track2
            Assert.True(Sale(c, Charge.Command.Debit_Sale, "7.00"))
            Assert.Equal("CAPTURED", c.GetResult)
            Dim block = Regex.Match(Sent(c), "<PIN_BLOCK>([0-9A-F]{16})</PIN_BLOCK>").Groups(1).Value
            Assert.NotEqual("", block)
            Assert.Contains("<KEY_SERIAL_NUMBER>FFFF9876543210000001</KEY_SERIAL_NUMBER>", Sent(c))
            Assert.DoesNotContain(block, c.GetXMLRequest)
        End Using
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub CustomerCancelAtManualEntryOrPinEndsWith34(serial As Boolean)
        ' C answered at manual entry or at the PIN prompt cancels, and both end with 34.
        Using r As New Rig(serial, "--keys", "C", "--pin", "C")
            Dim c = r.C
            c.InitalizePinPad()
            Assert.False(c.RequestManualCardEntry())
            Assert.Equal(34, c.ErrorCode)
            c.ClearProps()
            c.Track = Track2
            Assert.False(Sale(c, Charge.Command.Debit_Sale, "7.00"))
            Assert.Equal(34, c.ErrorCode)
        End Using
    End Sub

    ' J19 (tip and surcharge are asked only by the Interac pads)
    <Theory, InlineData(False), InlineData(True)>
    Public Sub CustomerPromptsInsideProcessReachTheRequest(serial As Boolean)
        ' The keys answer the prompts in order: DEBIT for payment type, Y to cashback, 20 as the
        ' amount, Y to the amount check, then 12345 and 123 for the second sale's ZIP and CVV.
        Using r As New Rig(serial, "--keys", "DEBIT,Y,20,Y,12345,123")
            Dim c = r.C
            c.InitalizePinPad()
            c.PromptForPaymentType = True : c.EnableCredit = True : c.EnableDebit = True
            c.PromptForCashback = True : c.CashBackLimit = "50"
            c.PromptForAmountConfirmation = True
            c.Track = Track2
            Assert.True(Sale(c, Charge.Command.Credit_Sale, "7.00"))
            Assert.Contains("<PAYMENT_TYPE>DEBIT</PAYMENT_TYPE>", Sent(c))
            Assert.Contains("<CASHBACK_AMNT>20.00</CASHBACK_AMNT>", Sent(c))
            ' The amount shown for confirmation includes cashback: 7.00 plus 20.00 gives 27.00.
            Assert.Contains("XSPV" & FS & "1" & FS & "CAPTION" & FS & "STRING" & FS & "AMOUNT OK? 27.00", r.Sim.Received)
            c.ClearProps()
            c.PromptForPaymentType = False : c.PromptForAmountConfirmation = False
            c.PromptForZip = True : c.PromptForCVV = True
            c.Card = "4111111111111111" : c.ExpDate = "1230"
            Assert.True(Sale(c, Charge.Command.Credit_Sale, "8.00"))
            Assert.Contains("<CUSTOMER_ZIP>12345</CUSTOMER_ZIP>", Sent(c))
            Assert.Contains("<CVV2>123</CVV2>", Sent(c))
            ' gift the one type enabled: no prompt, the sale goes as gift
            c.ClearProps()
            c.PromptForZip = False : c.PromptForCVV = False
            c.PromptForPaymentType = True : c.EnableCredit = False : c.EnableDebit = False : c.EnableGift = True
            c.Track = Track2
            ' This sale's result is not checked; only the payment type in the request matters.
            Sale(c, Charge.Command.Credit_Sale, "6.00")
            Assert.Contains("<PAYMENT_TYPE>GIFT</PAYMENT_TYPE>", Sent(c))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedOrUnansweredPromptsAreHandled()
        ' C cancels the payment-type prompt, raising Cancel once with 34; N rejects the amount; C
        ' and Y are used by the two cashback rounds below, and the 2-second Timeout bounds the
        ' unanswered amount entry.
        Using r As New Rig(False, "--keys", "C,N,C,Y")
            Dim c = r.C, cancels = 0
            AddHandler c.Cancel, Sub() cancels += 1
            c.Timeout = 2
            c.InitalizePinPad()
            c.Track = Track2 : c.PromptForPaymentType = True : c.EnableCredit = True : c.EnableDebit = True
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "7.00"))
            Assert.Equal(34, c.ErrorCode)
            Assert.Equal(1, cancels)
            c.ClearProps()
            c.Track = Track2 : c.PromptForPaymentType = False : c.PromptForAmountConfirmation = True
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "7.00"))
            Assert.Equal("Customer rejected the transaction amount", c.ErrorDescription)
            ' cancel at the cashback question, then no answer to the cashback amount: no cashback
            For i = 1 To 2
                c.ClearProps()
                c.Track = Track2 : c.PromptForAmountConfirmation = False : c.PromptForCashback = True : c.CashBackLimit = "50"
                Assert.True(Sale(c, Charge.Command.Debit_Sale, "7.00"))
                Assert.Equal(0, c.ErrorCode)
                Assert.DoesNotContain("CASHBACK", Sent(c))
            Next
        End Using
        ' the pad lacks the cashback entry form: the sale goes on without cashback
        Using r As New Rig(False, "--keys", "Y", "--no-form", "RETR830")
            Dim c = r.C
            c.InitalizePinPad()
            c.Track = Track2 : c.PromptForCashback = True : c.CashBackLimit = "50"
            ' The sale runs on a task bounded by 30 seconds, so a hang on the missing form fails
            ' the test instead of blocking it; Y answers the cashback question.
            Dim run = Threading.Tasks.Task.Run(Function() Sale(c, Charge.Command.Debit_Sale, "7.00"))
            Assert.True(run.Wait(30000))
            Assert.True(run.Result)
            Assert.DoesNotContain("CASHBACK", Sent(c))
        End Using
    End Sub

    ' J20
    <Theory, InlineData(False), InlineData(True)>
    Public Sub SignatureIsCapturedOnRequestAndAfterAnApproval(serial As Boolean)
        Using r As New Rig(serial)
            Dim c = r.C
            c.InitalizePinPad()
            Assert.True(c.PromptForCustomerSignature())
            ' The signature comes back as base64 of the coordinate pairs the simulator draws, and
            ' ClearProps empties it.
            Assert.Equal("10,40;30,10;50,40;70,10;90,40", Text.Encoding.ASCII.GetString(Convert.FromBase64String(c.GetSignatureData)))
            c.ClearProps()
            Assert.Equal("", c.GetSignatureData)
            c.PromptForSigCap = True
            c.Card = "4111111111111111" : c.ExpDate = "1230"
            Assert.True(Sale(c, Charge.Command.Credit_Sale, "9.00"))
            Assert.Equal("CAPTURED", c.GetResult)
            Assert.NotEqual("", c.GetSignatureData)
        End Using
    End Sub

    <Fact>
    Public Sub NoSignatureVoidsTheSaleOnlyWhenReversalsAreOn()
        ' With C the customer refuses to sign: the direct request fails with 39.
        Using r As New Rig(False, "--signature", "C")
            Dim c = r.C, errs = 0
            AddHandler c.Err, Sub() errs += 1
            c.InitalizePinPad()
            Assert.False(c.PromptForCustomerSignature())
            Assert.Equal(39, c.ErrorCode)
            For Each reverse In {True, False}
                c.ClearProps()
                c.PromptForSigCap = True : c.ReverseFailedSignatures = reverse
                c.Card = "4111111111111111" : c.ExpDate = "1230"
                Assert.True(Sale(c, Charge.Command.Credit_Sale, "9.00"))
                ' With ReverseFailedSignatures on, the approved sale is voided; with it off, the
                ' sale stays captured.
                Assert.Equal(If(reverse, "VOIDED", "CAPTURED"), c.GetResult)
            Next
            ' Across the direct request and both sales, Err is raised only once.
            Assert.Equal(1, errs)
        End Using
    End Sub

    ' J21
    <Theory, InlineData(False), InlineData(True)>
    Public Sub CashierCancelOrThePadCancelKeyEndsTheSwipeWait(serial As Boolean)
        Using r As New Rig(serial, "--no-swipe")
            Dim c = r.C
            ' SwipeTimeout is 20 seconds and the cashier thread cancels after 1 second, so
            ' finishing in under 10 seconds shows that the cancel ended the wait, not the timeout.
            c.SwipeTimeout = 20
            c.InitalizePinPad()
            Dim cashier As New Threading.Thread(Sub()
                                                     Threading.Thread.Sleep(1000)
                                                     c.CancelTransaction()
                                                 End Sub)
            cashier.Start()
            Dim t0 = Now
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "12.50"))
            Assert.Equal(34, c.ErrorCode)
            Assert.True((Now - t0).TotalSeconds < 10)
        End Using
        ' With --cancel, the pad's own cancel key ends the sale with 34 and raises Cancel once.
        Using r As New Rig(serial, "--cancel")
            Dim c = r.C, cancels = 0
            AddHandler c.Cancel, Sub() cancels += 1
            c.InitalizePinPad()
            Assert.False(Sale(c, Charge.Command.Credit_Sale, "12.50"))
            Assert.Equal(34, c.ErrorCode)
            Assert.Equal(1, cancels)
        End Using
    End Sub
End Class
