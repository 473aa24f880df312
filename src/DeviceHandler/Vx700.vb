' Drives a serial payment terminal by framing text commands, sending them over one SerialPort and
' waiting for ACK, NAK, EOT or a framed reply. Each outgoing frame is built as STX, command text
' and ETX, passed through StringUtils.AddLRC, and sent by SendSimpleMessage (ACK only) or
' SendMessageWithReply (ACK, then a framed answer); both lock on the instance. The send helpers
' set _disableCommEvent so that replies are read inline. Only a successful ActivateMSR clears that
' flag, which lets SP_DataReceived collect an unsolicited swipe frame, parse it with ParseSwipe
' and raise CardSwipe or SwipeCancel. ActivateMSR also starts bgTimer, whose countdown raises
' SwipeTimout unless SP_DataReceived cancels it first. Initialize has to run before the other
' commands, because it applies the port settings and read timeout and opens the port; most
' commands return a failed Result without sending when the port is closed.
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SIM.BELTERIX.Utils

Namespace SIM.DeviceHandler
    Public Class Vx700
        Inherits DeviceHandlerBase
        Implements IPINSupport
        Implements IDisplaySupport
        Implements IDataInputSupport
        Implements IMSRSupport

        ''' <summary>
        ''' The single serial port shared by every command and by the DataReceived handler.
        ''' Initialize applies its settings and its 5000 ms read timeout. The send helpers open it
        ''' on demand if it is closed.
        ''' </summary>
        Private WithEvents SP As New System.IO.Ports.SerialPort

#Region "Data Input"

        ''' <summary>
        ''' Retrieves the account type from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function GetAccountType(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetAccountType

            ' Account type entry has no device command here, so callers get a
            ' NotImplementedException rather than a failed Result and must be ready to catch it.
            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Retrieves the cash back value from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function GetCashBack(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetCashBack

            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Retrieves the confirm amount value from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function ConfirmAmount(ByVal argList As Hashtable) As Result Implements IDataInputSupport.ConfirmAmount

            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Retrieves the CVV number from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function GetCVV(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetCVV

            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Retrieves the ZIP or postal code from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function GetZIP(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetZIP

            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Retrieves a signature from the user
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        Friend Function GetSignature(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetSignature

            Throw New NotImplementedException("Method not supported by child class.")

        End Function

        ''' <summary>
        ''' Parses the custom string sent from the device when a data request was made
        ''' </summary>
        ''' <param name="msg">Message from the device</param>
        ''' <returns>The requested data or null on error</returns>
        Private Function ParseDataRequest(ByVal msg As String) As String

            objLog.LogText("Vx700.ParseDataRequest", 2, 2, "Enter")

            ' Stays Nothing when no Z51 frame is found or the regex throws, and GetManualData
            ' treats either case as no entry.
            Dim strData As String = Nothing

            Try

                ' The reply must start with STX and Z51, and everything up to the first ETX is
                ' captured. For STX, "Z51", " 1225 ", ETX and a trailing character, the method
                ' returns "1225" after trimming.
                Dim strPattern As String = "\x02Z51(?<data>[^\x03]+)\x03"

                If Regex.IsMatch(msg, strPattern) Then

                    strData = Regex.Match(msg, strPattern).Groups("data").Value.Trim()

                End If

            Catch ex As Exception

                objLog.LogText("Vx700.ParseDataRequest", 0, 0, ex.Message)

                ' The shared error fields are set, but the caller still receives Nothing, the same
                ' as for a frame that does not match.
                g_ErrorCode = 20

                g_ErrorDesc = ex.Message

            End Try

            objLog.LogText("Vx700.ParseDataRequest", 2, 2, "Exit")

            Return strData

        End Function

        ''' <summary>
        ''' This routine prompts the user for manual data input on the device.
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object</returns>
        ''' <remarks>Use this routine when gathering manually entered keyboard card information.</remarks>
        Private Function GetManualData(ByVal argList As Hashtable) As Result

            objLog.LogText("Vx700.GetManualData", 2, 2, "Enter")

            Dim rReply As New Result(False)
            ' Only one attempt is made, so a NAK or a missing ACK on the data request is not
            ' retried.
            Dim intAttempts As Integer = 1
            Dim strData As String = Nothing
            Dim strDisplayText As String = Nothing

            'Verify prompt argument
            If argList.Item("PROMPT") Is Nothing Then

                strDisplayText = "Missing Prompt"

            Else

                strDisplayText = argList.Item("PROMPT")

            End If

            ' The prompt is shown first. If SetDisplay fails, no data request is sent and its
            ' failed Result is returned unchanged.
            rReply = SetDisplay(strDisplayText)

            If rReply.Result Then

                Try

                    With SP

                        If .IsOpen Then

                            Dim strMsg As String = Nothing

                            ' The device timeout is padded to three digits, so a TimeOut of "30"
                            ' is sent as "030". A value already longer than three characters goes
                            ' out unchanged.
                            strMsg = STX & "Z500" & TimeOut.PadLeft(3, "0") & ETX

                            ' Every frame in this class is finished by StringUtils.AddLRC before
                            ' it is sent.
                            strMsg = StringUtils.AddLRC(strMsg)

                            Do While intAttempts > 0

                                objLog.LogText("Vx700.GetManualData", 2, 2, "Attempts Remaining:" & intAttempts.ToString())

                                ' After the device ACKs, the wait for the framed answer lasts up
                                ' to TimeOut seconds, and that is how long the user has to key in
                                ' the data.
                                rReply = SendMessageWithReply(strMsg, CInt(TimeOut), True)

                                objLog.LogText("Vx700.GetManualData", 2, 2, "Attempt result: " & rReply.Result.ToString())

                                If rReply.Result Then

                                    strData = ParseDataRequest(rReply.ResultText)

                                    ' A "?" payload, or a reply that is not a Z51 frame, is
                                    ' reported as TIMEOUT with Result False. Callers therefore see
                                    ' it the same way as a real timeout.
                                    If (strData Is Nothing) OrElse (strData = "?") Then

                                        rReply.ResultStatus = Result.RStatus.TIMEOUT

                                        rReply.Result = False

                                    Else

                                        ' On success ResultText holds only the entered data and no
                                        ' longer holds the raw frame.
                                        rReply.ResultText = strData

                                    End If

                                    ' Any reply ends the loop, even one rejected above. Only a
                                    ' failed exchange uses up an attempt.
                                    Exit Do

                                End If

                                intAttempts -= 1

                            Loop

                        Else

                            objLog.LogText("Vx700.GetManualData", 0, 0, "Port closed.")

                        End If

                    End With

                Catch ex As Exception

                    objLog.LogText("Vx700.GetManualData", 0, 0, ex.Message)

                    g_ErrorCode = 20

                    g_ErrorDesc = ex.Message

                End Try

            End If

            objLog.LogText("Vx700.GetManualData", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Prompts the user for the credit card expiration date
        ''' </summary>
        ''' <param name="argList">Custom argument list </param>
        ''' <returns>Standard result object </returns>
        Friend Function GetManualExpDate(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetManualExpDate

            objLog.LogText("Vx700.GetManualExpDate", 2, 2, "Enter")

            Dim rReply As New Result(False)

            Try

                ' A null list and a missing PROMPT are filled in here, because GetManualData reads
                ' argList outside its Try and needs a usable list.
                If argList Is Nothing Then

                    objLog.LogText("Vx700.GetManualExpDate", 2, 2, "Received null argument list, creating one")

                    argList = New Hashtable()

                End If

                If argList.Item("PROMPT") Is Nothing Then

                    objLog.LogText("Vx700.GetManualExpDate", 2, 2, "Received null data request prompt, creating default")

                    ' The default prompt is written into the caller's own Hashtable, so it is
                    ' still there after the call returns.
                    argList.Item("PROMPT") = "ENTER EXPIR DATE"

                End If

            Catch ex As Exception

                objLog.LogText("Vx700.GetManualExpDate", 0, 0, ex.Message)

                g_ErrorCode = 20

                g_ErrorDesc = ex.Message

            End Try

            ' The Result comes straight from GetManualData, including ResultText with the keyed
            ' value on success.
            rReply = GetManualData(argList)

            objLog.LogText("Vx700.GetManualExpDate", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Prompts the user for the manually keyed in credit card
        ''' </summary>
        ''' <param name="argList">Custom argument list </param>
        ''' <returns>Standard result object </returns>
        Friend Function GetManualAccount(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetManualAccount

            objLog.LogText("Vx700.GetManualAccount", 2, 2, "Enter")

            Dim rReply As New Result(False)

            Try

                If argList Is Nothing Then

                    objLog.LogText("Vx700.GetManualAccount", 2, 2, "Received null argument list, creating one")

                    argList = New Hashtable()

                End If

                ' Same defaulting as GetManualExpDate, but with the card prompt written into the
                ' caller's list.
                If argList.Item("PROMPT") Is Nothing Then

                    objLog.LogText("Vx700.GetManualAccount", 2, 2, "Received null data request prompt, creating default")

                    argList.Item("PROMPT") = "ENTER CARD"

                End If

            Catch ex As Exception

                objLog.LogText("Vx700.GetManualAccount", 0, 0, ex.Message)

                g_ErrorCode = 20

                g_ErrorDesc = ex.Message

            End Try

            rReply = GetManualData(argList)

            objLog.LogText("Vx700.GetManualAccount", 2, 2, "Exit")

            Return rReply

        End Function

#End Region

#Region "Common"

        ''' <summary>
        ''' Initialize routine
        ''' </summary>
        ''' <returns>Standard result object </returns>
        Friend Overrides Function Initialize() As Result

            objLog.LogText("Vx700.Initialize", 2, 2, "Enter")

            Dim rReply As New Result(False)
            ' Two tries, each waiting up to 5 seconds for ACK.
            Dim intAttempts As Integer = 2

            Try

                With SP

                    ' The port is closed first because PortName and the line settings must be
                    ' changed while it is closed. It stays closed here and is reopened by
                    ' SendSimpleMessage when the first frame is written.
                    If .IsOpen Then _
                       .Close()

                    .BaudRate = SerialBaud
                    .PortName = SerialPort
                    .DataBits = SerialDataBits
                    ' This read timeout bounds each blocking ReadChar in SendSimpleMessage, so a
                    ' wait there can run past its own deadline by up to 5 seconds.
                    .ReadTimeout = 5000
                    .StopBits = StopBits.One

                    ' A parity code other than E, O or N leaves Parity at its current value, which
                    ' is None on a new SerialPort.
                    Select Case SerialParity
                        Case "E"
                            .Parity = Parity.Even
                        Case "O"
                            .Parity = Parity.Odd
                        Case "N"
                            .Parity = Parity.None
                    End Select

                    Dim strMsg As String = Nothing

                    ' Success here requires the device to ACK this frame, which also confirms that
                    ' the settings above match the device.
                    strMsg = STX & "11" & ETX

                    strMsg = StringUtils.AddLRC(strMsg)

                    Do While intAttempts > 0

                        objLog.LogText("Vx700.Initialize", 2, 2, "Attempts Remaining:" & intAttempts.ToString())

                        rReply = SendSimpleMessage(strMsg, 5, True)

                        objLog.LogText("Vx700.Initialize", 2, 2, "Attempt result: " & rReply.Result.ToString())

                        If rReply.Result Then Exit Do

                        intAttempts -= 1

                    Loop

                End With

            Catch ex As Exception

                objLog.LogText("Vx700.Initialize", 0, 0, ex.Message)

                g_ErrorCode = 20

                g_ErrorDesc = ex.Message

            End Try

            objLog.LogText("Vx700.Initialize", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Retrieves the device's serial number
        ''' </summary>
        ''' <returns>Standard result object </returns>
        Friend Overrides Function RequestDeviceID() As Result

            objLog.LogText("Vx700.RequestDeviceID", 2, 2, "Enter")

            Dim rReply As New Result(False)
            Dim intAttempts As Integer = 2


            Try
                With SP
                    If .IsOpen Then

                        Dim strMsg As String = Nothing

                        strMsg = STX & "S95" & ETX
                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.RequestDeviceID", 2, 2, "Attempts Remaining:" & intAttempts.ToString())
                            ' SendMessageWithReply waits 5 seconds for ACK and then up to 5 more
                            ' for the framed reply.
                            rReply = SendMessageWithReply(strMsg, 5, True)
                            objLog.LogText("Vx700.RequestDeviceID", 2, 2, "Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop

                        If rReply.Result Then
                            'Expected reply: <SOH><Ver><x><PTID><ACK><Dev Serial Num><ExtenedData><CR>(<PTRANNUM><AcquirerID><TransID><TroutD>)  

                            ' Use Regex to parse 
                            Dim strPattern As String = "\x02.{46}(?<serialnum>[\d\s]{16})"

                            ' The pattern skips STX and the next 46 characters, then takes 16
                            ' digits or spaces, and trimming drops padding spaces. When the reply
                            ' is too short or differs, Result becomes False while ResultText keeps
                            ' the raw frame.
                            Dim strMsgRecd As String = rReply.ResultText

                            If Regex.IsMatch(strMsgRecd, strPattern) Then
                                rReply.ResultText = Regex.Match(strMsgRecd, strPattern).Groups("serialnum").ToString().Trim()
                            Else
                                rReply.Result = False

                            End If


                        End If

                    Else
                        objLog.LogText("Vx700.RequestDeviceID", 0, 0, "Port closed.")

                    End If
                End With
            Catch ex As Exception
                objLog.LogText("Vx700.RequestDeviceID", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("Vx700.RequestDeviceID", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Closes the open communications port
        ''' </summary>
        ''' <returns>Standard result object </returns>
        Friend Overrides Function ClosePort() As Result

            objLog.LogText("Vx700.ClosePort", 2, 2, "Enter")

            ' Unlike the other commands, a failure here is only logged and g_ErrorCode and
            ' g_ErrorDesc are left unchanged. Closing a port that is already closed counts as
            ' success.
            Dim rReply As Boolean = False

            Try

                If SP.IsOpen Then SP.Close()

                objLog.LogText("Vx700.ClosePort", 2, 2, "Port Closed")

                rReply = True

            Catch ex As Exception

                objLog.LogText("Vx700.ClosePort", 0, 0, ex.Message)

            End Try

            objLog.LogText("Vx700.ClosePort", 2, 2, "Exit")

            Return New Result(rReply)

        End Function

        ''' <summary>
        ''' Resets device to known state
        ''' </summary>
        ''' <returns>Standard result object</returns>
        Friend Overrides Function Reset() As Result

            objLog.LogText("Vx700.Reset", 2, 2, "Enter")

            Dim rReply As New Result(False)
            Dim strMsg As String
            Dim intAttempts As Integer = 2

            Try

                With SP

                    If .IsOpen Then

                        'Send cancel
                        strMsg = STX & "S00" & ETX

                        strMsg = StringUtils.AddLRC(strMsg)

                        objLog.LogText("Vx700.Reset", 2, 2, "Attempting cancel request...")

                        Do While intAttempts > 0

                            objLog.LogText("Vx700.Reset", 2, 2, "Attempts Remaining:" & intAttempts.ToString())

                            ' The cancel frame waits only 2 seconds per try for ACK, shorter than
                            ' most other commands.
                            rReply = SendSimpleMessage(strMsg, 2, True)

                            objLog.LogText("Vx700.Reset", 2, 2, "Attempt result: " & rReply.Result.ToString())

                            If rReply.Result Then Exit Do

                            intAttempts -= 1

                        Loop

                        'Send query state request
                        strMsg = STX & "S01" & ETX

                        strMsg = StringUtils.AddLRC(strMsg)

                        objLog.LogText("Vx700.Reset", 2, 2, "Attempting query request...")

                        Do While intAttempts > 0

                            objLog.LogText("Vx700.Reset", 2, 2, "Attempts Remaining:" & intAttempts.ToString())

                            ' rReply is overwritten here, so whenever the query runs, its outcome
                            ' is the one the caller sees.
                            rReply = SendSimpleMessage(strMsg, 2, True)

                            objLog.LogText("Vx700.Reset", 2, 2, "Attempt result: " & rReply.Result.ToString())

                            If rReply.Result Then Exit Do

                            intAttempts -= 1

                        Loop

                    Else

                        objLog.LogText("Vx700.Reset", 0, 0, "Port closed.")

                    End If

                End With

            Catch ex As Exception

                objLog.LogText("Vx700.Reset", 0, 0, ex.Message)

                g_ErrorCode = 20

                g_ErrorDesc = ex.Message

            End Try

            objLog.LogText("Vx700.Reset", 2, 2, "Exit")

            Return rReply

        End Function

#End Region

#Region "PIN Pad"

        ''' <summary>
        ''' Prompts user for pin processing
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object </returns>
        Friend Function GetPin(ByVal argList As Hashtable) As Result Implements IPINSupport.GetPin

            objLog.LogText("Vx700.GetPin", 2, 2, "Enter")

            Dim rReply As New Result(False)
            ' One attempt only, with TimeOut seconds allowed for the PIN reply.
            Dim intAttempts As Integer = 1

            Try
                With SP
                    If .IsOpen Then

                        ' Set variables from arguments
                        Dim strMsg As String = Nothing
                        Dim strAccount As String = Nothing
                        Dim strAmount As String = Nothing

                        ' Check that collection has ACCOUNT, AMOUNT used during get pin request 
                        If argList.ContainsKey("ACCOUNT") Then strAccount = argList.Item("ACCOUNT")
                        If argList.ContainsKey("AMOUNT") Then strAmount = argList.Item("AMOUNT")

                        ' Both values must be non-empty. A missing one throws here, and the Catch
                        ' below turns that into the shared error fields and a False Result instead
                        ' of letting it propagate.
                        If String.IsNullOrEmpty(strAccount) Or String.IsNullOrEmpty(strAmount) Then
                            ' Missing data - log and throw
                            Dim strErrMsg As String = "Account or amount data missing."
                            objLog.LogText("Vx700.GetPin", 0, 0, strErrMsg)
                            Throw New Exception(strErrMsg)
                        End If

                        ' The fields after the account are separated by FS, and the prompt and the
                        ' follow-up line travel in the same frame.
                        strMsg = STX & "Z62." & strAccount _
                                & FS & "0412" _
                                & "YPlease Enter Pin" & FS _
                                & " " & FS _
                                & "Processing..." _
                                & ETX

                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.GetPin", 2, 2, "Attempts Remaining:" & intAttempts.ToString())
                            ' ResultText keeps the raw reply frame. Splitting out the key serial
                            ' number and PIN block is done separately by ParsePin.
                            rReply = SendMessageWithReply(strMsg, CInt(TimeOut), True)

                            objLog.LogText("Vx700.GetPin", 2, 2, "Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop
                    Else
                        objLog.LogText("Vx700.GetPin", 0, 0, "Port closed.")
                    End If
                End With
            Catch ex As Exception
                objLog.LogText("Vx700.GetPin", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try
            objLog.LogText("Vx700.GetPin", 2, 2, "Exit")
            Return rReply

        End Function

        ''' <summary>
        ''' Turns a GetPin reply into a Result whose ReturnValues Hashtable holds KSN and PIN.
        ''' Result stays False if the reply does not fit the expected layout.
        ''' </summary>
        Friend Function ParsePin(ByVal msg As String) As Result Implements IPINSupport.ParsePin
            objLog.LogText("Vx700.ParsePin", 2, 2, "Enter")

            Dim ht As New Hashtable
            Dim rReply As New Result(False)

            Try

                ' Sample Response: <ACK> <SOH> Ver <x> PTID <ACK> Device Serial Number <Extended Data> <CR>
                '               (<PTRANSNUM> <ACQUIERERID> <TRANSID > <TROUTD>)? <STX>710(?<pindata>(?<ksn>[\w\d]{10,20})(?<pin>[\w\d]{16}))<ETX>
                Dim strPatternPinResp As String = STX & "710(?<pindata>(?<ksn>[\w\d]{10,20})" _
                            & "(?<pin>[\w\d]{16}))" & ETX

                ' The pattern needs 710, then 10 to 20 word characters of KSN, exactly 16 of PIN,
                ' then ETX. Because the PIN part is fixed, the KSN takes the rest: 30 characters
                ' between 710 and ETX give a 14-character KSN, and 36 give 20. Fewer than 26 or
                ' more than 36 do not match.
                Dim m As Match = Regex.Match(msg, strPatternPinResp)

                ' On no match, Result stays False and ReturnValues is left untouched.
                If m IsNot Nothing AndAlso m.Success AndAlso m.Groups.Count >= 3 Then
                    ht.Add("KSN", m.Groups("ksn").Value)
                    ht.Add("PIN", m.Groups("pin").Value)
                    rReply.Result = True
                    rReply.ReturnValues = ht
                End If
            Catch ex As Exception
                objLog.LogText("Vx700.ParsePin", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("Vx700.ParsePin", 2, 2, "Exit")

            Return rReply

        End Function

#End Region

#Region "Display"

        ''' <summary>
        ''' Displays a message on the device's LCD
        ''' </summary>
        ''' <param name="displayString">Message string</param>
        ''' <returns>Standard result object </returns>
        Friend Function SetDisplay(ByVal displayString As String) As Result Implements IDisplaySupport.SetDisplay

            objLog.LogText("Vx700.SetDisplay", 2, 2, "Enter")

            Dim rReply As New Result(False)
            Dim intAttempts As Integer = 2
            Dim strMsg As String

            Try
                With SP
                    If .IsOpen Then

                        'Sets display
                        strMsg = STX & "Z2" & [SUB] & displayString & ETX
                        ' The display text is placed after SUB unchanged. A Nothing string
                        ' concatenates as empty, so the display is simply cleared of text.
                        strMsg = StringUtils.AddLRC(strMsg)
                        Do While intAttempts > 0
                            objLog.LogText("Vx700.SetDisplay", 2, 2, "Attempts Remaining:" & intAttempts.ToString())
                            ' Two tries with a 5 second ACK wait each. GetManualData checks this
                            ' Result before asking for input.
                            rReply = SendSimpleMessage(strMsg, 5, True)
                            objLog.LogText("Vx700.SetDisplay", 2, 2, "Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop
                    Else
                        objLog.LogText("Vx700.SetDisplay", 0, 0, "Port closed.")
                    End If
                End With
            Catch ex As Exception
                objLog.LogText("Vx700.SetDisplay", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("Vx700.SetDisplay", 2, 2, "Exit")

            Return rReply

        End Function

#End Region

#Region "Magnetic Stripe Reader"

        ' Required by IMSRSupport.
        ' MSR State used during MSR activation/deactivation
        Private _MSRState As IMSRSupport.MSRState

        ' Required by IMSRSupport.
        ' To be fired when a customer swipes their card
        Friend Event CardSwipe(ByVal ht As System.Collections.Hashtable) Implements IMSRSupport.CardSwipe

        ' Required by IMSRSupport.
        ' To be fired when the swipe process is canceled internally by the pad.
        Friend Event SwipeCancel() Implements IMSRSupport.SwipeCancel

        ' Required by IMSRSupport.
        ' To be fired when the swipe process times out.
        Friend Event SwipeTimout() Implements IMSRSupport.SwipeTimout

        ' Required by IMSRSupport.
        ' To be fired when the activate MSR fails.
        Friend Event SwipeError() Implements IMSRSupport.SwipeError

        ''' <summary>
        ''' Always reads False, and assignments are ignored.
        ''' </summary>
        Private Property EnableManualRollOver As Boolean Implements IMSRSupport.EnableManualRollOver
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Private Delegate Function DeactivateMSRDelegate(ByVal ht As Hashtable) As Result
        ''' <summary>
        ''' Lets SP_DataReceived start DeactivateMSR on a thread-pool thread through BeginInvoke, so
        ''' the handler can raise its event without waiting for the two deactivation frames.
        ''' </summary>
        Private _deactivateMSRDelegate As New DeactivateMSRDelegate(AddressOf DeactivateMSR)

        ' Required by IMSRSupport.
        Friend Property MaxSwipeAttempts As Integer Implements IMSRSupport.MaxSwipeAttempts
            Get
                ' Always reads 0, and the setter discards the value.
                Return 0
            End Get
            Set(ByVal value As Integer)
            End Set
        End Property

        ''' <summary>
        ''' Activates the leading track swipe
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object </returns>
        Friend Function ActivateMSR(ByVal argList As Hashtable) As Result Implements IMSRSupport.ActivateMSR

            objLog.LogText("Vx700.ActivateMSR", 2, 2, "Enter")

            Dim rReply As New Result(False)
            Dim intAttempts As Integer = 2
            Dim strMsg As String

            Try

                With SP

                    If .IsOpen Then

                        ' Power on
                        strMsg = STX & "Q40" & ETX
                        ' The power-on Result is overwritten by the MSR-on loop below, so only the
                        ' second frame decides the returned status.
                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.ActivateMSR", 2, 2, "(Power On)Attempts Remaining:" & intAttempts.ToString())
                            rReply = SendSimpleMessage(strMsg, 5, True)
                            objLog.LogText("Vx700.ActivateMSR", 2, 2, "(Power On)Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop

                        ' MSR on
                        intAttempts = 2
                        ' The counter is refilled so the MSR-on frame gets its own two tries,
                        ' however power-on went.
                        strMsg = STX & "S20000" & ETX
                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.ActivateMSR", 2, 2, "(MSR On)Attempts Remaining:" & intAttempts.ToString())
                            rReply = SendSimpleMessage(strMsg, 5, True)
                            objLog.LogText("Vx700.ActivateMSR", 2, 2, "(MSR On)Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop

                        ' Post-processing
                        If rReply.ResultStatus = Result.RStatus.OK Then
                            ' Switch back to data receive mode
                            _disableCommEvent = False

                            ' Only an ACKed MSR-on frame gets here, and clearing _disableCommEvent
                            ' just above is what lets SP_DataReceived take the next frame; any
                            ' later send turns it off again. CancelAsync throws
                            ' InvalidOperationException unless WorkerSupportsCancellation is True,
                            ' so it is set before the worker starts.
                            bgTimer.WorkerSupportsCancellation = True
                            ' Val reads the leading number of TimeOut, so "30" starts a 30 second
                            ' countdown. RunWorkerAsync throws if an earlier countdown is still
                            ' running, and that exception lands in the Catch below.
                            bgTimer.RunWorkerAsync(Val(TimeOut))
                        End If
                    Else
                        objLog.LogText("Vx700.ActivateMSR", 0, 0, "Port closed.")
                    End If
                End With
            Catch ex As Exception
                objLog.LogText("Vx700.ActivateMSR", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("Vx700.ActivateMSR", 2, 2, "Exit")

            Return rReply
        End Function

        ''' <summary>
        ''' Deactivates the leading track swipe
        ''' </summary>
        ''' <param name="argList">Custom argument list</param>
        ''' <returns>Standard result object </returns>
        Friend Function DeactivateMSR(ByVal argList As Hashtable) As Result Implements IMSRSupport.DeactivateMSR

            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "Enter")

            Dim rReply As New Result(False)
            Dim intAttempts As Integer = 2
            Dim strMsg As String

            Try

                With SP

                    If .IsOpen Then

                        'MSR Cancel
                        strMsg = STX & "S00" & ETX
                        ' Cancel goes out before power-off. Each frame gets two 5-second tries, so
                        ' against a silent device the call takes about 20 seconds.
                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "(MSR Cancel)Attempts Remaining:" & intAttempts.ToString())
                            ' Because the send helpers set _disableCommEvent, swipe data arriving
                            ' from here on is no longer handled by SP_DataReceived.
                            rReply = SendSimpleMessage(strMsg, 5, True)
                            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "(MSR Cancel)Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop

                        'MSR power off
                        intAttempts = 2
                        strMsg = STX & "Q41" & ETX
                        strMsg = StringUtils.AddLRC(strMsg)

                        Do While intAttempts > 0
                            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "(Power Off)Attempts Remaining:" & intAttempts.ToString())
                            ' The returned Result is the one from the power-off frame.
                            rReply = SendSimpleMessage(strMsg, 5, True)
                            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "(Power Off)Attempt result: " & rReply.Result.ToString())
                            If rReply.Result Then Exit Do
                            intAttempts -= 1
                        Loop

                    Else
                        objLog.LogText("Vx700.DeactivateMSR", 0, 0, "Port closed.")
                    End If
                End With
            Catch ex As Exception
                objLog.LogText("Vx700.DeactivateMSR", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("Vx700.DeactivateMSR", 2, 2, "Exit")

            Return rReply
        End Function

        ''' <summary>
        ''' Routine to process track data recieved during terminal card data swipe.
        ''' </summary>
        ''' <returns>Hashtable containing data</returns>
        Private Function ParseSwipe(ByVal msg As String) As Hashtable

            objLog.LogText("Vx700.ParseSwipe", 2, 2, "Enter")

            ' MEMBER is the text between the first pair of ^ characters in a % track.
            Dim strMembershipPattern As String = "[\^](?<member>[^\^]+)[\^]"
            ' A track runs from ; or % to the next ?, so one message can yield several tracks.
            Dim strTrackPattern As String = "(?<track>[;%][^?]+[?])"
            ' Needs STX, a two-digit code from 00 to 03, a track start, then anything up to an ETX
            ' and one more character. Because .* is greedy, a message holding two frames is
            ' matched across both, and the code comes from the first frame.
            Dim strMSRCtrlRespPattern As String = "(?<resp>\x02(?<code>0[0-3])[;%].*\x03.{1})"
            ' Used below as a regex pattern. It matches a bare cancel frame that carries no track
            ' data.
            Dim strMSRCancelMsg As String = STX & "03" & ETX
            ' Track II is the account up to = or ;, then optional two-digit year and month, then
            ' the rest up to ?. For ";1234567890=3107123?" the account is "1234567890", the year
            ' "31" and the month "07", so EXPDATE becomes "0731".
            Dim strTrackIIPattern As String = ";(?<track>(?<account>[^=;]+)(?:=(?<year>[0-9]{2})(?<month>[0-9]{2})[^?]*)*)\?"

            ' Returned without a RESULT key when the message fits none of the cases below, and
            ' replaced with Nothing if parsing throws.
            Dim ht As New Hashtable

            Try

                ' Use regex to parse response
                '     Should contain member #, account number, and exp date
                '     Example Msg: \x02 00 ;30000000000000=????? \x03 \x??=Chksum \x02 00 %MEMBER BELTERIX1^BELTERIX/BELTERIX V1^00=????? \x03 \x?? 
                If Regex.IsMatch(msg, strMSRCtrlRespPattern) Then

                    ' Capture IDG MSR swipe codes:  00=Good read 
                    ' 01=General failure 
                    ' 02=Track Data Failure 
                    ' 03=Cancelled
                    Dim RespMatch As Match = Regex.Match(msg, strMSRCtrlRespPattern)

                    ' Code 00 examines every track in the whole message, not only those in the
                    ' first frame. Code 02, and code 01 without a Track II match, add no RESULT.
                    If RespMatch.Groups("code").Value.Equals("00") Then

                        ' Valid Read
                        ht.Add("RESULT", "OK")


                        Dim mColl As MatchCollection = Regex.Matches(msg, strTrackPattern)

                        For Each m As Match In mColl
                            ' There could be several tracks
                            If Not String.IsNullOrEmpty(m.Groups("track").Value) Then

                                ' % tracks feed MEMBER, and ; tracks feed TRACKII, ACCOUNT and
                                ' EXPDATE. Hashtable.Add throws on a repeated key, so two tracks
                                ' of the same kind send control to the Catch, which returns
                                ' Nothing.
                                If m.Groups("track").Value.Contains("%") Then
                                    ' Process Track II membership data
                                    Dim mtString As String = m.Groups("track").Value

                                    If Regex.IsMatch(mtString, strMembershipPattern) Then
                                        ht.Add("MEMBER", Regex.Match(mtString, strMembershipPattern).Groups("member").Value)
                                    End If

                                ElseIf m.Groups("track").Value.Contains(";") Then

                                    ' Process Track II data track
                                    Dim ctString As String = m.Groups("track").Value
                                    Dim ctMatch As Match = Regex.Match(ctString, strTrackIIPattern)

                                    If ctMatch IsNot Nothing AndAlso ctMatch.Groups.Count > 0 Then
                                        ht.Add("TRACKII", IIf(ctMatch.Groups("track") Is Nothing, "", ctMatch.Groups("track").Value))
                                        ht.Add("ACCOUNT", IIf(ctMatch.Groups("account") Is Nothing, "", ctMatch.Groups("account").Value))
                                        Dim mo As String = IIf(ctMatch.Groups("month") Is Nothing, "", ctMatch.Groups("month").Value)
                                        Dim y As String = IIf(ctMatch.Groups("year") Is Nothing, "", ctMatch.Groups("year").Value)
                                        ' EXPDATE is added when either part is non-empty, and it
                                        ' is always month followed by year.
                                        If Not (String.IsNullOrEmpty(mo) And String.IsNullOrEmpty(y)) Then
                                            ht.Add("EXPDATE", mo & y)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    ElseIf RespMatch.Groups("code").Value.Equals("01") Then


                        ' Code 01 is still reported as OK when a Track II pattern appears anywhere
                        ' in the message. This branch never produces EXPDATE or MEMBER.
                        Dim ctMatch As Match = Regex.Match(msg, strTrackIIPattern)

                        If ctMatch.Success Then

                            ht.Add("RESULT", "OK")
                            ht.Add("TRACKII", IIf(ctMatch.Groups("track") Is Nothing, "", ctMatch.Groups("track").Value))
                            ht.Add("ACCOUNT", IIf(ctMatch.Groups("account") Is Nothing, "", ctMatch.Groups("account").Value))

                        End If

                    ElseIf RespMatch.Groups("code").Value.Equals("03") Then

                        ' Swipe cancelled
                        ht.Add("RESULT", "CANCEL")

                    End If

                ElseIf Regex.IsMatch(msg, strMSRCancelMsg) Then    'Cancel message response
                    ' Reached only when the control pattern fails, as it does for a cancel frame
                    ' that carries no track.
                    ht.Add("RESULT", "CANCEL")
                End If


            Catch ex As Exception
                objLog.LogText("Vx700.ParseSwipe", 0, 0, ex.Message)
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                ' Nothing tells SP_DataReceived to raise no event at all.
                ht = Nothing
            End Try

            objLog.LogText("Vx700.ParseSwipe", 2, 2, "Exit")

            Return ht

        End Function

        ''' <summary>
        ''' Sends a message to the device.
        ''' </summary>
        ''' <param name="msg">Message to send</param>
        ''' <param name="discardBuffer">Flag to indicate if the send buffer should be discarded before writing the message data</param>
        ''' <returns>Standard result object </returns>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendMessage(ByVal msg As String, ByVal discardBuffer As Boolean) As Result

            objLog.LogText("Vx700.SendMessage", 2, 2, "Enter")

            ' Every send turns off DataReceived handling, and only ActivateMSR turns it back on.
            _disableCommEvent = True

            Dim rReply As New Result(False)

            Try
                With SP
                    ' The port is opened on demand, and no reply is awaited, so success means only
                    ' that Write returned. This is used for the bare ACK sent from
                    ' SP_DataReceived.
                    If Not .IsOpen Then .Open()
                    If discardBuffer Then .DiscardInBuffer()
                    .Write(msg)
                    rReply.Result = True
                End With
            Catch ex As Exception
                ' Errors are only logged, and the False Result is the only signal.
                objLog.LogText("Vx700.SendMessage", 0, 0, ex.Message)
            End Try
            objLog.LogText("Vx700.SendMessage", 2, 2, "Exit")

            Return rReply
        End Function

        ''' <summary>
        ''' Sends a simple message to the device. Simple message is a single character response message.  This function is used to send the simple message and validate simple response is recieved.  Processing of ACK only.
        ''' </summary>
        ''' <param name="msg">Message to send</param>
        ''' <param name="timeout">Number of seconds to wait before aborting read</param>
        ''' <param name="discardBuffer">Flag to indicate if the send buffer should be discarded before writing the message data</param>
        ''' <returns>Standard result object </returns>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendSimpleMessage(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result

            ' Synchronized locks the instance, so this method, SendMessage and
            ' SendMessageWithReply never interleave on the port, whichever thread calls them. The
            ' lock is re-entrant, which lets SendMessageWithReply call this method.
            objLog.LogText("Vx700.SendSimpleMessage", 2, 2, "Enter")
            objLog.LogText("Vx700.SendSimpleMessage", 2, 2, "TimeOut: " & timeout.ToString())

            _disableCommEvent = True

            Dim rReply As New Result(False)

            Try
                With SP
                    If Not .IsOpen Then .Open()
                    ' Discarding first keeps a stale ACK or NAK in the buffer from being taken as
                    ' the answer to this frame.
                    If discardBuffer Then .DiscardInBuffer()

                    .Write(msg)

                    ' The deadline is counted in seconds from now and is checked only between
                    ' reads.
                    Dim dTimeOut As Date = Now.AddSeconds(timeout)

                    Do
                        Try
                            ' Each ReadChar blocks up to the port ReadTimeout (5000 ms after
                            ' Initialize). With a timeout of 2, the first deadline check can
                            ' therefore come about 5 seconds after the write.
                            Dim ch As Integer = .ReadChar

                            ' Characters other than ACK and NAK are skipped, so unrelated bytes
                            ' arriving first do not end the wait.
                            Select Case ChrW(ch)
                                Case NAK ' NAK
                                    rReply.ResultStatus = Result.RStatus.RECIEVED_NAK
                                    Exit Do
                                Case ACK ' ACK
                                    rReply.ResultStatus = Result.RStatus.OK
                                    rReply.Result = True
                                    Exit Do
                            End Select

                        Catch timeoutEx As TimeoutException
                            ' A read timeout is expected while the device is silent. It is only
                            ' logged, and the deadline decides whether to keep waiting.
                            objLog.LogText("Vx700.SendSimpleMessage", 0, 0, timeoutEx.Message)
                        End Try

                        If dTimeOut < Now Then
                            rReply.ResultStatus = Result.RStatus.TIMEOUT
                            Exit Do
                        End If

                        Thread.Sleep(1)

                    Loop
                End With
            Catch ex As Exception
                ' Failures to open the port or to write end here with Result False and the default
                ' status, and the shared error fields are left alone.
                objLog.LogText("Vx700.SendSimpleMessage", 0, 0, ex.Message)
            End Try
            objLog.LogText("Vx700.SendSimpleMessage", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Sends a message to the device and waits for result.
        ''' </summary>
        ''' <param name="msg">Message to send</param>
        ''' <param name="timeout">Number of seconds to wait before aborting read</param>
        ''' <param name="discardBuffer">Flag to indicate if the send buffer should be discarded before writing the message data</param>
        ''' <returns>Standard result object </returns>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendMessageWithReply(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result
            objLog.LogText("Vx700.SendMessageWithReply", 2, 2, "Enter")
            objLog.LogText("Vx700.SendMessageWithReply", 2, 2, "TimeOut: " & timeout.ToString())
            _disableCommEvent = True
            Dim sReply As String = String.Empty
            Dim rReply As New Result(False)

            Try
                With SP

                    ' The buffer is cleared once here, and SendSimpleMessage is told not to clear
                    ' it again, so a reply that follows the ACK is not discarded.
                    If discardBuffer Then .DiscardInBuffer()

                    ' The ACK wait is fixed at 5 seconds, and the timeout argument bounds only the
                    ' wait for the framed reply. Without an ACK the method returns Result False
                    ' with the constructor's status rather than NAK or TIMEOUT.
                    If SendSimpleMessage(msg, 5, False).Result Then

                        Dim dTimeOut As Date = Now.AddSeconds(timeout)

                        Do
                            Try
                                ' ReadExisting returns whatever is buffered without blocking, so
                                ' text builds up across passes until a whole frame is present.
                                sReply &= .ReadExisting

                                ' A frame counts as complete once STX, at least one character, ETX
                                ' and one more character have arrived. Only then is the device
                                ' ACKed.
                                If Regex.IsMatch(sReply, "\x02.+\x03.{1}") Then
                                    rReply.ResultText = sReply
                                    rReply.Result = True
                                    rReply.ResultStatus = Result.RStatus.OK
                                    .Write(ACK) ' Send ACK 
                                    Exit Do
                                ElseIf sReply.Contains(NAK) Then ' NAK
                                    rReply.ResultText = sReply
                                    rReply.Result = False
                                    rReply.ResultStatus = Result.RStatus.RECIEVED_NAK
                                    Exit Do
                                ElseIf sReply.Contains(EOT) Then ' EOT
                                    rReply.ResultText = sReply
                                    rReply.Result = False
                                    rReply.ResultStatus = Result.RStatus.RECIEVED_EOT
                                    Exit Do
                                End If

                            Catch timeoutEx As TimeoutException
                                objLog.LogText("Vx700.SendMessageWithReply", 0, 0, timeoutEx.Message)
                            End Try

                            If dTimeOut < Now Then
                                rReply.ResultStatus = Result.RStatus.TIMEOUT
                                Exit Do
                            End If

                            ' The 1 ms sleep between ReadExisting calls keeps the loop from
                            ' spinning at full speed on an idle port.
                            Thread.Sleep(1)

                        Loop

                    End If

                End With

            Catch ex As Exception
                objLog.LogText("Vx700.SendMessageWithReply", 0, 0, ex.Message)
            End Try

            objLog.LogText("Vx700.SendMessageWithReply", 2, 2, "Exit")

            Return rReply

        End Function

        ''' <summary>
        ''' Runs on the port's event thread whenever data arrives, but returns at once unless
        ''' ActivateMSR has cleared _disableCommEvent. While the flag is set, the send helpers read
        ''' the incoming bytes themselves.
        ''' </summary>
        Private Sub SP_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SP.DataReceived
            ' Prevent processing on other thread
            If _disableCommEvent Then Exit Sub

            Dim sData As New Text.StringBuilder
            ' Integer.Parse needs TimeOut to be a plain integer string. The loop below ends on a
            ' complete frame or after that many seconds.
            Dim dTimeOut As Date = Now.AddSeconds(Integer.Parse(TimeOut))


            Try
                Do
                    Try
                        ' Chunks are appended every 50 ms. A read failure, such as the port
                        ' closing, leaves the loop with whatever text has arrived.
                        sData.Append(SP.ReadExisting)
                    Catch ex As Exception
                        objLog.LogText("Vx700.SP_DataReceived", 0, 0, "Exception : " & ex.Message)
                        Exit Do
                    End Try

                    Thread.Sleep(50)

                    If Now > dTimeOut Then
                        Throw New TimeoutException("Serial read timeout. Timeout:" & TimeOut)
                    End If
                Loop Until Regex.IsMatch(sData.ToString, "\x02.+\x03.{1}")

                objLog.LogText("Vx700.SP_DataReceived", 2, 2, "Full data packet recieved")

            Catch ex As TimeoutException
                objLog.LogText("Vx700.SP_DataReceived", 0, 0, "Exception: " & ex.Message)
                ' After a timeout, the partial text is still handed to ParseSwipe, whose cases
                ' each need an ETX.
                sData.Append("")
            End Try

            ' Leftover bytes are dropped so they are not mistaken for the next reply.
            If SP.IsOpen Then
                SP.DiscardInBuffer()
                SP.DiscardOutBuffer()
            End If

            Dim strResponse As String = sData.ToString
            ' The ACK below is sent even after a timeout. Because it goes through SendMessage, it
            ' also sets _disableCommEvent again, so no further swipe is handled until ActivateMSR
            ' runs once more.
            Dim stValue As New Hashtable

            ' Send ACK 
            SendMessage(ACK, True)

            'Signal Vx700 swipe event
            objLog.LogText("Vx700.SP_DataReceived", 2, 2, "Parse swipe data")
            stValue = ParseSwipe(strResponse)
            If stValue IsNot Nothing Then
                ' Without a RESULT key nothing is raised and the countdown keeps running, so the
                ' caller eventually gets SwipeTimout instead.
                If stValue.Contains("RESULT") Then
                    objLog.LogText("Vx700.SP_DataReceived", 2, 2, "ht(result): " & stValue("RESULT"))
                    ' DeactivateMSR runs on another thread and its Result is not read here. Its
                    ' frames wait on the instance lock held by the send helpers.
                    _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)
                    If stValue.Item("RESULT") = "CANCEL" Then
                        ' Raise cancel event
                        objLog.LogText("Vx700.SP_DataReceived", 2, 2, "Raise cancel event")
                        ' Stopping the countdown keeps bgTimer from raising SwipeTimout after the
                        ' swipe outcome has been reported. CancelAsync only makes a request, which
                        ' DoWork notices within about 100 ms.
                        If bgTimer.IsBusy Then
                            objLog.LogText("Vx700.SP_DataReceived", 2, 2, "CancelAsync")
                            bgTimer.CancelAsync()
                        End If
                        RaiseEvent SwipeCancel()
                    Else
                        ' Raise swipe event
                        objLog.LogText("Vx700.SP_DataReceived", 2, 2, "Raise swipe event")
                        If bgTimer.IsBusy Then
                            objLog.LogText("Vx700.SP_DataReceived", 2, 2, "CancelAsync")
                            bgTimer.CancelAsync()
                        End If
                        ' Handlers receive the ParseSwipe table, which holds RESULT plus whichever
                        ' of TRACKII, ACCOUNT, EXPDATE and MEMBER were found.
                        RaiseEvent CardSwipe(stValue)
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' The countdown started by ActivateMSR. It does no port I/O and only waits, and its
        ''' completion handler turns an expired wait into SwipeTimout.
        ''' </summary>
        Private WithEvents bgTimer As New System.ComponentModel.BackgroundWorker

        Private Sub bgTimer_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgTimer.DoWork
            objLog.LogText("Vx700.bgTimer_DoWork", 2, 2, "Enter")

            Try

                ' A missing or non-positive timeout ends at once without setting e.Cancel.
                ' RunWorkerCompleted then sees Cancelled as False and raises SwipeTimout
                ' immediately.
                If e.Argument Is Nothing OrElse CInt(e.Argument) <= 0 Then
                    objLog.LogText("Vx700.bgTimer_DoWork", 2, 2, "Invalid argument")
                    bgTimer.CancelAsync()
                    Exit Sub
                End If

                ' CInt rounds the Double from Val to the nearest even value on a tie, so a TimeOut
                ' of "2.5" gives 2 seconds.
                Dim lTimeOut As Integer = CInt(e.Argument)
                Dim dTimeOut As Date = Now.AddSeconds(lTimeOut)

                objLog.LogText("Vx700.bgTimer_DoWork", 2, 2, "Timeout: " & lTimeOut)

                ' Polls every 100 ms, so a CancelAsync from SP_DataReceived takes effect within
                ' about that long.
                Do While Now < dTimeOut
                    If bgTimer.CancellationPending Then
                        objLog.LogText("Vx700.bgTimer_DoWork", 2, 2, "Cancelled")
                        ' Setting e.Cancel is what makes RunWorkerCompleted report Cancelled as
                        ' True and skip the timeout event.
                        e.Cancel = True
                        Exit Sub
                    End If
                    Thread.Sleep(100)
                Loop
            Catch ex As Exception
                objLog.LogText("Vx700.bgTimer_DoWork", 0, 0, ex.Message)
            Finally
                objLog.LogText("Vx700.bgTimer_DoWork", 2, 2, "Exit")
            End Try

        End Sub

        ''' <summary>
        ''' Runs after DoWork ends. A cancelled countdown is only logged, while an expired one first
        ''' deactivates the reader and then raises SwipeTimout.
        ''' </summary>
        Private Sub bgTimer_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgTimer.RunWorkerCompleted
            objLog.LogText("Vx700.bgTimer_RunWorkerCompleted", 2, 2, "Enter")
            Try
                If e.Cancelled = True Then
                    objLog.LogText("Vx700.bgTimer_RunWorkerCompleted", 2, 2, "Worker canceled")
                Else
                    objLog.LogText("Vx700.bgTimer_RunWorkerCompleted", 2, 2, "Raise SwipeTimeout event")
                    ' Deactivation finishes before listeners hear of the timeout. Because it sends
                    ' frames, it also sets _disableCommEvent, so a late swipe is ignored.
                    DeactivateMSR(Nothing)
                    RaiseEvent SwipeTimout()
                End If
            Catch ex As Exception
                objLog.LogText("Vx700.bgTimer_RunWorkerCompleted", 0, 0, ex.Message)
            Finally
                objLog.LogText("Vx700.bgTimer_RunWorkerCompleted", 2, 2, "Exit")
            End Try
        End Sub

#End Region

    End Class
End Namespace
