Imports System.Net.Sockets
Imports System.Threading
Imports SaxComm8
Namespace SIM
''' <summary>
''' Carries the settings for one payment host connection and sends request text over the transport
''' picked by Send from PaymentEngine and CommMethod. Every transport returns the reply text, or "0"
''' on failure after setting g_ErrorCode and g_ErrorDesc. The b_cancelled flag is checked once a
''' connection exists but before any request byte is written. b_TransactionSent records that the
''' request went out. Clear resets most of this state between transactions.
''' </summary>
Friend Class Communications
    ''' <summary>
    ''' Message texts copied into g_ErrorDesc when a transport fails or is cancelled; each goes with
    ''' the error code set beside it.
    ''' </summary>
    Protected Const ERR_PCCHARGE_NOT_RUNNING As String = "PCCharge is either not running or the path provided is incorrect."
    Protected Const ERR_UNABLE_TO_COMMUNICATE As String = "Unable to connect with the payment engine"
    Protected Const ERR_TIMEOUT As String = "Timeout.  No response receieved from system.  System may be down."
    Protected Const INFO_CUST_CANC As String = "Transaction has been cancelled by customer or cashier."

    ''' <summary>
    ''' Read only by Send, and only for IPCharge does it choose between socket, HTTP, secondary HTTP
    ''' and modem; PCCharge and RiTA act only on IP.
    ''' </summary>
    Private m_CommType As CommType
    Private m_Path As String
    ''' <summary>
    ''' Held as text but passed straight to TcpClient, which takes an Integer port, so a value that
    ''' does not convert to a number throws inside the transport's Try and comes back as "0".
    ''' </summary>
    Private m_Port As String
    ''' <summary>
    ''' For CommType.IP this picks SSLSend (TLS 1.2 over the same host and port) instead of plain
    ''' TCPTransaction.
    ''' </summary>
    Private m_SSL As Boolean = False
    Private m_IPAddress As String
    Private m_URL As String
    Private m_SecondaryURL As String
    ''' <summary>
    ''' Only changes the first log message written by URLPost; posting to SecondaryURL is chosen by
    ''' CommType.RetryURL in Send, not by this flag.
    ''' </summary>
    Private b_RetryURL As Boolean = False
    Private m_URLAttempts As String
    ''' <summary>
    ''' In seconds; every use multiplies by 1000 to get milliseconds, so the 60 set by Clear gives a
    ''' 60000 ms read timeout or file-drop deadline.
    ''' </summary>
    Private m_Timeout As Long
    Private m_UserID As String
    ''' <summary>
    ''' Subject name searched for in the local machine's personal certificate store by
    ''' GetCertificates.
    ''' </summary>
    Private m_SSLCertificate As String
    'Modem specifically for dial-up communication
    Private m_Modem As String
    'Dialup phone number if CommType.Dial is selected.
    Private m_DialupPhoneNumber As String
    ''' <summary>
    ''' First key of the dispatch in Send; with an engine and comm type that match no branch, Send
    ''' returns an empty string.
    ''' </summary>
    Private m_PaymentEngine As PaymentSoftware
    ''' <summary>
    ''' Text parsed with Val in DialTAPI, so "3" gives three dial attempts, while "", "abc" or "0"
    ''' parse below 1 and are raised to one attempt.
    ''' </summary>
    Private m_DialAttempts As String
    ''' <summary>
    ''' Also parsed with Val: "5" gives a 5000 ms sleep between failed dials, and non-numeric text
    ''' gives no pause.
    ''' </summary>
    Private m_DialRedialPause As String
    ''' <summary>
    ''' Set by FileDropINX while it waits for a reply file and cleared once a reply is read; Clear
    ''' resets it too.
    ''' </summary>
    Private TimeoutError As Boolean
    ''' <summary>
    ''' When True, TCPTransaction and SSLSend stop reading as soon as the reply ends with "." CR LF
    ''' instead of waiting for the host to close the connection.
    ''' </summary>
    Private b_UseTIMPassthrough As Boolean = False
    Private m_TIMAttempts As String
    Private CertificateStore As String

    ''' <summary>
    ''' IP is a raw socket (plain or TLS), URL an HTTP POST to URL, RetryURL an HTTP POST to
    ''' SecondaryURL, and DIAL a modem call.
    ''' </summary>
    Public Enum CommType
        IP
        URL
        DIAL
        RetryURL
    End Enum

    Public Enum PaymentSoftware
        PCCharge
        RiTA
        IPCharge
    End Enum
    Public Property CommMethod() As CommType
        Get
            Return m_CommType
        End Get
        Set(ByVal data As CommType)
            m_CommType = data
        End Set
    End Property

    Public Property PaymentEngine() As PaymentSoftware
        Get
            Return m_PaymentEngine
        End Get
        Set(ByVal data As PaymentSoftware)
            m_PaymentEngine = data
        End Set
    End Property

    Public Property Path() As String
        Get
            Return m_Path
        End Get
        Set(ByVal data As String)
            m_Path = data
        End Set
    End Property
    Public Property Port() As String
        Get
            Return m_Port
        End Get
        Set(ByVal data As String)
            m_Port = data
        End Set
    End Property

    Public Property SSL() As Boolean
        Get
            Return m_SSL
        End Get
        Set(ByVal data As Boolean)
            m_SSL = data
        End Set
    End Property
    Public Property SSLCertificate() As String
        Get
            Return m_SSLCertificate
        End Get
        Set(ByVal data As String)
            m_SSLCertificate = data
        End Set
    End Property
    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal data As String)
            m_IPAddress = data
        End Set
    End Property

    Public Property URL() As String
        Get
            Return m_URL
        End Get
        Set(ByVal data As String)
            m_URL = data
        End Set
    End Property

    Public Property SecondaryURL() As String
        Get
            Return m_SecondaryURL
        End Get
        Set(ByVal data As String)
            m_SecondaryURL = data
        End Set
    End Property

    ''' <summary>
    ''' Affects only logging in URLPost; it does not make the class try SecondaryURL.
    ''' </summary>
    Public Property RetryURL() As Boolean
        Get
            Return b_RetryURL
        End Get
        Set(ByVal data As Boolean)
            b_RetryURL = data
        End Set
    End Property

    Public Property URLAttempts() As String
        Get
            Return m_URLAttempts
        End Get
        Set(ByVal data As String)
            m_URLAttempts = data
        End Set
    End Property
    ''' <summary>
    ''' Seconds, not milliseconds; see the conversions in the transports.
    ''' </summary>
    Public Property Timeout() As Long
        Get
            Return m_Timeout
        End Get
        Set(ByVal data As Long)
            m_Timeout = data
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return m_UserID
        End Get
        Set(ByVal data As String)
            m_UserID = data
        End Set
    End Property
    Public Property Modem() As String
        Get
            Return m_Modem
        End Get
        Set(ByVal value As String)
            m_Modem = value
        End Set
    End Property

    Public Property DialupPhoneNumber() As String
        Get
            Return m_DialupPhoneNumber
        End Get
        Set(ByVal value As String)
            m_DialupPhoneNumber = value
        End Set
    End Property

    Public Property DialAttempts() As String
        Get
            Return m_DialAttempts
        End Get
        Set(ByVal value As String)
            m_DialAttempts = value
        End Set
    End Property
    Public Property DialRedialPause() As String
        Get
            Return m_DialRedialPause
        End Get
        Set(ByVal value As String)
            m_DialRedialPause = value
        End Set
    End Property

    Public Property UseTIMPassthrough() As Boolean
        Get
            Return b_UseTIMPassthrough
        End Get
        Set(ByVal value As Boolean)
            b_UseTIMPassthrough = value
        End Set
    End Property

    Public Property TIMAttempts() As String
        Get
            Return m_TIMAttempts
        End Get
        Set(ByVal value As String)
            m_TIMAttempts = value
        End Set
    End Property
    ''' <summary>
    ''' Public so another thread can set it while a transaction is being prepared; each transport
    ''' reads it once, just before writing, and on True returns "0" with Process_Cancelled_by_User.
    ''' FileDropINX never reads it.
    ''' </summary>
    Public b_cancelled As Boolean
    ''' <summary>
    ''' TCP, SSL and HTTP set this just before the write call, so it can be True even when the write
    ''' then fails; DialTAPI sets it only after the modem exchange returned.
    ''' </summary>
    Public b_TransactionSent As Boolean

    ''' <summary>
    ''' Exchanges request and reply as files in the m_Path folder rather than over a network. With
    ''' Extention "OMC" the Data is wrapped in XML_FILE and dropped as &lt;UserID&gt;.INX; with any
    ''' other value Data is treated as a response code and dropped as &lt;KSN&gt;.IMC. It then polls
    ''' for &lt;KSN&gt;.omc or &lt;UserID&gt;.OUX until the deadline, returning that file's text, or
    ''' "0" on error or timeout.
    ''' </summary>
    Public Function FileDropINX(ByVal Data As String, ByVal KSN As String, ByVal Extention As String) As String
        objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "Entering PCC File Drop")

        Dim xml As String
        Dim TRNFile As String
        Dim OMCFile As String
        Dim OUXFile As String
        Dim INXFile As String
        Dim replyReader As System.IO.StreamReader
        Dim sReturnData As String = "0"

        ' Assume timeout until a reply file has been read.
        TimeoutError = True
        Try
            ' Removes a reply left from an earlier exchange so the poll below cannot mistake it
            ' for this one; a missing file is not an error for File.Delete.
            System.IO.File.Delete(m_Path & m_UserID & ".oux")
            Dim PCCSystem As String = m_Path & "SYS.pcc"

            ' Presence of SYS.pcc in the folder is taken to mean the engine is not running, so
            ' nothing is written and code 1 is returned with "0".
            If System.IO.File.Exists(PCCSystem) Then
                g_ErrorCode = 1
                g_ErrorDesc = ERR_PCCHARGE_NOT_RUNNING
                sReturnData = "0"
                Return sReturnData
            End If

            Dim tmpDataStream As System.IO.StreamWriter
            If Extention = "OMC" Then
                xml = "<XML_FILE>" & Data & "</XML_FILE>"
                TRNFile = m_Path & m_UserID & ".trn"
                INXFile = m_Path & m_UserID & ".INX"
                objLog.LogText("Comm.File", ErrorLevel.Information, LogLevel.Verbose, ">>>Request: " & objLog.MaskRequest(Data.Replace(vbCrLf, "")))
            Else
                ' PadLeft only widens short codes: "5" becomes "05", while "123" is left
                ' unchanged.
                xml = "<XML_FILE><IMC_RESP>" & Data.PadLeft(2, "0"c) & "</IMC_RESP></XML_FILE>"
                TRNFile = m_Path & KSN & ".trn"
                INXFile = m_Path & KSN & ".IMC"
            End If
            ' Written under a .trn name first and renamed afterwards, so the request appears under
            ' the name the engine watches only once it is complete; File.Move throws if that
            ' target already exists, which ends in code 20.
            tmpDataStream = System.IO.File.CreateText(TRNFile)
            tmpDataStream.WriteLine(xml)
            tmpDataStream.Close()

            System.IO.File.Move(TRNFile, INXFile)

            ' A Timeout of 60 puts the deadline 60000 ms from now; the loop checks both names
            ' continuously with no wait between checks.
            Dim EndTime As DateTime = Now.AddMilliseconds(m_Timeout * 1000)
            While (Now < EndTime)
                ' The two reply names use different keys, KSN for .omc and UserID for .OUX, so
                ' callers must pass the same KSN and UserID that named the request.
                OMCFile = m_Path & KSN & ".omc"
                OUXFile = m_Path & m_UserID & ".OUX"

                If System.IO.File.Exists(OMCFile) Then
                    objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "OMC File found")
                    ' Short pause so the writer can finish the file before it is opened and read.
                    System.Threading.Thread.Sleep(50)
                    replyReader = System.IO.File.OpenText(OMCFile)
                    sReturnData = replyReader.ReadToEnd
                    replyReader.Close()
                    ' Deleted after reading so the next call starts without a stale reply.
                    System.IO.File.Delete(OMCFile)
                    TimeoutError = False
                    Exit While

                ElseIf System.IO.File.Exists(OUXFile) Then

                    objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "OUX File found")
                    System.Threading.Thread.Sleep(50)
                    replyReader = System.IO.File.OpenText(OUXFile)
                    sReturnData = replyReader.ReadToEnd
                    objLog.LogText("Comm.File", ErrorLevel.Information, LogLevel.Verbose, "<<<Response: " & Trim(objLog.MaskRequest(sReturnData.Replace(vbCrLf, ""))))
                    replyReader.Close()
                    System.IO.File.Delete(OUXFile)
                    TimeoutError = False
                    Exit While
                End If
            End While

            ' "0" doubles as the no-reply marker, so a reply file holding exactly "0" is treated
            ' as a timeout, while an empty reply file returns an empty string.
            If sReturnData = "0" Then
                TimeoutError = True
            Else
                objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "Exiting PCC File Drop")
                Return sReturnData
            End If


            If TimeoutError = True Then
                ' Code 6 distinguishes a missed deadline from code 1 (engine not running) and code
                ' 20 (file system exception).
                g_ErrorCode = 6
                g_ErrorDesc = ERR_TIMEOUT
                objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "Error: Timeout waiting for file")
                sReturnData = "0"
                Return sReturnData
            End If

        Catch ex As Exception
            ' Any file access problem, such as a missing folder or a rename onto an existing file,
            ' ends here with code 20.
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            sReturnData = "0"
            objLog.LogText("Comm.File", ErrorLevel.Detail, LogLevel.Detail, "Error: " & ex.Message)
            Return sReturnData
        End Try

        Return sReturnData

    End Function

    ''' <summary>
    ''' Opens a plain TCP connection to IPAddress and Port, writes the request as ASCII, and gathers
    ''' the reply until the host closes the connection or, in passthrough mode, the sentinel
    ''' arrives. Connect failures give code 40. A read timeout surfaces as an IOException, which is
    ''' not a SocketException, so it lands in the general Catch with code 20. Every failure returns
    ''' "0".
    ''' </summary>
    Private Function TCPTransaction(ByVal XMLStream As String) As String
        Dim reply As String
        objLog.LogText("Comm.TCP", ErrorLevel.Detail, LogLevel.Detail, "Entering TCPTransaction")
        Dim objTCPClient As New TcpClient

        Try
            ' Port is converted from its string form here; a refused or unreachable host raises
            ' SocketException.
            objTCPClient.Connect(m_IPAddress, m_Port)
            Dim netStream As NetworkStream = objTCPClient.GetStream()

            If netStream.CanWrite = True And netStream.CanRead = True Then

                ' VB sizes arrays by upper bound, so a ReceiveBufferSize of 8192 yields 8193
                ' bytes; each Read fills at most that many.
                Dim recBuff(objTCPClient.ReceiveBufferSize) As Byte
                Dim sndBuff(0) As Byte
                ' ASCII encoding turns any non-ASCII character into "?", and the host receives
                ' exactly these bytes.
                sndBuff = System.Text.Encoding.ASCII.GetBytes(XMLStream)
                ' Applies to each Read separately: with Timeout 60, any single wait longer than
                ' 60000 ms throws.
                netStream.ReadTimeout = (m_Timeout * 1000)

                ' Checked after the connection is open but before writing, so a cancelled request
                ' never reaches the host.
                If b_cancelled Then
                    g_ErrorCode = Errors.Process_Cancelled_by_User
                    g_ErrorDesc = INFO_CUST_CANC
                    objLog.LogText("Comm.TCP", ErrorLevel.Information, LogLevel.Verbose, "Transaction cancelled")
                    reply = "0"
                    Return reply
                Else
                    b_TransactionSent = True


                    netStream.Write(sndBuff, 0, sndBuff.Length)
                    objLog.LogText("Comm.TCP", ErrorLevel.Information, LogLevel.Verbose, "Transaction sent to host at " & m_IPAddress & ":" & m_Port)
                    objLog.LogText("Comm.TCP", ErrorLevel.Information, LogLevel.Verbose, ">>>Request: " & objLog.MaskRequest(XMLStream.Replace(vbCrLf, "")))

                    ' Read the results until we're done or the socket times out.
                    ' A passthrough reply also ends at its "." CR LF sentinel.
                    Dim bytesRead As Integer
                    ' Each chunk is decoded and appended. Without passthrough the loop ends only
                    ' when Read returns 0, meaning the host closed its side. With passthrough a
                    ' reply such as "OK" followed by "." CR LF ends it at once, though a chunk
                    ' boundary falling just after a "." CR LF inside the body would also end it.
                    Do
                        bytesRead = netStream.Read(recBuff, 0, recBuff.Length)
                        reply = reply & System.Text.Encoding.ASCII.GetString(recBuff, 0, bytesRead)
                    Loop Until (b_UseTIMPassthrough AndAlso reply.EndsWith("." & vbCrLf)) OrElse bytesRead = 0
                    objLog.LogText("Comm.TCP", ErrorLevel.Information, LogLevel.Verbose, "Bytes Read " & objTCPClient.ReceiveBufferSize & ". Closing socket")

                    ' Strips NUL characters that some hosts pad replies with, so callers parse
                    ' only text.
                    reply = reply.Replace(vbNullChar, "")

                    objLog.LogText("Comm.TCP", ErrorLevel.Information, LogLevel.Verbose, "<<<Response: " & Trim(objLog.MaskRequest(reply.Replace(vbCrLf, ""))))

                End If

            ElseIf netStream.CanRead = False Then
                ' Reached when the stream cannot be used in one direction; both cases report code
                ' 1 with the same message.
                g_ErrorCode = 1
                g_ErrorDesc = ERR_UNABLE_TO_COMMUNICATE
                objLog.LogText("Comm.TCP", ErrorLevel.Error, LogLevel.Normal, "Unable to write data to server. Closing socket")
                objTCPClient.Close()
                reply = "0"
                Exit Try
            ElseIf netStream.CanWrite = False Then
                g_ErrorCode = 1
                g_ErrorDesc = ERR_UNABLE_TO_COMMUNICATE
                objLog.LogText("Comm.TCP", ErrorLevel.Error, LogLevel.Normal, "Unable to read data from server. Closing socket")
                objTCPClient.Close()
                reply = "0"
                Exit Try
            End If
        Catch ex As SocketException
            ' SocketException comes mostly from Connect, so code 40 marks a connection failure;
            ' code 20 covers everything else, including read timeouts.
            g_ErrorCode = 40
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.TCP", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            reply = "0"
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.TCP", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            objTCPClient.Close()
            reply = "0"

        End Try
        objTCPClient.Close()
        Return reply
    End Function

    ''' <summary>
    ''' Same exchange as TCPTransaction, but the socket is wrapped in a TLS 1.2 SslStream by
    ''' RetrieveSocketStream. The TcpClient constructor connects immediately, so an unreachable host
    ''' raises SocketException and code 40. A failed handshake or an empty certificate store returns
    ''' "0" with the code already set by the helpers.
    ''' </summary>
    Private Function SSLSend(ByVal XMLStream As String) As String
        Dim reply As String
        objLog.LogText("Comm.SSL", ErrorLevel.Detail, LogLevel.Detail, "Entering SSLTransaction")
        Try
            Dim socket As New System.Net.Sockets.TcpClient(m_IPAddress, m_Port)
            Dim stream As System.Net.Security.SslStream = Nothing

            ' The stream comes back through the ByRef argument and stays Nothing when the helper
            ' returns False.
            If Not RetrieveSocketStream(socket, stream) Then
                Return ("0")
            End If

            If stream.CanWrite = True And stream.CanRead = True Then

                Dim recBuff(socket.ReceiveBufferSize) As Byte
                Dim sndBuff(0) As Byte
                sndBuff = System.Text.Encoding.ASCII.GetBytes(XMLStream)
                ' Seconds to milliseconds, as in TCPTransaction; each Read may wait this long.
                stream.ReadTimeout = m_Timeout * 1000

                ' Cancellation is honoured only after the handshake, before any request byte is
                ' encrypted and sent.
                If b_cancelled Then
                    g_ErrorCode = Errors.Process_Cancelled_by_User
                    g_ErrorDesc = INFO_CUST_CANC
                    objLog.LogText("Comm.SSL", ErrorLevel.Information, LogLevel.Verbose, "Transaction cancelled")
                    reply = "0"
                    Return reply
                Else
                    b_TransactionSent = True
                    stream.Write(sndBuff, 0, sndBuff.Length)
                    objLog.LogText("Comm.SSL", ErrorLevel.Information, LogLevel.Verbose, "Transaction sent to host at " & m_IPAddress & ":" & m_Port)
                    objLog.LogText("Comm.SSL", ErrorLevel.Information, LogLevel.Verbose, ">>>Request: " & objLog.MaskRequest(XMLStream.Replace(vbCrLf, "")))

                    ' Read the results until we're done or the socket times out.
                    ' A passthrough reply also ends at its "." CR LF sentinel.
                    Dim bytesRead As Integer
                    ' Same stop rule as the plain TCP read: host closes the stream, or passthrough
                    ' sees the "." CR LF ending.
                    Do
                        bytesRead = stream.Read(recBuff, 0, recBuff.Length)
                        reply = reply & System.Text.Encoding.ASCII.GetString(recBuff, 0, bytesRead)
                    Loop Until (b_UseTIMPassthrough AndAlso reply.EndsWith("." & vbCrLf)) OrElse bytesRead = 0
                    objLog.LogText("Comm.SSL", ErrorLevel.Information, LogLevel.Verbose, "Bytes Read " & socket.ReceiveBufferSize & ". Closing socket")

                    reply = reply.Replace(vbNullChar, "")

                    objLog.LogText("Comm.SSL", ErrorLevel.Information, LogLevel.Verbose, "<<<Response: " & Trim(objLog.MaskRequest(reply.Replace(vbCrLf, ""))))

                End If

            ElseIf stream.CanRead = False Then
                g_ErrorCode = 1
                g_ErrorDesc = ERR_UNABLE_TO_COMMUNICATE
                objLog.LogText("Comm.SSL", ErrorLevel.Error, LogLevel.Normal, "Unable to write data to server. Closing socket")
                socket.Close()
                reply = "0"
            ElseIf stream.CanWrite = False Then
                g_ErrorCode = 1
                g_ErrorDesc = ERR_UNABLE_TO_COMMUNICATE
                objLog.LogText("Comm.SSL", ErrorLevel.Error, LogLevel.Normal, "Unable to read data from server. Closing socket")
                socket.Close()
                reply = "0"
            End If
            ' Closing the TcpClient also ends the SslStream's underlying network stream.
            socket.Close()
        Catch ex As System.Net.Sockets.SocketException
            g_ErrorCode = 40
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.SSL", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)

            reply = "0"
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.SSL", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            reply = "0"
        End Try

        Return reply
    End Function

    ' The following method is invoked by the RemoteCertificateValidationDelegate. 
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean
        ' copy this code from Microsoft's MSDN - How to: Implement Client and Server Authentication Using SslStream
        'http://msdn.microsoft.com/en-us/library/ms416641.aspx

        ' We accept the certificate only when the platform's validation reports no policy errors.
        If (errors = System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable) Then
            ' SslPolicyErrors is a flags value, so this equality logs only when the missing
            ' certificate is the sole problem; the result below still rejects it.
            objLog.LogText("Comm.VSC", ErrorLevel.Error, LogLevel.Normal, "Client certificate is not available")
        End If
        ' Any chain or name problem returns False, which makes AuthenticateAsClient throw inside
        ' RetrieveSocketStream and fail the transaction with code 20.
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function


    ' The following method is invoked by the LocalCertificateSelectionCallback delegate. 
    Private Function SelectLocalCertificate(ByVal sender As Object, ByVal targetHost As String, ByVal localCertificate As System.Security.Cryptography.X509Certificates.X509CertificateCollection, ByVal remotecertficate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal acceptableIssuers() As String) As System.Security.Cryptography.X509Certificates.X509Certificate

        ' The candidates are the collection GetCertificates built and passed to
        ' AuthenticateAsClient, so the first match by subject name, or the first certificate in
        ' the store, is offered to the server.
        If (localCertificate Is Nothing) Or (localCertificate.Count = 0) Then
            Return Nothing
        Else
            Return localCertificate(0)
        End If
    End Function

    'Takes the socket stream and attempts to turn it into an Secure SSL stream.  
    'returns true if it can be done
    Private Function RetrieveSocketStream(ByVal socket As System.Net.Sockets.TcpClient, ByRef socketStream As System.Net.Security.SslStream) As Boolean
        ' Cleared first so callers see Nothing whenever False is returned.
        socketStream = Nothing
        Try
            ' Create and authenticate the SslStream that contains the local certificate and the certificates in the local store.
            Dim Certificates As New System.Security.Cryptography.X509Certificates.X509CertificateCollection
            ' No handshake is attempted without at least one local certificate; GetCertificates
            ' has already set the error code.
            If Not GetCertificates(Certificates) Then
                Return False
            End If

            ' With leaveInnerStreamOpen False, closing the SslStream also closes the socket's
            ' network stream; the two delegates decide server trust and which client certificate
            ' to offer.
            socketStream = New System.Net.Security.SslStream(socket.GetStream(), False, AddressOf ValidateServerCertificate, AddressOf SelectLocalCertificate)
            ' IPAddress serves as the target host name, so the server certificate must be issued
            ' for that exact text or validation reports a name mismatch; only TLS 1.2 is offered
            ' and revocation is not checked.
            socketStream.AuthenticateAsClient(m_IPAddress, Certificates, System.Security.Authentication.SslProtocols.Tls12, False)
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.RSS", ErrorLevel.Error, LogLevel.Normal, "Retrieve Socket Stream exception: " & ex.Message)
            Return False
        End Try

        Return True
    End Function

    'Load the certificate collection with all available certificates.
    Private Function GetCertificates(ByRef Certificates As System.Security.Cryptography.X509Certificates.X509CertificateCollection) As Boolean
        ' Reads the LocalMachine personal ("My") store, which the process needs permission to
        ' open.
        Certificates = Nothing
        Try
            Dim CertStore As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            CertStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            ' FindBySubjectName matches any certificate whose subject contains SSLCertificate;
            ' validOnly False keeps expired or untrusted ones as candidates.
            Dim coll As System.Security.Cryptography.X509Certificates.X509CertificateCollection = CertStore.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectName, m_SSLCertificate, False)
            ' With no match the whole store is offered, so three unrelated certificates and a
            ' wrong name still give three candidates, of which SelectLocalCertificate takes the
            ' first.
            If coll.Count = 0 Then
                Certificates = CertStore.Certificates
            Else
                Certificates = coll
            End If
            ' An empty store is the only case that fails here without an exception, with code 20.
            If Certificates.Count = 0 Then
                objLog.LogText("Comm.GetCert", ErrorLevel.Error, LogLevel.Normal, "No certificates in certificate store ")
                g_ErrorCode = 20
                g_ErrorDesc = "No certificates in certificate store "
                Return False
            End If
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.GetCert", ErrorLevel.Error, LogLevel.Normal, "Get Certificates exception: " & ex.Message)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Posts the request as text/xml to URL and returns the whole response body, or "0" on any
    ''' exception. WebRequest.Create and the header setup sit outside the Try, so a malformed URL
    ''' throws to Send's caller instead of returning "0".
    ''' </summary>
    Private Function URLPost(ByVal XMLStream As String) As String
        If b_RetryURL Then
            objLog.LogText("Comm.URL", ErrorLevel.Detail, LogLevel.Detail, "Attempting Primary URLPost")
        Else
            objLog.LogText("Comm.URL", ErrorLevel.Detail, LogLevel.Detail, "Entering URLPost")
        End If
        Dim CommWeb As System.Net.HttpWebRequest = System.Net.WebRequest.Create(m_URL)
        Dim URLReply As String = String.Empty
        Dim SendBuff() As Byte = System.Text.Encoding.ASCII.GetBytes(XMLStream)
        CommWeb.Method = "POST"
        CommWeb.ContentType = "text/xml"
        ' ContentLength counts characters, which matches SendBuff's byte count only because ASCII
        ' encodes one byte per character.
        CommWeb.ContentLength = XMLStream.Length

        Try
            ' Getting the request stream opens the connection, so a cancelled transaction still
            ' connects but sends no body.
            Dim CommStream As IO.Stream = CommWeb.GetRequestStream

            If b_cancelled Then
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                objLog.LogText("Comm.URL", ErrorLevel.Information, LogLevel.Verbose, "Transaction was cancelled")
                Return "0"
            Else
                b_TransactionSent = True
                CommStream.Write(SendBuff, 0, SendBuff.Length)
                objLog.LogText("Comm.URL", ErrorLevel.Information, LogLevel.Verbose, "Transaction sent to host at " & m_URL)
                objLog.LogText("Comm.URL", ErrorLevel.Information, LogLevel.Verbose, ">>>Request: " & objLog.MaskRequest(XMLStream.Replace(vbCrLf, "")))

                ' A non-success HTTP status raises WebException from GetResponse and ends in the
                ' Catch with code 20.
                Dim CommResponse As System.Net.HttpWebResponse = CType(CommWeb.GetResponse(), System.Net.HttpWebResponse)
                Dim ResponseStream As IO.Stream = CommResponse.GetResponseStream
                ' The reply is decoded as UTF-8 even though the request was sent as ASCII.
                Dim myStreamReader As New IO.StreamReader(ResponseStream, System.Text.Encoding.UTF8)
                URLReply = myStreamReader.ReadToEnd

                objLog.LogText("Comm.URL", ErrorLevel.Information, LogLevel.Verbose, "Got Response. Closing connection")
                objLog.LogText("Comm.URL", ErrorLevel.Information, LogLevel.Verbose, "<<<Response: " & Trim(objLog.MaskRequest(URLReply.Replace(vbCrLf, ""))))

                CommResponse.Close()
                myStreamReader.Close()
                ResponseStream.Close()
                CommStream.Close()
            End If
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.URL", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            URLReply = "0"
        End Try

        Return URLReply
    End Function

    ''' <summary>
    ''' Same POST as URLPost but aimed at SecondaryURL; Send calls it only for CommType.RetryURL,
    ''' and it does not fall back to the primary URL.
    ''' </summary>
    Public Function URLPostRetry(ByVal XMLStream As String) As String

        objLog.LogText("Comm.RetryURL", ErrorLevel.Detail, LogLevel.Detail, "Attempting Secondary URLPost")

        Dim CommWeb As System.Net.HttpWebRequest = System.Net.WebRequest.Create(m_SecondaryURL)
        Dim URLReply As String = String.Empty
        Dim SendBuff() As Byte = System.Text.Encoding.ASCII.GetBytes(XMLStream)
        CommWeb.Method = "POST"
        CommWeb.ContentType = "text/xml"
        ' Same character-count rule as URLPost; valid only while the body is ASCII.
        CommWeb.ContentLength = XMLStream.Length

        Try
            ' Connection opens here, before the cancellation check below.
            Dim CommStream As IO.Stream = CommWeb.GetRequestStream

            If b_cancelled Then
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                objLog.LogText("Comm.RetryURL", ErrorLevel.Information, LogLevel.Verbose, "Transaction was cancelled")
                Return "0"
            Else
                b_TransactionSent = True
                CommStream.Write(SendBuff, 0, SendBuff.Length)
                objLog.LogText("Comm.RetryURL", ErrorLevel.Information, LogLevel.Verbose, "Transaction sent to host at " & m_SecondaryURL)
                objLog.LogText("Comm.RetryURL", ErrorLevel.Information, LogLevel.Verbose, ">>>Request: " & objLog.MaskRequest(XMLStream.Replace(vbCrLf, "")))

                Dim CommResponse As System.Net.HttpWebResponse = CType(CommWeb.GetResponse(), System.Net.HttpWebResponse)
                Dim ResponseStream As IO.Stream = CommResponse.GetResponseStream
                Dim myStreamReader As New IO.StreamReader(ResponseStream, System.Text.Encoding.UTF8)
                URLReply = myStreamReader.ReadToEnd

                objLog.LogText("Comm.RetryURL", ErrorLevel.Information, LogLevel.Verbose, "Got Response. Closing connection")
                objLog.LogText("Comm.RetryURL", ErrorLevel.Information, LogLevel.Verbose, "<<<Response: " & Trim(objLog.MaskRequest(URLReply.Replace(vbCrLf, ""))))

                CommResponse.Close()
                myStreamReader.Close()
                ResponseStream.Close()
                CommStream.Close()
            End If
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.RetryURL", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            URLReply = "0"
        End Try

        Return URLReply
    End Function
    ''' <summary>
    ''' Dials DialupPhoneNumber on the named modem, retrying up to DialAttempts times with
    ''' DialRedialPause seconds between failures. Once connected it checks cancellation, sends the
    ''' message through the modem's IPC handling, disconnects and stops. Example: attempts "3",
    ''' pause "5", and three failed dials give two 5-second waits, then code 41 and "0".
    ''' </summary>
    Private Function DialTAPI(ByVal Xmlstream As String) As String
        objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, "Entering Process")
        Dim DialReply As String = ""
        Dim AttemptsLeft As Integer = Val(m_DialAttempts)
        Dim PauseSeconds As Integer = Val(m_DialRedialPause)
        If AttemptsLeft < 1 Then AttemptsLeft = 1
        Try
            ' Built with the IPC default settings and handed the URL property value.
            Dim MyModem As New SIM.BELTERIX.SIM.Modem(SIM.BELTERIX.SIM.Modem.DefaultSettings.IPC)
            MyModem.URL = URL
            While (AttemptsLeft > 0)
                objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, "Dial attempts remaining: " & AttemptsLeft)
                ' A failed connect only consumes an attempt; exceptions from the modem skip the
                ' remaining attempts and go to the Catch with code 20.
                If MyModem.Connect(m_DialupPhoneNumber, m_Modem, True) Then
                    If b_cancelled Then
                        g_ErrorCode = Errors.Process_Cancelled_by_User
                        g_ErrorDesc = INFO_CUST_CANC
                        objLog.LogText("Comm.DialTAPI", ErrorLevel.Information, LogLevel.Verbose, "Transaction was cancelled")
                        DialReply = "0"
                    Else
                        ' Only IPCharge has a modem message format here; any other engine throws
                        ' and returns "0" with code 20.
                        Select Case m_PaymentEngine
                            Case PaymentSoftware.IPCharge
                                objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, ">>>Request: " & objLog.MaskRequest(Xmlstream.Replace(vbCrLf, "")))
                                DialReply = MyModem.ProcessIPCMessage(Xmlstream)
                                objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, "<<<Response: " & Trim(objLog.MaskRequest(DialReply.Replace(vbCrLf, ""))))
                            Case Else
                                Throw New ApplicationException("Dial unsupported by payment engine.")
                        End Select
                        ' Set after the reply has come back, unlike the network transports, which
                        ' set it before writing.
                        b_TransactionSent = True
                    End If
                    MyModem.Disconnect()

                    Exit While

                Else
                    AttemptsLeft -= 1

                    ' No pause follows the last failed attempt; the error is recorded at once.
                    If AttemptsLeft > 0 Then
                        objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, "Redial pausing " & PauseSeconds.ToString & " seconds.")
                        System.Threading.Thread.Sleep(PauseSeconds * 1000)
                    Else
                        g_ErrorCode = 41
                        g_ErrorDesc = "Unable to connect with modem."
                        objLog.LogText("Comm.DialTAPI", ErrorLevel.Error, LogLevel.Normal, g_ErrorDesc)
                        DialReply = "0"
                    End If
                End If
            End While

        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("Comm.DialTAPI", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
            DialReply = "0"
        End Try
        objLog.LogText("Comm.DialTAPI", ErrorLevel.Detail, LogLevel.Detail, "Exit Process")

        Return DialReply
    End Function

    ''' <summary>
    ''' Lists the names of the SaxComm ports reported as TAPI devices, as a String array. If
    ''' enumeration fails before the array is created, the result is Nothing; when no TAPI port
    ''' exists it is a zero-length array.
    ''' </summary>
    Friend Function GetTAPIDeviceList() As System.Array
        Dim ListCount As Integer
        Dim ComPortList As New Collection
        Dim ListArray As System.Array = Nothing
        objLog.LogText("Comm.GetTAPIDeviceList", ErrorLevel.Detail, LogLevel.Detail, "Entering Process")
        Dim ComPortObject As SaxComm = New SaxComm
        Try
            Dim Port As Object
            For Each Port In ComPortObject.CommPorts
                If ComPortObject.GetPortType(Port) = PortType.ptTapi Then
                    ComPortList.Add(Port)
                End If
            Next
            ListArray = System.Array.CreateInstance(GetType(String), ComPortList.Count)

            For ListCount = 0 To ComPortList.Count - 1
                ' VB Collection items are numbered from 1, hence the +1 when copying into the
                ' zero-based array.
                ListArray(ListCount) = ComPortList.Item(ListCount + 1).ToString
            Next

        Catch ex As Exception
            objLog.LogText("Comm.GetTAPIDeviceList", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
        End Try
        objLog.LogText("Comm.GetTAPIDeviceList", ErrorLevel.Detail, LogLevel.Detail, "Exit Process")

        Return ListArray
    End Function

    ''' <summary>
    ''' Chooses a transport from PaymentEngine and then CommMethod and returns its reply. PCCharge
    ''' and RiTA support only IP (TLS when SSL is set); IPCharge also supports URL, RetryURL and
    ''' DIAL. Any other combination returns an empty string with no error code set, unlike the "0"
    ''' failures returned by the transports.
    ''' </summary>
    Public Function Send(ByVal XMLStream As String) As String
        objLog.LogText("Comm.Send", ErrorLevel.Detail, LogLevel.Detail, "Entering Process")
        Dim sReturnData As String = String.Empty

        Select Case m_PaymentEngine

            Case PaymentSoftware.PCCharge
                If m_CommType = CommType.IP Then
                    If m_SSL Then
                        sReturnData = SSLSend(XMLStream)
                    Else
                        sReturnData = TCPTransaction(XMLStream)
                    End If
                End If
            Case PaymentSoftware.RiTA
                If m_CommType = CommType.IP Then
                    If m_SSL Then
                        sReturnData = SSLSend(XMLStream)
                    Else
                        sReturnData = TCPTransaction(XMLStream)
                    End If
                End If
            Case PaymentSoftware.IPCharge
                If m_CommType = CommType.IP Then
                    If m_SSL Then
                        sReturnData = SSLSend(XMLStream)
                    Else
                        sReturnData = TCPTransaction(XMLStream)
                    End If
                ElseIf m_CommType = CommType.URL Then
                    sReturnData = URLPost(XMLStream)
                ElseIf m_CommType = CommType.RetryURL Then
                    sReturnData = URLPostRetry(XMLStream)
                ElseIf m_CommType = CommType.DIAL Then
                    sReturnData = DialTAPI(XMLStream)
                End If
        End Select
        Return sReturnData

    End Function

    ''' <summary>
    ''' Ensures that the software can connect to the server specified in server address.
    ''' </summary>
    ''' <param name="serverAddress">Payment server address.</param>
    ''' <returns></returns>
    ''' <remarks>The following protocols are supposed;
    ''' tcp, ssl, http, https</remarks>
    Friend Function VerifyConnection(ByVal serverAddress As String) As Boolean
        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Enter")
        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "ServerAddress: " & serverAddress)
        Dim connected As Boolean = False

        Try
            Dim match As System.Text.RegularExpressions.Match = Nothing
            If Not System.Text.RegularExpressions.Regex.IsMatch(serverAddress, "(?<fulladdress>(?<protocol>http|https|tcp|ssl){1}[:]{1}[/]*(?<address>[^:]+)([:]+(?<port>[\d]+))*)") Then
                objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Invalid address.")

            Else
                ' Extract the different parts of the URL
                match = System.Text.RegularExpressions.Regex.Match(serverAddress, "(?<fulladdress>(?<protocol>http|https|tcp|ssl){1}[:]{1}[/]*(?<address>[^:]+)([:]+(?<port>[\d]+))*)")
            End If

            ' A protocol group with no text means the address cannot be classified, so the method
            ' reports not connected.
            If match.Groups("protocol") Is Nothing OrElse String.IsNullOrEmpty(match.Groups("protocol").Value) Then
                objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Missing protocol.")
                Exit Try
            End If

            Select Case match.Groups("protocol").Value.Trim().ToUpper
                Case "HTTP", "HTTPS"
                    Try
                        ' HTTP and HTTPS are checked with a GET on the full address; only status
                        ' 200 counts, and other statuses either throw WebException or leave
                        ' connected False.
                        Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(serverAddress)
                        Dim response As System.Net.HttpWebResponse = request.GetResponse()
                        If response.StatusCode = Net.HttpStatusCode.OK Then
                            connected = True
                        End If
                        response.Close()

                    Catch ex As System.Net.WebException
                        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
                    Catch ex As Exception
                        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
                    End Try

                Case "TCP", "SSL"
                    Dim tcpConnection As New System.Net.Sockets.TcpClient
                    Try

                        ' When the address has no port, the group value is empty and CInt throws,
                        ' which the Catch below logs, leaving connected False.
                        If match.Groups("address") Is Nothing OrElse match.Groups("port") Is Nothing Then
                            objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Missing address information.")
                            Exit Try
                        End If
                        ' For "ssl" only the TCP connection is tried; no TLS handshake takes
                        ' place.
                        tcpConnection.Connect(match.Groups("address").Value, CInt(match.Groups("port").Value))

                        If tcpConnection.Connected Then
                            connected = True
                            tcpConnection.Close()
                        End If

                    Catch ex As Exception
                        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
                    End Try

                Case Else
                    objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Invalid protocol.")
            End Select

        Catch ex As Exception
            objLog.LogText("Comm.VerifyConnection", ErrorLevel.Error, LogLevel.Normal, "Exception: " & ex.Message)
        End Try

        objLog.LogText("Comm.VerifyConnection", ErrorLevel.Detail, LogLevel.Detail, "Exit")
        Return connected
    End Function


    ''' <summary>
    ''' Resets the per-transaction state and most connection settings, with Timeout back to 60
    ''' seconds and the shared error code and text cleared. SSL, CommMethod, PaymentEngine,
    ''' SecondaryURL, RetryURL, the certificate name and the dial attempt and pause settings keep
    ''' their values.
    ''' </summary>
    Public Sub Clear()
        objLog.LogText("Comm.Clear", ErrorLevel.Detail, LogLevel.Detail, "Clearing Communication Properties")
        m_Path = String.Empty
        m_Port = String.Empty
        m_IPAddress = String.Empty
        m_URL = String.Empty
        m_Timeout = 60
        m_UserID = String.Empty
        m_Modem = String.Empty
        m_DialupPhoneNumber = String.Empty
        g_ErrorCode = 0
        g_ErrorDesc = String.Empty
        TimeoutError = False
        b_cancelled = False
        b_TransactionSent = False
    End Sub
End Class
End Namespace
