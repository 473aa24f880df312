' Stand-in for the PIN pad hardware (Verifone MX8xx, PP1000SE, VSP200, Vx700 and the 2000/SC5000/Vx810/
' Vx810 Duet that PinPad.vb drives itself), which can't be had here. It answers the frames the handlers
' send the way the pad would, from a simulated customer given on the command line.
'
'   mono PinPadSim.exe --family mx|pp1000se|vsp200|vx700|pinpad (--tcp PORT | --serial PATH) [options]
'     --tcp PORT        listen on 127.0.0.1:PORT (MX over IP; one host connection at a time, reconnects accepted)
'     --tls PFX         over TCP, speak SSL with the certificate and key in the file PFX (no password)
'     --serial PATH     open the pad's end of a socat pty pair (run under LD_PRELOAD=ptyioctl.so)
'     --track T2        card track 2, sentinels optional (default ;4111111111111111=25121011234567890000?)
'     --track1 T1       card track 1 (default built from track 2 and the name CUSTOMER/TEST)
'     --pin PIN         PIN the customer enters (default 1234)
'     --keys K1,K2,...  answers to prompts in order: Y/N (yes/no), CREDIT/DEBIT/EBT/GIFT or 1-based option
'                       number (payment type), text/digits (ZIP, CVV, amounts, card number, expiry MMYY)
'     --signature PTS   signature points "x,y;x,y;..." sent as the pad's signature bytes (default a zigzag)
'     --cancel          press cancel instead of swiping
'     --no-swipe        never swipe (swipe timeouts)
'     --unit-id ID      device serial number (default 123-456-789)
'     --no-form F1,...  MX forms the pad does not hold (showing one fails)
'     --delay MS        customer think time before each answer (default 300; PIN on family pinpad >= 3000)
'     --quiet           no traffic log on stdout
'   In --pin, --keys and --signature, C means press cancel and T means give no answer (let it time out);
'   keys run out = no answer. Frames are STX payload ETX LRC (LRC = XOR of the bytes after STX through
'   ETX); the pad ACKs good frames, NAKs bad LRC and unknown commands, and waits for the host's ACK
'   after each reply. PIN block = ISO-0 (PIN field XOR PAN field) XOR the first 8 bytes of
'   SHA-256(ASCII KSN), 16 hex; KSN = FFFF9876543210 + 6-hex counter (20 hex), one step per PIN entry.
Namespace PinPadSim

    Public MustInherit Class PadSim
        Friend Const STX As Char = ChrW(2), ETX As Char = ChrW(3), EOT As Char = ChrW(4), ACK As Char = ChrW(6)
        Friend Const SO As Char = ChrW(14), SI As Char = ChrW(15), NAK As Char = ChrW(21), FS As Char = ChrW(28)
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Protected Track2 As String = "4111111111111111=25121011234567890000"
        Protected Track1 As String
        Protected Pin As String = "1234"
        Protected Signature As String = "10,40;30,10;50,40;70,10;90,40"
        Protected CancelSwipe, NoSwipe As Boolean
        Protected UnitId As String = "123-456-789"
        Protected NoForms As String() = {}
        Protected Delay As Integer = 300
        Private m_Quiet As Boolean
        Private m_Keys As New Queue(Of String)
        Private m_KsnCounter As Integer
        Private m_Received As New List(Of String)

        Private m_Listener As TcpListener
        Private m_Cert As Security.Cryptography.X509Certificates.X509Certificate2
        Private m_Client As TcpClient
        Private m_Port As SerialPort
        Private m_SerialReader As Thread
        Private m_Out As Stream
        Private m_In As New BlockingCollection(Of Integer)
        Private m_Pushback As Integer = -1
        Private m_Running As Boolean = True
        Private m_Action As Action
        Private m_Due As Date

        ''' <summary>Handles one good frame (payload between start byte and ETX); must ACK or NAK it.</summary>
        Protected MustOverride Sub OnCommand(cmd As String)
        ''' <summary>Sends the swipe (or the cancel) the way this pad reports it.</summary>
        Protected MustOverride Sub Swipe()

        Public Shared Function Start(args As String()) As PadSim
            Dim a As New Dictionary(Of String, String)
            For i As Integer = 0 To args.Length - 1
                If args(i).StartsWith("--") Then
                    a(args(i).Substring(2)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--"), args(i + 1), "")
                End If
            Next
            Dim sim As PadSim
            Select Case If(a.ContainsKey("family"), a("family").ToLower, "")
                Case "mx" : sim = New MxPad
                Case "pp1000se" : sim = New Pp1000Pad
                Case "vsp200" : sim = New Vsp200Pad
                Case "vx700" : sim = New Vx700Pad
                Case "pinpad" : sim = New SerialPad
                Case Else : Throw New ArgumentException("--family mx|pp1000se|vsp200|vx700|pinpad is required")
            End Select
            With sim
                If a.ContainsKey("track") Then .Track2 = a("track")
                .Track2 = .Track2.Trim(";"c, "?"c)
                Dim eq As Integer = .Track2.IndexOf("="c)
                .Track1 = If(a.ContainsKey("track1"), a("track1").Trim("%"c, "?"c),
                    "B" & .Pan & "^CUSTOMER/TEST^" & If(eq < 0, "", .Track2.Substring(eq + 1)))
                If a.ContainsKey("pin") Then .Pin = a("pin")
                If a.ContainsKey("signature") Then .Signature = a("signature")
                If a.ContainsKey("keys") AndAlso a("keys") <> "" Then .m_Keys = New Queue(Of String)(a("keys").Split(","c))
                .CancelSwipe = a.ContainsKey("cancel")
                .NoSwipe = a.ContainsKey("no-swipe")
                If a.ContainsKey("unit-id") Then .UnitId = a("unit-id")
                If a.ContainsKey("no-form") Then .NoForms = a("no-form").ToUpper.Split(","c)
                If a.ContainsKey("delay") Then .Delay = CInt(a("delay"))
                .m_Quiet = a.ContainsKey("quiet")
                If a.ContainsKey("tls") Then .m_Cert = New Security.Cryptography.X509Certificates.X509Certificate2(a("tls"), "")
                If a.ContainsKey("tcp") Then
                    .m_Listener = New TcpListener(IPAddress.Loopback, CInt(a("tcp")))
                    .m_Listener.Start()
                    .Spawn(AddressOf .AcceptLoop)
                ElseIf a.ContainsKey("serial") Then
                    .m_Port = New SerialPort(a("serial"), 9600, Parity.None, 8, StopBits.One)
                    .m_Port.ReadTimeout = 200
                    .m_Port.Open()
                    .m_Out = .m_Port.BaseStream
                    .m_SerialReader = .Spawn(AddressOf .SerialReadLoop)
                Else
                    Throw New ArgumentException("--tcp PORT or --serial PATH is required")
                End If
                .Spawn(AddressOf .MainLoop)
                .Log("ready: " & String.Join(" ", args))
            End With
            Return sim
        End Function

        Public Sub [Stop]()
            m_Running = False
            Try
                If m_Listener IsNot Nothing Then m_Listener.Stop()
                If m_Client IsNot Nothing Then m_Client.Close()
                ' The reader ends within its 200 ms poll; only then is the port's file number freed.
                If m_SerialReader IsNot Nothing Then m_SerialReader.Join()
                If m_Port IsNot Nothing Then m_Port.Close()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Payloads of the good frames received so far (printed receipts, display texts, ...).</summary>
        Public Function Received() As String()
            SyncLock m_Received
                Return m_Received.ToArray
            End SyncLock
        End Function

#Region "Transport"
        Private Function Spawn(work As ThreadStart) As Thread
            Spawn = New Thread(work)
            Spawn.IsBackground = True
            Spawn.Start()
        End Function

        Private Sub AcceptLoop()
            Do While m_Running
                Try
                    Dim c As TcpClient = m_Listener.AcceptTcpClient()
                    If m_Client IsNot Nothing Then m_Client.Close()
                    m_Client = c
                    Dim s As Stream = c.GetStream
                    If m_Cert IsNot Nothing Then
                        Dim ssl As New Security.SslStream(s)
                        ssl.AuthenticateAsServer(m_Cert)
                        s = ssl
                    End If
                    m_Out = s
                    Log("host connected")
                    Spawn(Sub() ReadLoop(s))
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
        End Sub

        Private Sub ReadLoop(s As Stream)
            Dim buf(4095) As Byte
            Try
                Do
                    Dim n As Integer = s.Read(buf, 0, buf.Length)
                    If n <= 0 Then Exit Do
                    For i As Integer = 0 To n - 1 : m_In.Add(buf(i)) : Next
                Loop
            Catch ex As Exception
            End Try
            Log("host disconnected")
        End Sub

        Private Sub SerialReadLoop()
            Dim buf(4095) As Byte
            Do While m_Running
                Try
                    Dim n As Integer = m_Port.Read(buf, 0, buf.Length)
                    For i As Integer = 0 To n - 1 : m_In.Add(buf(i)) : Next
                Catch ex As TimeoutException
                Catch ex As Exception
                    If m_Running Then Log("serial: " & ex.Message) : Thread.Sleep(200)
                End Try
            Loop
        End Sub

        Protected Sub Raw(s As String)
            Log("> " & Show(s))
            Dim b As Byte() = Latin1.GetBytes(s)
            Try
                m_Out.Write(b, 0, b.Length)
                m_Out.Flush()
            Catch ex As Exception
                Log("write failed: " & ex.Message)
            End Try
        End Sub

        Private Function NextByte(ms As Integer) As Integer
            Dim b As Integer = m_Pushback
            If b >= 0 Then m_Pushback = -1 : Return b
            If m_In.TryTake(b, Math.Max(ms, 0)) Then Return b
            Return -1
        End Function
#End Region

#Region "Framing"
        Private Sub MainLoop()
            Do While m_Running
                Dim wait As Integer = 100
                If m_Action IsNot Nothing Then wait = CInt(Math.Min(100, Math.Max(0, (m_Due - Now).TotalMilliseconds)))
                Dim b As Integer = NextByte(wait)
                If b = AscW(STX) OrElse b = AscW(SI) Then
                    ReadFrame(b)
                ElseIf b < 0 AndAlso m_Action IsNot Nothing AndAlso Now >= m_Due Then
                    Dim act As Action = m_Action
                    m_Action = Nothing
                    Try
                        act()
                    Catch ex As Exception
                        Log("action failed: " & ex.Message)
                    End Try
                ElseIf b >= 0 Then
                    Log("< " & Show(ChrW(b)))
                End If
            Loop
        End Sub

        Private Sub ReadFrame(start As Integer)
            Dim stopByte As Integer = If(start = AscW(STX), AscW(ETX), AscW(SO))
            Dim sb As New StringBuilder
            Dim b As Integer
            Do
                b = NextByte(1000)
                If b < 0 Then Log("< dropped partial frame " & Show(sb.ToString)) : Return
                If b = stopByte Then Exit Do
                sb.Append(ChrW(b))
            Loop
            Dim cmd As String = sb.ToString
            Dim got As Integer = NextByte(300)
            If got < 0 Then Log("< no LRC, ignored " & Show(cmd)) : Return
            Log("< " & Show(ChrW(start) & cmd & ChrW(stopByte) & ChrW(got)))
            If got <> AscW(Lrc(cmd & ChrW(stopByte))) Then Raw(NAK) : Return
            SyncLock m_Received
                m_Received.Add(cmd)
            End SyncLock
            Try
                OnCommand(cmd)
            Catch ex As Exception
                Log("bad command: " & ex.Message)
                Raw(NAK)
            End Try
        End Sub

        Private Shared Function Lrc(s As String) As Char
            Dim v As Integer = 0
            For Each c As Char In s : v = v Xor AscW(c) : Next
            Return ChrW(v)
        End Function

        Protected Sub Accept()
            Raw(ACK)
        End Sub

        Protected Sub Reject()
            Raw(NAK)
        End Sub

        ''' <summary>Sends STX payload ETX LRC and waits up to 2 s for the host's ACK (NAK = send again, max 3).</summary>
        Protected Function Send(payload As String) As Boolean
            For attempt As Integer = 1 To 3
                Raw(STX & payload & ETX & Lrc(payload & ETX))
                Dim deadline As Date = Now.AddSeconds(2)
                Do
                    Dim b As Integer = NextByte(CInt((deadline - Now).TotalMilliseconds))
                    If b < 0 Then Log("no ACK from host") : Return False
                    If b = AscW(ACK) OrElse b = AscW(SI) Then Log("< " & Show(ChrW(b))) : Return True
                    If b = AscW(NAK) Then Log("< <NAK>") : Continue For
                    If b = AscW(STX) Then m_Pushback = b : Return False
                Loop
            Next
            Return False
        End Function

        ''' <summary>Runs a customer action after ms unless a newer action or CancelLater replaces it.</summary>
        Protected Sub Later(ms As Integer, act As Action)
            m_Due = Now.AddMilliseconds(ms)
            m_Action = act
        End Sub

        Protected Sub CancelLater()
            m_Action = Nothing
        End Sub

        Protected Sub Log(s As String)
            If Not m_Quiet Then Console.WriteLine(Now.ToString("HH:mm:ss.fff") & " [" & Me.GetType.Name & "] " & s)
        End Sub

        Private Shared Function Show(s As String) As String
            Dim names As String() = {"NUL", "SOH", "STX", "ETX", "EOT", "ENQ", "ACK", "BEL", "BS", "HT", "LF", "VT", "FF", "CR",
                "SO", "SI", "DLE", "DC1", "DC2", "DC3", "DC4", "NAK", "SYN", "ETB", "CAN", "EM", "SUB", "ESC", "FS", "GS", "RS", "US"}
            Dim sb As New StringBuilder
            For Each c As Char In s
                If AscW(c) < 32 Then sb.Append("<" & names(AscW(c)) & ">") Else If AscW(c) > 126 Then sb.Append("<" & AscW(c).ToString("X2") & ">") Else sb.Append(c)
            Next
            Return sb.ToString
        End Function
#End Region

#Region "Customer"
        ''' <summary>The next answer from --keys, or Nothing when they have run out.</summary>
        Protected Function Key() As String
            If m_Keys.Count = 0 Then Return Nothing
            Return m_Keys.Dequeue.Trim
        End Function

        Protected Shared Function IsCancel(k As String) As Boolean
            Return k IsNot Nothing AndAlso k.ToUpper = "C"
        End Function

        Protected Shared Function NoAnswer(k As String) As Boolean
            Return k Is Nothing OrElse k.ToUpper = "T"
        End Function

        Protected Function Pan() As String
            Dim eq As Integer = Track2.IndexOf("="c)
            Return If(eq < 0, Track2, Track2.Substring(0, eq))
        End Function

        ''' <summary>Encrypted ISO-0 PIN block for the account; sets ksn to the KSN used.</summary>
        Protected Function PinBlock(account As String, ByRef ksn As String) As String
            m_KsnCounter += 1
            ksn = "FFFF9876543210" & m_KsnCounter.ToString("X6")
            Dim digits As String = Text.RegularExpressions.Regex.Replace(account, "\D", "")
            If digits.Length > 0 Then digits = digits.Substring(0, digits.Length - 1)
            Dim panField As String = "0000" & Right(digits.PadLeft(12, "0"c), 12)
            Dim pinField As String = ("0" & Pin.Length.ToString("X") & Pin).PadRight(16, "F"c)
            Dim mask As Byte()
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                mask = sha.ComputeHash(Encoding.ASCII.GetBytes(ksn))
            End Using
            Dim sb As New StringBuilder
            For i As Integer = 0 To 7
                sb.Append((Convert.ToByte(pinField.Substring(i * 2, 2), 16) Xor Convert.ToByte(panField.Substring(i * 2, 2), 16) Xor mask(i)).ToString("X2"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>After the think time, answers a PIN request with prefix + KSN + PIN block, EOT on cancel.</summary>
        Protected Sub PinLater(account As String, prefix As String, ms As Integer)
            If NoAnswer(Pin) Then Return
            Later(ms, Sub()
                          Dim ksn As String = Nothing
                          If IsCancel(Pin) Then Raw(EOT) : Return
                          Dim block As String = PinBlock(account, ksn)
                          Send(prefix & ksn & block)
                      End Sub)
        End Sub

        ''' <summary>Z50 entry (Z50 echo ttt) or Z42 key (Z42 ttt, yesNo): replies reply + key (Y = #, N = *
        ''' for a key), reply + "?" when the pad's own ttt seconds pass unanswered, EOT on cancel.</summary>
        Protected Sub EntryLater(cmd As String, reply As String, yesNo As Boolean)
            Dim secs As Integer = CInt(Val(Left(Mid(cmd, If(yesNo, 4, 5)), 3)))
            Dim k As String = Key()
            If NoAnswer(k) Then
                If secs > 0 Then Later(secs * 1000, Sub() Send(reply & "?"))
            ElseIf IsCancel(k) Then
                Later(Delay, Sub() Raw(EOT))
            Else
                If yesNo Then k = If(k.ToUpper.StartsWith("Y"), "#", If(k.ToUpper.StartsWith("N"), "*", k))
                Later(Delay, Sub() Send(reply & k))
            End If
        End Sub

        ''' <summary>Swipes (or cancels) after the think time, unless --no-swipe.</summary>
        Protected Sub SwipeLater()
            If Not NoSwipe Then Later(Delay, AddressOf Swipe)
        End Sub

        ''' <summary>S95 reply: 46 chars of model/firmware text, then the serial number as 16 digits/spaces.</summary>
        Protected Function SerialNumberReply() As String
            Return (Me.GetType.Name.ToUpper & " SIM OS 1.0 APP 1.0").PadRight(46) &
                Text.RegularExpressions.Regex.Replace(UnitId, "\D", "").PadRight(16).Substring(0, 16)
        End Function
#End Region

    End Class

    Module Program
        Function Main(args As String()) As Integer
            Try
                PadSim.Start(args)
            Catch ex As Exception
                Console.Error.WriteLine("PinPadSim: " & ex.Message & If(TypeOf ex Is IOException, " (a pty needs LD_PRELOAD=ptyioctl.so)", ""))
                Return 2
            End Try
            Thread.Sleep(Timeout.Infinite)
            Return 0
        End Function
    End Module

End Namespace
