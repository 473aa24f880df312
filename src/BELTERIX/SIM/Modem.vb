Imports System.Text
Imports System.Text.RegularExpressions
Imports SIM.BELTERIX.Utils

Namespace SIM.BELTERIX.SIM
''' '<summary>
''' '''This class is responsible for all communications via containing serial port with modem.
''' '''</summary>
''' '<remarks>
''' '''</remarks>
Friend Class Modem
    ''' <summary>
    ''' None leaves the SaxComm settings as the component sets them. IPC applies SetIPCDefaults.
    ''' </summary>
    Public Enum DefaultSettings
        None
        IPC
    End Enum

    Private WithEvents tapiComm As New SaxComm8.SaxComm
    Public URL As String = ""
    Private response As String = ""

    ''' '<summary>
    ''' '''This function formats the current message to comply with MX functional 
    ''' '''requirements. It prepends the needed request header to the body, appends
    ''' '''the end of message marker and appends the LRC.
    ''' '''</summary>
    ''' '<remarks>
    ''' '''See "2.3.3.1 Telephone-Based Transactions" of MX Functional Requirement page 35.
    ''' '''</remarks>
    ''' ''' <param name="message">The technical interface message that will be sent to the bank</param>
    ''' ''' <returns>A httppost ready message format</returns>    
    Private Function PrepIPCMessage(ByVal message As String) As String
        objLog.LogText("Modem.PrepIPCMessage", LogType.Entering_Process, 2, "Entering Process")
        Dim sb As New StringBuilder
        Dim host As String = Nothing
        Dim path As String = Nothing

        Try
            Dim m As System.Text.RegularExpressions.Match
            m = Regex.Match(URL, _
                        "^(?#Protocol)(?:(?:ht|f)tp(?:s?)\:\/\/|~\/|\/)?(?#Username:Password)(?:\w+:\w+@)?(?<Domain>(?#Subdomains)(?:(?:[-\w]+\.)+(?#TopLevel Domains)(?:com|org|net|gov|mil|biz|info|mobi|name|aero|jobs|museum|travel|[a-z]{2})|(?#Address or other host)(?:[-\w]+\.)*[-\w]+)(?#Port)(?::[\d]{1,5})?)(?<Path>(?#Directories)(?:(?:(?:\/(?:[-\w~!$+|.,=]|%[a-f\d]{2})+)+|\/)+|\?|#)?)(?#Query)(?:(?:\?(?:[-\w~!$+|.,*:]|%[a-f\d{2}])+=?(?:[-\w~!$+|.,*:=]|%[a-f\d]{2})*)(?:&(?:[-\w~!$+|.,*:]|%[a-f\d{2}])+=?(?:[-\w~!$+|.,*:=]|%[a-f\d]{2})*)*)*(?#Anchor)(?:#(?:[-\w~!$+|.,*:=]|%[a-f\d]{2})*)?$")
            'based on http://regexlib.com/REDetails.aspx?regexp_id=501
            If Not m.Success Then
                Throw New ApplicationException("Unable to parse URL.")
            End If
            ' The Domain group includes any port, for example host:443. Query and anchor are never
            ' part of Path.
            host = m.Groups("Domain").Value
            path = m.Groups("Path").Value

            sb.Append(ControlChars.Stx)
            sb.Append("POST " + path.Trim() + " HTTP/1.1" + ControlChars.CrLf)
            sb.Append("Connection: Keep-Alive" + ControlChars.CrLf)
            sb.Append("Accept-Encoding: gzip, deflate" + ControlChars.CrLf)
            ' Content-Length counts characters of the body, so it equals the byte count only when
            ' every body character is sent as one byte.
            sb.Append("Content-Length: " & message.Length.ToString & ControlChars.CrLf)
            sb.Append("Content-Type: text/xml" + ControlChars.CrLf)
            sb.Append("Expect: 100-continue" + ControlChars.CrLf)
            ' The blank line ends the HTTP headers. Everything after it up to ETX is the body.
            sb.Append("Host: " + host.Trim + ControlChars.CrLf + ControlChars.CrLf) 'add extra CrLf for message separation
            objLog.LogText("Modem.PrepIPCMessage", LogType.Entering_Process, 2, "Header: " & sb.ToString)
            sb.Append(message)
            sb.Append(ControlChars.Etx)
            ' The LRC covers everything built so far, from STX through ETX, and is appended after
            ' ETX.
            sb.Append(StringUtils.GetLRC(sb.ToString))

        Catch ex As Exception
            objLog.LogText("Modem.PrepIPCMessage", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try

        objLog.LogText("Modem.PrepIPCMessage", LogType.Exiting_Process, 2, "Exit Process")

        Return sb.ToString
    End Function

    Private Sub SetIPCDefaults()
        objLog.LogText("Modem.SetIPCDefaults", LogType.Entering_Process, 2, "Entering Process")
        Try
            With tapiComm
                .RThreshold = 0
                .CTSTimeOut = 15
                .DSRTimeOut = 15
                .OutBufferSize = 32000
                .AutoReceive = False
                .InputLen = 0
                .Handshaking = 2
                .DialStatusDialog = 0
                .CaptureMode = 2
            End With

        Catch ex As Exception
            objLog.LogText("Modem.SetIPCDefaults", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try
        objLog.LogText("Modem.SetIPCDefaults", LogType.Exiting_Process, 2, "Exit Process")

    End Sub

    ''' '<summary>
    ''' '''Processes a message to the bank and formats the response into a usable string
    ''' '''</summary>
    ''' '<param name="message">The string to be send to the bank over the line.</param>
    ''' '<returns>The formated bank response as a string.</returns>
    ''' '<remarks>This method will employ all described retry logic required by MX functional requirements.</remarks>
    Public Function ProcessIPCMessage(ByVal message As String) As String
        objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Entering Process")
        Dim bankResponse As String = ""
        Dim expire As DateTime
        Dim match As Boolean

        Try
            message = PrepIPCMessage(message)

            ' PrepIPCMessage logs its failures instead of throwing, so an empty result is treated
            ' here as an error.
            If Not message Is Nothing AndAlso message.Trim.Length > 0 Then
                'per MX pg 33 we should enter the transmit/receive logic
                expire = Now.AddSeconds(10) 'per MX pg 33 
                match = False
                ' Polls until an ENQ arrives or 10 seconds pass. Each poll overwrites response
                ' rather than appending, so the ENQ must appear within a single read.
                While expire > Now AndAlso Not match
                    response = tapiComm.Input
                    If Not response Is Nothing Then
                        match = response.Contains(ControlChars.Enq)
                    End If
                End While

                If Not match Then
                    Throw New ApplicationException("Unable to connect.")
                End If

                'we are connected at this point
                objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Connected")
                ' Decremented before each send, so the request is sent at most three times
                ' (msgretries 2, 1, then 0 ends the loop).
                Dim msgretries As Integer = 3
                Do
                    msgretries -= 1

                    'send request
                    objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Sending Request")
                    If Send(message, 60) Then
                        ' The buffer is cleared before the acknowledgement wait so the ENQ data
                        ' already read cannot count as an ACK or NAK.
                        response = ""
                        match = False
                        expire = Now.AddSeconds(10) 'per MX pg 33 
                        'receive acknowlagement
                        objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Receive Acknowlegement")
                        While expire > Now AndAlso Not match
                            ' Reads accumulate here and keep accumulating in the receive loop
                            ' below, so a response frame that arrives in the same read as the ACK
                            ' is not lost.
                            response += tapiComm.Input()
                            If Not response Is Nothing Then
                                match = response.Contains(ControlChars.Ack) Or response.Contains(ControlChars.Nak)
                            End If
                        End While

                        'test for ACK/NAK response
                        If Not match Then
                            objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Recieved invalid response, resend request.")
                            ' Continue Do jumps to the Loop While test, so this still uses up one
                            ' of the three send attempts.
                            Continue Do
                        End If

                        ' A NAK byte counts as a rejection only when the buffer does not also
                        ' contain the text RESPONSE, compared case-insensitively.
                        If response.Contains(ControlChars.Nak) AndAlso Not response.ToUpper.Contains("RESPONSE") Then 'NACK
                            objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Recieved NAK response, resend request.")
                            match = False
                            Continue Do
                        End If

                        'ACK Recieved at this point
                        'request should have been recieved
                        Dim rcvretries As Integer = 3
                        ' Up to three reads of the response frame. After each LRC failure except
                        ' the last, a NAK is sent and the loop waits again.
                        While rcvretries > 0
                            rcvretries -= 1
                            objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Recieving request response.")

                            expire = Now.AddSeconds(20) 'per MX pg 33 
                            'receive response
                            match = False
                            While expire > Now AndAlso Not match
                                'any ACK/NAK concerns we take care of above in the "response.Contains" code so just reset here
                                response += tapiComm.Input()
                                If Not response Is Nothing Then
                                    ' A frame is STX, at least one non-ETX character, ETX, then
                                    ' exactly one trailing character, of any value, taken as the LRC. The match
                                    ' waits until that LRC character has also arrived.
                                    match = Regex.IsMatch(response, "(?<Response>" & ControlChars.Stx & "[^" & ControlChars.Etx & "]+" & ControlChars.Etx & ")(?<LRC>[\s\S])")
                                End If
                            End While

                            'get response
                            Dim r As System.Text.RegularExpressions.Match = Regex.Match(response, "(?<Response>" & ControlChars.Stx & "[^" & ControlChars.Etx & "]+" & ControlChars.Etx & ")(?<LRC>[\s\S])")

                            If Not r.Success Then
                                Throw New ApplicationException("Unable to parse response.")
                            End If

                            Dim rSection As String = r.Groups("Response").Value
                            Dim lrc As String = r.Groups("LRC").Value
                            'test response for LRC error
                            If Not StringUtils.GetLRC(rSection).Equals(lrc) Then
                                'LRC Error
                                response = ""
                                match = False
                                If rcvretries > 0 Then
                                    objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Sending NAK.")
                                    Send(ControlChars.Nak, 60)
                                Else
                                    objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Last LCR error, terminating transaction.")
                                    ' Setting match ends the outer send loop as well. The buffer
                                    ' was cleared above, so the method then returns an empty
                                    ' string instead of throwing.
                                    match = True
                                End If

                            Else
                                'CORRECT RESPONSE
                                objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Sending ACK.")
                                Send(ControlChars.Ack, 60)
                                match = True
                                ' From here on the buffer holds only STX through ETX, so the
                                ' extraction below can stop at ETX.
                                response = rSection
                                Exit While
                            End If
                        End While

                    Else
                        Throw New ApplicationException("Unable to send request.")
                    End If
                Loop While msgretries > 0 AndAlso Not match

                System.Threading.Thread.Sleep(500)
                objLog.LogText("Modem.ProcessIPCMessage", LogType.Entering_Process, 2, "Sending EOT.")
                ' EOT is sent whenever the send loop ends without an exception, whether or not a
                ' valid response was received.
                Send(ControlChars.Eot, 60)

                ' Takes everything from the RESPONSE element up to, but not including, ETX. With
                ' no match, Value is an empty string, so an empty bankResponse is returned.
                Dim responseMatch As System.Text.RegularExpressions.Match = Regex.Match(response, "(?<Response><RESPONSE[^>]*>[^" & ControlChars.Etx & "]+)")
                bankResponse = responseMatch.Groups("Response").Value
            Else
                Throw New ApplicationException("Empty message string.")
            End If
        Catch ex As Exception
            objLog.LogText("Modem.ProcessIPCMessage", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
            ' Unlike the other methods here, this one logs every failure and also passes it to the
            ' caller.
            Throw ex
        End Try

        objLog.LogText("Modem.ProcessIPCMessage", LogType.Exiting_Process, 2, "Exit Process")
        Return bankResponse
    End Function

    Public Sub New(ByVal defaultSetting As DefaultSettings)
        objLog.LogText("Modem.New", LogType.Entering_Process, 2, "Entering Process")

        Try
            'initialize any default settings
            tapiComm.SerialNumber = "YOUR-SAXCOMM-SERIAL"

            ' Defaults are applied only for IPC. An exception here is logged and the instance is
            ' still created.
            Select Case defaultSetting
                Case DefaultSettings.IPC
                    SetIPCDefaults()
                    Exit Select
            End Select

        Catch ex As Exception
            objLog.LogText("Modem.New", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try

        objLog.LogText("Modem.New", LogType.Exiting_Process, 2, "Exit Process")
    End Sub

    ''' <summary>
    ''' Sends a message over the line as is.
    ''' </summary>
    ''' <param name="data">The string to be sent over the line.</param>
    ''' <returns>True if the send successfully, false otherwise.</returns>
    Public Function Send(ByVal data As String, ByVal timeout As Integer) As Boolean
        objLog.LogText("Modem.Send", LogType.Entering_Process, 2, "Entering Process")
        ' Stays False only when assigning Output throws. The timeout argument does not affect the
        ' result.
        Dim retValue As Boolean = False

        Try
            With tapiComm
                .Output = data
            End With

            retValue = True
        Catch ex As Exception
            objLog.LogText("Modem.Send", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try
        objLog.LogText("Modem.Send", LogType.Exiting_Process, 2, "Exit Process")
        Return retValue
    End Function

    Public Sub Disconnect()
        objLog.LogText("Modem.Disconnect", LogType.Entering_Process, 2, "Entering Process")

        Try
            ' The two-second pauses leave the line silent around the escape string. Hayes-style
            ' modems need this guard time to leave data mode, so that ATH0 is then read as a
            ' hang-up command.
            System.Threading.Thread.Sleep(2000)
            Send("~~~+++~~~", 10)
            System.Threading.Thread.Sleep(2000)
            Send("ATH0" & ControlChars.Cr, 10)
        Catch ex As Exception
            objLog.LogText("Modem.Disconnect", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try

        objLog.LogText("Modem.Disconnect", LogType.Exiting_Process, 2, "Exit Process")
    End Sub

    ''' '<summary>
    ''' '''Connects to the modem on the line.
    ''' '''</summary>
    ''' '<description>
    ''' '''Connection to the modem will be done through TapiComm. The Tapicomm DLL 
    ''' '''has to be registered first so it is usable from the whole application. When
    ''' '''calling out which sim device to use, you have a string returned that identifies
    ''' '''which resource to use. To translate a SIM device to its respective pysical port, 
    ''' '''(and therefore modem) refer the the DeviceMap object in the CPURegistry. This
    ''' '''object is located in class SIDevices in the DeviceRegistry object.
    ''' '''</description>
    ''' '<param name="phoneNumber">The phone number of the bank.</param>
    ''' '<param name="modem">The modem to be used identified by its tapicomm string identifier.</param>
    ''' '<param name="close">Allows the method to close out the current modem and reopen it.</param>
    ''' '<returns>True if the modem opened succesfully, false otherwise.</returns>
    ''' '<remarks></remarks>
    Public Function Connect(ByVal phoneNumber As String, ByVal modem As String, ByVal close As Boolean) As Boolean
        objLog.LogText("Modem.Connect", LogType.Entering_Process, 2, "Entering Process")
        Dim retval As Boolean = False

        Try
            With tapiComm
                ' With close set, an open port is closed first so the new phone number and port
                ' take effect.
                If close AndAlso .PortOpen Then
                    .PortOpen = False
                End If

                ' With close not set and the port already open, the phone number and port stay
                ' unchanged and the call returns True.
                If Not .PortOpen Then
                    .PhoneNumber = phoneNumber
                    .CommPort = modem
                    .PortOpen = True
                End If

                retval = .PortOpen
            End With
        Catch ex As Exception
            objLog.LogText("Modem.Connect", LogType.Errors_and_Warnings, 0, "Exception: " + ex.Message)
        End Try

        objLog.LogText("Modem.Connect", LogType.Exiting_Process, 2, "Exit Process")
        Return retval
    End Function

    Private Sub SetCommValues(ByVal settings As System.Collections.Hashtable)
        Throw New ApplicationException("Method currently unsupported.")
    End Sub
End Class
End Namespace
