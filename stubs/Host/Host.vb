' Stand-in for the payment hosts SIM talks to, which can't be had here: RiTA/PAYware and IPCharge XML
' over TCP (src/Communications.vb TCPTransaction), IPCharge over HTTP (URLPost, URLPostRetry), the Bin
' Manager (src/BinManager.vb) and the IPCharge dial-in line behind the SaxComm8 modem
' (src/BELTERIX/SIM/Modem.vb). Listens on 127.0.0.1 only; every listener answers from one Ledger.
'   mono SIMHost.exe [--rita PORT] [--http PORT] [--http2 PORT] [--bin PORT] [--dial PORT] [--pcc PORT] [--pcc-dir DIR] [--http-offline] [--verbose]
Namespace SIMHost

    Public Class Host
        Private Const PassEnd As String = vbCrLf & "." & vbCrLf & ".." & vbCrLf
        Private Const Sentinel As String = vbCrLf & "." & vbCrLf
        Private Const STX As Char = ChrW(2), ETX As Char = ChrW(3), EOT As Char = ChrW(4)
        Private Const ENQ As Char = ChrW(5), ACK As Char = ChrW(6), NAK As Char = ChrW(21)
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Private ReadOnly m_Listeners As New List(Of TcpListener)
        Private ReadOnly m_Threads As New List(Of Thread)
        Private ReadOnly m_Open As New List(Of TcpClient)
        Private ReadOnly m_Ports As New Dictionary(Of String, Integer)
        Private m_Stopping As Boolean

        ''' <summary>The books every listener shares.</summary>
        Public ReadOnly Property Ledger As New Ledger
        ''' <summary>The request answerer; tests may call Rita.Answer(xml) directly.</summary>
        Public ReadOnly Property Rita As Rita
        ''' <summary>When True the HTTP listeners answer RESULT_CODE 990099 (host offline, dial backup).</summary>
        Public Property HttpOffline As Boolean
        ''' <summary>When True each exchange is written to the console.</summary>
        Public Property Verbose As Boolean

        Private Sub New()
            Rita = New Rita(Ledger)
        End Sub

        Public Shared Sub Main(args As String())
            Dim h As Host
            Try
                h = Start(args)
            Catch ex As Exception
                Console.Error.WriteLine("SIMHost: " & ex.Message)
                Console.Error.WriteLine("usage: mono SIMHost.exe [--rita PORT] [--http PORT] [--http2 PORT] [--bin PORT] [--dial PORT] [--pcc PORT] [--pcc-dir DIR] [--http-offline] [--verbose]")
                Environment.Exit(2)
                Return
            End Try
            For Each kv In h.m_Ports
                Console.WriteLine("SIMHost " & kv.Key & " on 127.0.0.1:" & kv.Value)
            Next
            ' Enter stops it; with no console input it runs until killed.
            If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
            h.Stop()
        End Sub

        ''' <summary>Starts the listeners the options name (port 0 picks a free port, see Port) and
        ''' returns once they listen.</summary>
        Public Shared Function Start(args As String()) As Host
            Dim h As New Host
            Try
                Dim i As Integer = 0
                Do While i < args.Length
                    Dim name As String = args(i).TrimStart("-"c).ToLowerInvariant()
                    Select Case name
                        Case "http-offline" : h.HttpOffline = True
                        Case "verbose" : h.Verbose = True
                        Case "rita", "http", "http2", "bin", "dial"
                            If i + 1 >= args.Length Then Throw New ArgumentException("--" & name & " needs a port")
                            i += 1
                            h.Listen(name, Integer.Parse(args(i), CultureInfo.InvariantCulture))
                        Case "pcc", "pcc-dir"
                            If i + 1 >= args.Length Then Throw New ArgumentException("--" & name & " needs a value")
                            i += 1
                            If name = "pcc" Then h.m_Ports(name) = PCChargeHost.StartTcp(Integer.Parse(args(i), CultureInfo.InvariantCulture)) Else PCChargeHost.StartFileDrop(args(i))
                        Case Else
                            Throw New ArgumentException("unknown option " & args(i))
                    End Select
                    i += 1
                Loop
            Catch
                h.Stop()
                Throw
            End Try
            Return h
        End Function

        ''' <summary>The port a listener (rita, http, http2, bin, dial) is bound to.</summary>
        Public Function Port(name As String) As Integer
            Return m_Ports(name.TrimStart("-"c).ToLowerInvariant())
        End Function

        Public Sub [Stop]()
            m_Stopping = True
            PCChargeHost.Stop()
            For Each l In m_Listeners
                l.Stop()
            Next
            SyncLock m_Open
                For Each c In m_Open
                    c.Close()
                Next
            End SyncLock
            For Each th In m_Threads
                th.Join(2000)
            Next
        End Sub

        Private Sub Listen(name As String, port As Integer)
            Dim l As New TcpListener(IPAddress.Loopback, port)
            l.Start()
            m_Listeners.Add(l)
            m_Ports(name) = CType(l.LocalEndpoint, IPEndPoint).Port
            Dim th As New Thread(Sub() Accept(name, l))
            th.IsBackground = True
            m_Threads.Add(th)
            th.Start()
        End Sub

        Private Sub Accept(name As String, l As TcpListener)
            Do While Not m_Stopping
                Dim c As TcpClient
                Try
                    c = l.AcceptTcpClient()
                Catch ex As Exception
                    Exit Do
                End Try
                SyncLock m_Open
                    If m_Stopping Then
                        c.Close()
                        Exit Do
                    End If
                    m_Open.Add(c)
                End SyncLock
                Dim th As New Thread(Sub() Serve(name, c))
                th.IsBackground = True
                th.Start()
            Loop
        End Sub

        ''' <summary>One connection: one exchange, then a graceful close.</summary>
        Private Sub Serve(name As String, c As TcpClient)
            Try
                c.ReceiveTimeout = 30000
                c.SendTimeout = 30000
                Dim s As NetworkStream = c.GetStream()
                Select Case name
                    Case "rita" : ServeRita(c, s)
                    Case "http", "http2" : ServeHttp(name, s)
                    Case "bin" : ServeBin(s)
                    Case "dial" : ServeDial(s)
                End Select
                ' Let the client read everything and close first, so no reset cuts the reply.
                c.Client.Shutdown(SocketShutdown.Send)
                c.ReceiveTimeout = 2000
                Dim b(1023) As Byte
                For i = 1 To 64
                    If s.Read(b, 0, b.Length) <= 0 Then Exit For
                Next
            Catch ex As Exception
                If Not m_Stopping Then Log(name, "(connection ended)", ex.Message)
            Finally
                c.Close()
                SyncLock m_Open
                    m_Open.Remove(c)
                End SyncLock
            End Try
        End Sub

        ''' <summary>RiTA/IPCharge over TCP. Plain requests end when the root element closes; TIM
        ''' passthrough requests end with CRLF "." CRLF ".." CRLF and get CRLF "." CRLF after the reply.
        ''' The reply goes out in one write (the plain client reads once).</summary>
        Private Sub ServeRita(c As TcpClient, s As NetworkStream)
            Dim req As String = ReadUntil(s, "", Function(t) t.EndsWith(PassEnd) OrElse (RootClosed(t) AndAlso Not MoreComing(c)))
            If req Is Nothing Then Exit Sub
            Dim rep As String = Rita.Answer(req)
            If req.EndsWith(PassEnd) Then rep &= Sentinel
            Log("rita", req, rep)
            Send(s, rep)
        End Sub

        ''' <summary>IPCharge URL mode: POST of the XML on any path gives 200 and the reply; GET gives 200
        ''' (CommUtils.VerifyConnection).</summary>
        Private Sub ServeHttp(name As String, s As NetworkStream)
            Dim text As String = ReadUntil(s, "", Function(t) t.Contains(vbCrLf & vbCrLf))
            If text Is Nothing Then Exit Sub
            Dim headEnd As Integer = text.IndexOf(vbCrLf & vbCrLf)
            Dim head As String = text.Substring(0, headEnd)
            Dim body As String = text.Substring(headEnd + 4)
            Dim len As Integer = CInt(Val(Header(head, "Content-Length")))
            If body.Length < len AndAlso Header(head, "Expect").ToLowerInvariant() = "100-continue" Then
                Send(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If
            body = ReadUntil(s, body, Function(t) t.Length >= len)
            If body Is Nothing Then Exit Sub
            Dim rep As String, type As String = "text/xml", status As String = "200 OK"
            If head.StartsWith("POST ") Then
                rep = If(HttpOffline, Rita.Offline(), Rita.Answer(body))
                If body.EndsWith(PassEnd) Then rep &= Sentinel
            ElseIf head.StartsWith("GET ") Then
                rep = "SIMHost " & name
                type = "text/plain"
            Else
                rep = "POST or GET only"
                type = "text/plain"
                status = "405 Method Not Allowed"
            End If
            Log(name, text.Substring(0, headEnd + 4) & body, rep)
            Send(s, "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & type & vbCrLf & "Content-Length: " & rep.Length &
                 vbCrLf & "Connection: close" & vbCrLf & vbCrLf & rep)
        End Sub

        ''' <summary>Bin Manager: request and reply both end with CRLF "." CRLF.</summary>
        Private Sub ServeBin(s As NetworkStream)
            Dim req As String = ReadUntil(s, "", Function(t) t.EndsWith(Sentinel))
            If req Is Nothing Then Exit Sub
            Dim rep As String = Rita.BinAnswer(req) & Sentinel
            Log("bin", req, rep)
            Send(s, rep)
        End Sub

        ''' <summary>The dial-in line as Modem.ProcessIPCMessage sees it through the SaxComm8 stand-in:
        ''' ENQ on connect; each STX frame ETX LRC gets NAK (bad LRC) or ACK, then the framed HTTP reply
        ''' (400 when the request line has no path or the Host header is empty),
        ''' resent on NAK (3 sends at most); EOT or a close ends the call.</summary>
        Private Sub ServeDial(s As NetworkStream)
            Send(s, ENQ)
            Dim buf As String = "", pending As String = Nothing
            Dim sends As Integer = 0, naks As Integer = 0
            Dim b(8191) As Byte
            Do
                Dim n As Integer = s.Read(b, 0, b.Length)
                If n <= 0 OrElse buf.Length > 4000000 Then Exit Sub
                buf &= Latin1.GetString(b, 0, n)
                Dim pos As Integer = 0
                Do While pos < buf.Length
                    Dim ch As Char = buf(pos)
                    If ch = STX Then
                        Dim e As Integer = buf.IndexOf(ETX, pos)
                        If e < 0 OrElse e + 1 >= buf.Length Then Exit Do
                        Dim frame As String = buf.Substring(pos, e - pos + 1)
                        Dim sum As Char = buf(e + 1)
                        pos = e + 2
                        If Lrc(frame) <> sum Then
                            Log("dial", frame & sum, NAK)
                            Send(s, NAK)
                            naks += 1
                            If naks >= 3 Then Exit Sub
                        Else
                            Send(s, ACK)
                            Dim http As String = frame.Substring(1, frame.Length - 2)
                            Dim sep As Integer = http.IndexOf(vbCrLf & vbCrLf)
                            Dim head As String = If(sep < 0, http, http.Substring(0, sep))
                            If Regex.IsMatch(head, "^POST /\S* HTTP/1\.1\r\n") AndAlso Header(head, "Host") <> "" Then
                                pending = DialFrame(Rita.Answer(If(sep < 0, http, http.Substring(sep + 4))))
                            Else
                                pending = DialFrame("POST with a path and a Host header only", "400 Bad Request")
                            End If
                            Log("dial", frame & sum, pending)
                            sends = 1
                            Send(s, pending)
                        End If
                    ElseIf ch = ACK Then
                        pending = Nothing
                        pos += 1
                    ElseIf ch = NAK Then
                        If pending IsNot Nothing AndAlso sends < 3 Then
                            sends += 1
                            Send(s, pending)
                        End If
                        pos += 1
                    ElseIf ch = EOT Then
                        Exit Sub
                    Else
                        pos += 1
                    End If
                Loop
                buf = buf.Substring(pos)
            Loop
        End Sub

        ''' <summary>STX + HTTP reply (200 unless told) + ETX + LRC.</summary>
        Private Shared Function DialFrame(xml As String, Optional status As String = "200 OK") As String
            Dim f As String = STX & "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml" & vbCrLf &
                "Content-Length: " & xml.Length & vbCrLf & vbCrLf & xml & ETX
            Return f & Lrc(f)
        End Function

        ''' <summary>XOR of every character after the first (STX) through the end, as PinPad.GetLrc.</summary>
        Public Shared Function Lrc(frame As String) As Char
            Dim x As Integer = 0
            For i = 1 To frame.Length - 1
                x = x Xor AscW(frame(i))
            Next
            Return ChrW(x)
        End Function

        ' ---- socket helpers ----

        ''' <summary>Reads until done(text); Nothing when the peer closes first or the text grows past 4 MB.</summary>
        Private Shared Function ReadUntil(s As NetworkStream, text As String, done As Func(Of String, Boolean)) As String
            Dim b(8191) As Byte
            Do Until done(text)
                Dim n As Integer = s.Read(b, 0, b.Length)
                If n <= 0 OrElse text.Length > 4000000 Then Return Nothing
                text &= Latin1.GetString(b, 0, n)
            Loop
            Return text
        End Function

        Private Shared Function RootClosed(t As String) As Boolean
            Dim m As Match = Regex.Match(t, "^\s*(?:<\?[^>]*\?>\s*)?<([A-Za-z_][\w.:-]*)")
            Return m.Success AndAlso t.EndsWith("</" & m.Groups(1).Value & ">")
        End Function

        ''' <summary>True when more bytes arrive within 50 ms (a passthrough ending may follow the root).</summary>
        Private Shared Function MoreComing(c As TcpClient) As Boolean
            Return c.Client.Poll(50000, SelectMode.SelectRead) AndAlso c.Client.Available > 0
        End Function

        Private Shared Function Header(head As String, name As String) As String
            Dim m As Match = Regex.Match(head, "^" & name & ":(.*)$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value.Trim(), "")
        End Function

        Private Shared Sub Send(s As NetworkStream, text As String)
            Dim b As Byte() = Latin1.GetBytes(text)
            s.Write(b, 0, b.Length)
        End Sub

        ''' <summary>With Verbose, writes one exchange, control characters shown as &lt;NN&gt; (hex).</summary>
        Private Sub Log(name As String, req As String, rep As String)
            If Not Verbose Then Exit Sub
            Dim show As Func(Of String, String) = Function(t) Regex.Replace(t, "[\x00-\x1f]", Function(m) "<" & AscW(m.Value(0)).ToString("X2") & ">")
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & name & " <<< " & show(req) & vbLf & "             " & name & " >>> " & show(rep))
        End Sub
    End Class
End Namespace
