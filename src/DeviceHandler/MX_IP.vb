Imports System.ComponentModel
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SIM.DeviceHandler
    ''' <summary>
    ''' The MX pads' TCP transport, plain or SSL. A reader thread keeps what the pad sends in a
    ''' buffer; ReadExisting and ReadChar take from it, and MonitorBuffer raises ReceiveTrigger
    ''' when unread data waits there.
    ''' </summary>
    Friend Class MX_IP

        ''' <summary>
        ''' Raised from MonitorBuffer's worker thread, so handlers run on that thread and not on the
        ''' caller's. bytesWaiting is the buffer length in characters, which equals the byte count
        ''' because Latin1 maps one byte to one character.
        ''' </summary>
        Friend Event ReceiveTrigger(ByVal bytesWaiting As Integer)

        ''' <summary>
        ''' Code page 28591 is ISO-8859-1, which maps each byte value 0-255 to exactly one character
        ''' and back. Bytes therefore pass through ReadLoop and Write unchanged.
        ''' </summary>
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private m_Client As TcpClient
        ''' <summary>
        ''' Holds either the NetworkStream or the SslStream wrapped around it. ReadLoop compares its
        ''' own stream against this field to tell whether it still serves the current connection.
        ''' </summary>
        Private m_Stream As IO.Stream
        ''' <summary>
        ''' Shared by the reader thread and the callers; every append and clear locks on this
        ''' object.
        ''' </summary>
        Private ReadOnly m_Buffer As New StringBuilder
        ''' <summary>
        ''' DoWork reads its poll interval in milliseconds from the RunWorkerAsync argument, so
        ''' whoever starts the worker must pass it.
        ''' </summary>
        Friend WithEvents MonitorBuffer As New BackgroundWorker

        Friend Property MxSSL As Boolean
        ''' <summary>
        ''' A fragment that is matched against the server certificate's Subject when validation
        ''' reports errors. When it is empty, that fallback is off.
        ''' </summary>
        Friend Property MxSSLCertificate As String = String.Empty

        Friend ReadOnly Property IsConnected As Boolean
            Get
                ' TcpClient.Connected reflects the last socket operation, so a dropped pad is only
                ' noticed once a read or write fails.
                Return m_Client IsNot Nothing AndAlso m_Client.Connected
            End Get
        End Property

        ''' <summary>
        ''' Connects to the pad; with retry, a failed attempt is tried once more.
        ''' </summary>
        Friend Function IPConnect(ByVal ip As String, ByVal port As String, Optional ByVal retry As Boolean = True) As Boolean
            ' With retry there are two attempts; without it there is one.
            For attempt As Integer = 1 To If(retry, 2, 1)
                Try
                    ' Closing the previous client makes its reader thread's Read fail, which ends
                    ' that thread.
                    CloseMXIPConnection()
                    m_Client = New TcpClient()
                    ' CInt throws on a non-numeric port; the exception is logged and counts as a
                    ' failed attempt.
                    m_Client.Connect(ip, CInt(port))
                    m_Stream = m_Client.GetStream()
                    If MxSSL Then
                        ' leaveInnerStreamOpen is False, so closing the SslStream also closes the
                        ' network stream.
                        Dim ssl As New SslStream(m_Stream, False, AddressOf ValidateServer)
                        ' The ip is the target host name, so any name mismatch reaches
                        ' ValidateServer as a policy error.
                        ssl.AuthenticateAsClient(ip)
                        m_Stream = ssl
                    End If
                    ' The thread gets its own stream as its argument, which is what the check
                    ' after its loop compares. It is a background thread, so it does not keep the
                    ' process alive.
                    Dim reader As New Thread(AddressOf ReadLoop)
                    reader.IsBackground = True
                    reader.Start(m_Stream)
                    Return True
                Catch ex As Exception
                    objLog.LogText("MX_IP.IPConnect", 0, 0, "Exception: " & ex.Message)
                End Try
            Next
            Return False
        End Function

        Private Function ValidateServer(ByVal sender As Object, ByVal cert As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal errors As SslPolicyErrors) As Boolean
            ' A certificate passes with no errors, or when the Subject contains the configured
            ' fragment. For example, "CN=pad" accepts "CN=pad01, O=Shop" despite chain or name
            ' errors.
            Return errors = SslPolicyErrors.None OrElse (MxSSLCertificate <> String.Empty AndAlso cert.Subject.Contains(MxSSLCertificate))
        End Function

        Private Sub ReadLoop(ByVal stream As Object)
            ' Read returns as soon as any bytes arrive, so one pad message may be appended in
            ' several chunks.
            Dim data(4095) As Byte
            Try
                Do
                    Dim count As Integer = CType(stream, IO.Stream).Read(data, 0, data.Length)
                    ' A count of 0 means the pad closed the connection.
                    If count <= 0 Then Exit Do
                    SyncLock m_Buffer
                        m_Buffer.Append(Latin1.GetString(data, 0, count))
                    End SyncLock
                Loop
            Catch ex As Exception
            End Try
            ' Only the reader of the current stream closes the client, so an old reader exiting
            ' late cannot close a newer connection.
            If stream Is m_Stream Then CloseMXIPConnection()
        End Sub

        Friend Sub Write(ByVal msg As String, ByVal ip As String, ByVal port As String, ByVal timeout As Integer)
            ' Reconnects on demand, with retry. If that fails, the message is dropped without an
            ' error.
            If Not IsConnected AndAlso Not IPConnect(ip, port) Then Exit Sub
            ' timeout is in seconds with a floor of 1; for example, 0 gives 1000 ms.
            m_Client.SendTimeout = Math.Max(timeout, 1) * 1000
            Dim bytes As Byte() = Latin1.GetBytes(msg)
            m_Stream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>
        ''' All unread data; with wait, it first waits up to 100 ms for some to arrive.
        ''' </summary>
        Friend Function ReadExisting(Optional ByVal wait As Boolean = False) As String
            ' Without wait, waitEnd is now and the loop below is skipped.
            Dim waitEnd As Date = Now.AddMilliseconds(If(wait, 100, 0))
            ' Polls every 10 ms and stops at the first data. The text returned may be only part of
            ' a message.
            While wait AndAlso m_Buffer.Length = 0 AndAlso Now < waitEnd
                Thread.Sleep(10)
            End While
            SyncLock m_Buffer
                Dim text As String = m_Buffer.ToString()
                ' The clear runs under the same lock as ToString, so nothing appended between the
                ' two is lost.
                m_Buffer.Length = 0
                Return text
            End SyncLock
        End Function

        Friend Function ReadChar() As String
            SyncLock m_Buffer
                If m_Buffer.Length = 0 Then
                    ' Holding the lock for 5 ms on an empty buffer keeps a caller's polling loop
                    ' from spinning. The empty string means no data.
                    Thread.Sleep(5)
                    Return String.Empty
                End If
                Dim c As String = m_Buffer.ToString(0, 1)
                m_Buffer.Remove(0, 1)
                Return c
            End SyncLock
        End Function

        Friend Sub DiscardInBuffer()
            SyncLock m_Buffer
                m_Buffer.Length = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Polls the buffer every interval (ms, the argument) and raises ReceiveTrigger once for
        ''' each arrival of unread data, until cancelled.
        ''' </summary>
        Private Sub MonitorBuffer_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles MonitorBuffer.DoWork
            ' Tracks whether the previous poll saw data, so the event fires only when the buffer
            ' goes from empty to non-empty. For example, polls of 0, 5, 8, 0, 3 raise it twice,
            ' with 5 and 3.
            Dim raised As Boolean = False
            Do Until MonitorBuffer.CancellationPending
                Dim waiting As Integer = m_Buffer.Length
                If waiting > 0 AndAlso Not raised Then RaiseEvent ReceiveTrigger(waiting)
                raised = waiting > 0
                Thread.Sleep(CInt(e.Argument))
            Loop
            ' Lets RunWorkerCompleted report the run as cancelled.
            e.Cancel = True
        End Sub

        Friend Sub CloseMXIPConnection()
            ' Closing the client ends the current reader thread's Read, and that thread then
            ' exits.
            If m_Client IsNot Nothing Then m_Client.Close()
            m_Client = Nothing
        End Sub

        Friend Sub Shutdown()
            ' CancelAsync only sets a flag, so the worker stops after its current sleep.
            If MonitorBuffer.IsBusy Then MonitorBuffer.CancelAsync()
            CloseMXIPConnection()
        End Sub

    End Class
End Namespace
