''' <summary>The payment host stand-in, started once in this process for every test that needs it.</summary>
Friend Module TestHost
    ''' <summary>
    ''' The temp folder name includes this process's id, so test runs in separate processes each get
    ''' their own folder.
    ''' </summary>
    Public ReadOnly PccFolder As String = Path.Combine(Path.GetTempPath(), "sim-pcc-" & Diagnostics.Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' The host starts once, when the module is first touched. Every service is given port 0. Tests
    ''' then read each service's actual port through Host.Port by the name used here, such as
    ''' "rita", "http2", "dial" or "bin".
    ''' </summary>
    Public ReadOnly Host As SIMHost.Host = SIMHost.Host.Start({"--rita", "0", "--http", "0", "--http2", "0", "--bin", "0", "--dial", "0", "--pcc", "0", "--pcc-dir", PccFolder})

    Public Function Url(ByVal name As String) As String
        ' The URL is built from the named service's port on loopback, with the fixed path
        ' "/ipcharge".
        Return "http://127.0.0.1:" & Host.Port(name) & "/ipcharge"
    End Function

    ''' <summary>A port nothing listens on.</summary>
    Public Function ClosedPort() As Integer
        ' Binding to port 0 makes the operating system pick a free port. The listener is stopped
        ' right after its port is read, so nothing is left listening there.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ClosedPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function
End Module

''' <summary>Layer 2: RitaAPI, Communications, Modem, BinManager and CommUtils against the host stand-in.</summary>
Public Class TransportTests

    ''' <summary>
    ''' Every call builds a fresh credit SALE with the same credentials and expiry. Callers then
    ''' change only the card, the amount and any extra fields.
    ''' </summary>
    Private Shared Function Sale(ByVal card As String, ByVal amount As String) As RitaAPI
        Dim rita As New RitaAPI
        rita.Action = "SALE"
        rita.CommandType = "CREDIT"
        rita.UserID = "user" : rita.UserPW = "pw" : rita.ClientID = "100010001"
        rita.Card = card : rita.ExpDate = "1230" : rita.Amount = amount
        ' UseTIMPassthrough is left unset: plain messages are the default.
        Return rita
    End Function

    ''' <summary>
    ''' Points the transport at the host's "rita" service on loopback. Tests that need another
    ''' endpoint overwrite Port or URL afterwards.
    ''' </summary>
    Private Shared Function Comm(ByVal method As Communications.CommType) As Communications
        Dim c As New Communications
        c.PaymentEngine = Communications.PaymentSoftware.IPCharge
        c.CommMethod = method
        c.IPAddress = "127.0.0.1" : c.Port = CStr(TestHost.Host.Port("rita")) : c.Timeout = 10
        Return c
    End Function

    <Fact>
    Public Sub SaleOverTcpIsBuiltSentAndParsed()
        Dim rita = Sale("4111111111111111", "12.50")
        ' Send returns the raw reply text, and ParseRitaXML fills the Resp* properties from it.
        ' Its True result is what marks a parse that was accepted.
        Dim reply = Comm(Communications.CommType.IP).Send(rita.BuildRitaXML())
        Assert.True(rita.ParseRitaXML(reply))
        Assert.Equal("CAPTURED", rita.RespResult)
        Assert.NotEqual("", rita.RespTroutD)
    End Sub

    <Fact>
    Public Sub DeclinedCardComesBackDeclined()
        ' This card differs from the approved one only in its last digit. The test expects the
        ' host to decline it.
        Dim rita = Sale("4111111111111112", "12.50")
        Assert.True(rita.ParseRitaXML(Comm(Communications.CommType.IP).Send(rita.BuildRitaXML())))
        Assert.Equal("DECLINED", rita.RespResult)
    End Sub

    <Fact>
    Public Sub TimPassthroughReadsToTheSentinel()
        Dim rita = Sale("5454545454545454", "3.00")
        rita.UseTIMPassthrough = True
        Dim c = Comm(Communications.CommType.IP)
        ' Passthrough is switched on in two places, on the message builder and on the transport,
        ' and both are needed for this exchange.
        c.UseTIMPassthrough = True
        Dim reply = c.Send(rita.BuildRitaXML())
        ' In passthrough the reply must still carry its terminator, a period followed by CR LF,
        ' when it reaches the parser.
        Assert.EndsWith("." & vbCrLf, reply)
        Assert.True(rita.ParseRitaXML(reply))
        Assert.Equal("CAPTURED", rita.RespResult)
        ' A check's bank account is shorter than a card number; masking it for the log must not fail the send.
        Dim check = Sale("12345678", "4.00")
        check.CommandType = "CHECK" : check.ABANum = "011000015" : check.CheckNum = "101"
        check.UseTIMPassthrough = True
        Assert.True(check.ParseRitaXML(c.Send(check.BuildRitaXML())))
        Assert.Equal("CAPTURED", check.RespResult)
    End Sub

    <Fact>
    Public Sub ReplyInPiecesIsReadToTheEnd()
        ' The reply comes in two writes and the connection closes; in passthrough without the sentinel.
        For Each tim In {False, True}
            ' A private listener stands in for the host here, so the test controls exactly how the
            ' reply bytes arrive.
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim peer As New Threading.Thread(
                Sub()
                    Using client = listener.AcceptTcpClient(), s = client.GetStream()
                        Dim buf(8191) As Byte
                        ' The request is read once and its content ignored; only its arrival
                        ' matters.
                        s.Read(buf, 0, buf.Length)
                        ' The split falls inside "CAPTURED" with a 200 ms gap between writes. A
                        ' reader that returns after the first chunk would hand back
                        ' "<RESPONSE><RESULT>CAPT" and fail the equality check.
                        For Each piece In {"<RESPONSE><RESULT>CAPT", "URED</RESULT></RESPONSE>"}
                            ' ASCII encodes one byte per character, so piece.Length is also the
                            ' byte count.
                            s.Write(Text.Encoding.ASCII.GetBytes(piece), 0, piece.Length)
                            Threading.Thread.Sleep(200)
                        Next
                    End Using
                End Sub)
            ' A background thread cannot keep the test process alive if the peer never gets a
            ' connection.
            peer.IsBackground = True
            peer.Start()
            Dim c = Comm(Communications.CommType.IP)
            c.Port = CStr(CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
            c.UseTIMPassthrough = tim
            Assert.Equal("<RESPONSE><RESULT>CAPTURED</RESULT></RESPONSE>", c.Send("<TRANSACTION><COMMAND>SALE</COMMAND></TRANSACTION>"))
            listener.Stop()
        Next
    End Sub

    <Fact>
    Public Sub SettleAndDccInquiryParseInPassthrough()
        Dim settle As New RitaAPI
        settle.Action = "SETTLE" : settle.UserID = "user" : settle.UserPW = "pw" : settle.ClientID = "100010001"
        settle.UseTIMPassthrough = True
        Dim c = Comm(Communications.CommType.IP)
        c.UseTIMPassthrough = True
        Assert.True(settle.ParseRitaXML(c.Send(settle.BuildRitaXML())))
        ' The settlement detail must keep its STX (2) and ETX (3) framing characters after
        ' parsing.
        Assert.StartsWith(ChrW(2), settle.RespSettlementDetail)
        Assert.EndsWith(ChrW(3), settle.RespSettlementDetail)

        Dim dcc As New RitaAPI
        dcc.Action = "INQUIRY" : dcc.Modifier = "DCC_UPDATE" : dcc.UserID = "user" : dcc.UserPW = "pw" : dcc.ClientID = "100010001"
        dcc.UseTIMPassthrough = True
        Assert.True(dcc.ParseRitaXML(c.Send(dcc.BuildRitaXML())))
        ' The pattern requires STX, then digits, then one or more groups of RS, one digit, FS, a
        ' decimal number, FS and three digits, then ETX.
        Assert.Matches("^\x02\d+(\x1E\d\x1C[\d.]+\x1C\d{3})+\x03$", dcc.RespDCCUpdateDetail)
    End Sub

    <Fact>
    Public Sub UrlPostAndRetryUrlReachTheSecondary()
        Dim rita = Sale("4111111111111111", "5.00")
        Dim xml = rita.BuildRitaXML()
        Dim c = Comm(Communications.CommType.URL)
        c.URL = "http://127.0.0.1:" & TestHost.ClosedPort() & "/"
        ' With nothing listening at the primary URL, Send returns "0" and the global g_ErrorCode
        ' is left at 20.
        Assert.Equal("0", c.Send(xml))
        Assert.Equal(20, g_ErrorCode)
        ' The same object switches to RetryURL, and its primary URL is still the closed port, so a
        ' captured reply can only come from the secondary.
        c.CommMethod = Communications.CommType.RetryURL
        c.SecondaryURL = TestHost.Url("http2")
        Assert.True(rita.ParseRitaXML(c.Send(xml)))
        Assert.Equal("CAPTURED", rita.RespResult)
    End Sub

    <Fact>
    Public Sub DialSendsThroughTheModem()
        Dim rita = Sale("4111111111111111", "7.00")
        Dim c = Comm(Communications.CommType.DIAL)
        c.URL = "https://ipcharge.example.com/ipcharge"
        c.Modem = "SIM TAPI Modem"
        ' The phone number is a loopback address and port, where the host's "dial" service
        ' answers.
        c.DialupPhoneNumber = "127.0.0.1:" & TestHost.Host.Port("dial")
        c.DialAttempts = "1"
        ' The device list comes back untyped and is cast to an object array, so the modem name can
        ' be searched for.
        Assert.Contains("SIM TAPI Modem", CType(c.GetTAPIDeviceList(), Object()))
        Assert.True(rita.ParseRitaXML(c.Send(rita.BuildRitaXML())))
        Assert.Equal("CAPTURED", rita.RespResult)
        ' An address URL still gives the request line its path and the Host header its host.
        c.URL = "http://127.0.0.1:8443/ipcharge"
        Assert.True(rita.ParseRitaXML(c.Send(rita.BuildRitaXML())))
        Assert.Equal("CAPTURED", rita.RespResult)
    End Sub

    <Fact>
    Public Sub DialReplyWhoseLrcIsALineFeedIsTaken()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim peer As New Threading.Thread(
            Sub()
                Using client = listener.AcceptTcpClient(), s = client.GetStream()
                    ' Code page 28591 maps bytes 0 to 255 one to one onto characters, so control
                    ' bytes and the LRC pass through unchanged.
                    Dim latin1 = Text.Encoding.GetEncoding(28591)
                    ' The peer opens with ENQ (5). It then collects the request until ETX (3) and
                    ' answers with ACK (6) after a pause.
                    s.WriteByte(5)
                    Dim buf(8191) As Byte, got = ""
                    Do Until got.Contains(ChrW(3)) : got &= latin1.GetString(buf, 0, s.Read(buf, 0, buf.Length)) : Loop
                    Threading.Thread.Sleep(300)
                    s.WriteByte(6)
                    ' One character before ETX, chosen so that the frame's LRC is a line feed.
                    Dim head = ChrW(2) & "HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "<RESPONSE><RESULT>CAPTURED</RESULT></RESPONSE>"
                    Dim frame = head & ChrW(AscW(BELTERIX.Utils.StringUtils.GetLRC(head & ChrW(3))) Xor 10) & ChrW(3)
                    ' The line feed written after ETX is the LRC byte itself, value 10. A reader
                    ' that treats it as the end of a line must still take the frame.
                    Dim bytes = latin1.GetBytes(frame & vbLf)
                    s.Write(bytes, 0, bytes.Length)
                    ' The connection stays open for three more seconds, so the client has to
                    ' finish on the frame rather than on the connection closing.
                    Threading.Thread.Sleep(3000)
                End Using
            End Sub)
        peer.IsBackground = True
        peer.Start()
        Dim c As New Communications
        c.PaymentEngine = Communications.PaymentSoftware.IPCharge : c.CommMethod = Communications.CommType.DIAL
        c.URL = "https://ipcharge.example.com/ipcharge" : c.Modem = "SIM TAPI Modem" : c.DialupPhoneNumber = "127.0.0.1:" & port : c.DialAttempts = "1"
        Assert.Contains("CAPTURED", c.Send("<TRANSACTION><COMMAND>SALE</COMMAND></TRANSACTION>"))
        listener.Stop()
    End Sub

    <Fact>
    Public Sub BinManagerTellsDebitFromOther()
        Dim bin As New BinManager
        bin.IPAddress = "127.0.0.1" : bin.Port = CStr(TestHost.Host.Port("bin"))
        ' The test expects the host to report this card as DEBIT and the one below as OTHER.
        bin.Card = "4005550000000019"
        Assert.Equal("DEBIT", bin.GetCardType())
        bin.Card = "4111111111111111"
        Assert.Equal("OTHER", bin.GetCardType())
    End Sub

    <Fact>
    Public Sub VerifyConnectionForHttpTcpAndRefused()
        Assert.True(BELTERIX.Utils.CommUtils.VerifyConnection(TestHost.Url("http")))
        Assert.True(BELTERIX.Utils.CommUtils.VerifyConnection("tcp://127.0.0.1:" & TestHost.Host.Port("rita")))
        Assert.False(BELTERIX.Utils.CommUtils.VerifyConnection("tcp://127.0.0.1:" & TestHost.ClosedPort()))
    End Sub
End Class
