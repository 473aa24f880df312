' Drives a serial payment pad: it swipes cards through the magstripe reader, captures manually
' keyed account data and reads the pad's serial number. Every command is framed as STX, a command
' code and ETX, passed through AddLRC, and sent by one of three synchronized helpers. SendMessage
' only writes, SendSimpleMessage waits for ACK or NAK, and SendMessageWithReply also collects a
' full STX…ETX packet. Swipes are asynchronous: ActivateMSR re-enables the DataReceived handler
' and starts bgTimer, then the handler parses the packet and raises CardSwipe or SwipeCancel,
' while an elapsed timer raises SwipeTimout. Initialize must run first, because it configures the
' port and its first send opens it.
#Region "BELTERIX Imports"
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports SIM.BELTERIX.Utils.StringUtils
#End Region

Namespace SIM.DeviceHandler
    ''' <summary>
    ''' Code here runs on up to three threads: the caller's, the serial port's event thread, which
    ''' runs SP_DataReceived, and the background worker, which runs bgTimer_DoWork. They coordinate
    ''' through _disableCommEvent, _cancelMsgLoop, bgTimer cancellation and the instance lock that
    ''' MethodImplOptions.Synchronized places on the send helpers.
    ''' </summary>
    Friend Class VSP200
        Inherits DeviceHandlerBase
        Implements IMSRSupport, IDataInputSupport

#Region "IDataInputSupport"

        ''' <summary>
        ''' This and the following IDataInputSupport members throw NotImplementedException on every
        ''' call. GetManualAccount, further down, is the only data-input member this pad supports.
        ''' </summary>
        Friend Function GetAccountType(argList As Hashtable) As Result Implements IDataInputSupport.GetAccountType
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function GetCashBack(argList As Hashtable) As Result Implements IDataInputSupport.GetCashBack
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function ConfirmAmount(argList As Hashtable) As Result Implements IDataInputSupport.ConfirmAmount
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function GetManualExpDate(argList As Hashtable) As Result Implements IDataInputSupport.GetManualExpDate
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function GetCVV(argList As Hashtable) As Result Implements IDataInputSupport.GetCVV
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function GetZIP(argList As Hashtable) As Result Implements IDataInputSupport.GetZIP
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        Friend Function GetSignature(argList As Hashtable) As Result Implements IDataInputSupport.GetSignature
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

#End Region


        ''' <summary>
        ''' Declaring SerialPort that will be use to communicate with the device.
        ''' We handle the DataReceived event so we can manage incoming swipe data.
        ''' </summary>
        Private WithEvents SP As New SerialPort

        Private _MSRState As IMSRSupport.MSRState

        ''' <summary>
        ''' The delegate exists so SP_DataReceived can start DeactivateMSR with BeginInvoke on a
        ''' thread-pool thread. The event handler then does not block waiting for the pad's ACK, or
        ''' for the instance lock held by another send.
        ''' </summary>
        Private Delegate Function DeactivateMSRDelegate(ByVal ht As Hashtable) As Result

        Private _deactivateMSRDelegate As New DeactivateMSRDelegate(AddressOf DeactivateMSR)

        ''' <summary>
        ''' Set by Reset from the caller's thread to make a running SendMessageWithReply loop stop
        ''' early and report TIMEOUT. SendMessageWithReply clears it on entry and again in its
        ''' Finally block.
        ''' </summary>
        Private _cancelMsgLoop As Boolean = False

        ''' <summary>
        ''' Verifies the payment pad returns an expected result code when requesting data in manual data capture mode.
        ''' </summary>
        Private Function ParseManualDataRequest(ByRef res As Result) As Boolean
            ' Reads the reply packet already stored in res.ResultText by SendMessageWithReply. It
            ' maps the two-digit status after STX onto ReturnValues or ResultStatus and returns
            ' True only for status "00".
            objLog.LogText("VSP200.ParseManualDataRequest", 2, 2, "Enter")

            'initialize local variables.
            Dim expDate As String = Nothing
            Dim opSuccess As Boolean = False

            ' If the regex finds no match, or the status is not one of the cases below, nothing is
            ' changed: the method returns False and ResultStatus keeps the OK set by
            ' SendMessageWithReply.
            Try

                'create regex pattern for parsing request.
                Dim pattern As String = "" & _
                                        "\x02" & _
                                        "(?<code>[\d]{2})" & _
                                        "(?:" & _
                                        "(?<account>[^\x1C]*)" & _
                                        "\x1C" & _
                                        "(?<exp>[^\x1C\x03]*)" & _
                                        "){0,1}"

                'create match object
                Dim matchObj As Match = Regex.Match(res.ResultText, pattern)

                'search for expected pattern
                If matchObj.Success Then

                    'check result status code
                    Select Case matchObj.Groups("code").Value

                        ' Status "00": the optional group holds an account, a 0x1C separator and
                        ' the expiry. If the pad sends "00" with no separator, the account group
                        ' is empty, so ACCOUNT is stored as "" and EXP is omitted.
                        Case "00"

                            'success.
                            '  account and expiration returned
                            res.ReturnValues = New Hashtable
                            res.ReturnValues.Add("ACCOUNT", matchObj.Groups("account").Value)

                            'make sure expiration date was returned
                            Dim tmpExp As String = matchObj.Groups("exp").Value

                            ' The pad's four-digit expiry has its halves swapped: "1225" becomes
                            ' Substring(2) "25" followed by Substring(0,2) "12", giving "2512".
                            If Not String.IsNullOrEmpty(tmpExp) Then
                                'construct exp date to required format
                                res.ReturnValues.Add("EXP", tmpExp.Substring(2) & tmpExp.Substring(0, 2))
                            End If

                            objLog.LogText("PP.ParseManualDataRequest", 2, 2, "Card entry successful...")

                            'indicate success
                            opSuccess = True


                        ' Status "01" sets GENERAL_ERROR and returns False with no ReturnValues.
                        Case "01"

                            '  non-specific request failure
                            '  card entry no longer active
                            res.ResultStatus = Result.RStatus.GENERAL_ERROR

                            objLog.LogText("PP.ParseManualDataRequest", 2, 2, "Card entry failed...")

                            'indicate failure
                            opSuccess = False

                        ' Status "02" returns straight away with TIMEOUT. GetManualAccount checks
                        ' for this status and sends Reset to clear the pad.
                        Case "02"

                            '  request timed out
                            res.ResultStatus = Result.RStatus.TIMEOUT

                            objLog.LogText("PP.ParseManualDataRequest", 2, 2, "Card entry timeout...")

                            'indicate cancel function
                            Return False

                        ' Either status "03" or "04" is reported to callers as RECIEVED_EOT, the
                        ' same status SendMessageWithReply uses when the pad sends EOT.
                        Case "03", "04"

                            '  user pressed Corr or Cancel
                            res.ResultStatus = Result.RStatus.RECIEVED_EOT

                            objLog.LogText("PP.ParseManualDataRequest", 2, 2, "Customer hit cancel or corr button...")

                            'indicate cancel function
                            opSuccess = False

                    End Select

                End If

            Catch ex As Exception
                objLog.LogText("VSP200.ParseManualDataRequest", 0, 0, ex.Message)
                ' In this class, every Catch that records an error stores code 20 and the
                ' exception text in Globals, then returns the Result in whatever state it reached.
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.ParseManualDataRequest", 2, 2, "Exit")
            Return opSuccess
        End Function

        ''' <summary>
        ''' Sends the manual-entry command and waits for the full reply with SendMessageWithReply.
        ''' On a successful reply, it replaces res.Result with the outcome of
        ''' ParseManualDataRequest. argList is not read.
        ''' </summary>
        Private Function GetManualData(argList As Hashtable) As Result

            objLog.LogText("VSP200.GetManualData", 2, 2, "Enter")

            Dim res As New Result(False)
            ' Starting at 1 means the loop below runs exactly one attempt. Raising this value adds
            ' retries, but only for sends that fail; a received reply always ends the loop.
            Dim tmpIntRetries As Integer = 1  'set retries here...
            Dim tmpStrCmd As String

            Try

                With SP

                    If .IsOpen Then

                        tmpStrCmd = Nothing

                        objLog.LogText("PP.VSP200_CardEntry", 2, 2, "Sending command for manual card entry...")

                        '* Construct the DeviceHandlerBase commmand for manual entry of an account.
                        '*
                        '* Note:
                        '*  VSP200 only returns account, CVV and zip if data request on.
                        '*  Expiration date always returned. So don't waste prompt and don't
                        '*  ask for expdate.
                        tmpStrCmd = "" & _
                                        STX & _
                                        "S160" & _
                                        ETX

                        ' The checksum is added after ETX, so the frame must be complete before
                        ' this call.
                        tmpStrCmd = AddLRC(tmpStrCmd)

                        While tmpIntRetries > 0

                            objLog.LogText("VSP200.GetManualData", 2, 2, "Attempts Remaining:" & tmpIntRetries.ToString)

                            ' TimeOut is passed as the number of seconds to wait for the data
                            ' packet after the ACK. The ACK wait itself is fixed at 5 seconds
                            ' inside SendMessageWithReply.
                            res = SendMessageWithReply(tmpStrCmd, TimeOut, True)

                            objLog.LogText("VSP200.GetManualData", 2, 2, "Attempt result: " & res.Result)

                            ' On a failed send, res keeps the status SendMessageWithReply set,
                            ' such as RECIEVED_NAK, RECIEVED_EOT or TIMEOUT, and
                            ' ParseManualDataRequest is not called.
                            If res.Result Then

                                'send DAT and response msgs
                                res.Result = ParseManualDataRequest(res)

                                'break from loop
                                Exit While

                            End If

                            tmpIntRetries -= 1

                        End While

                    Else
                        objLog.LogText("VSP200.GetManualData", 0, 0, "Port closed.")
                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.GetManualData", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.GetManualData", 2, 2, "Exit")
            Return res

        End Function


        ''' <summary>
        ''' Delegates to GetManualData. When the pad times out, it also sends the cancel command so
        ''' the entry prompt does not stay active on the device.
        ''' </summary>
        Friend Function GetManualAccount(argList As Hashtable) As Result Implements IDataInputSupport.GetManualAccount
            objLog.LogText("VSP200.GetManualAccount", 2, 2, "Enter")

            Dim res As New Result(False)

            res = GetManualData(argList)

            ' Only TIMEOUT triggers Reset. A customer cancel (RECIEVED_EOT) or a GENERAL_ERROR is
            ' returned without further commands.
            If res.ResultStatus = Result.RStatus.TIMEOUT Then
                Reset()
            End If

            objLog.LogText("VSP200.GetManualAccount", 2, 2, "Exit")
            Return res

        End Function

        ''' <summary>
        ''' Initializes the PAD and configures the serial communications port.
        ''' </summary>
        Friend Overrides Function Initialize() As Result
            ' Reconfigures the port from the base class settings, then sends the "11" frame up to
            ' two times through SendSimpleMessage. That send opens the port, so the other
            ' commands, which require an open port, only work after this has run.
            objLog.LogText("VSP200.Initialize", 2, 2, "Enter")

            Dim res As New Result(False)
            Dim attempts As Integer = 2
            Dim msg As String

            Try
                With SP

                    ' SerialPort rejects changes to PortName while open, so the port is closed
                    ' before any setting is applied.
                    If .IsOpen Then
                        .Close()
                    End If

                    .BaudRate = SerialBaud
                    .PortName = SerialPort
                    .DataBits = SerialDataBits
                    ' ReadTimeout bounds each ReadChar in SendSimpleMessage. A silent pad makes
                    ' each read throw TimeoutException after 5000 ms, which the read loop catches
                    ' before it checks its own deadline.
                    .ReadTimeout = 5000
                    .StopBits = StopBits.One

                    ' A SerialParity value other than "E", "O" or "N" leaves the port's current
                    ' parity unchanged.
                    Select Case SerialParity
                        Case "E"
                            .Parity = Parity.Even
                        Case "O"
                            .Parity = Parity.Odd
                        Case "N"
                            .Parity = Parity.None
                    End Select

                    'create message
                    msg = Nothing
                    msg = "" & _
                          STX & _
                          "11" & _
                          ETX
                    msg = AddLRC(msg)

                    'send ENQ until success or attempts expire
                    While attempts > 0

                        objLog.LogText("VSP200.Initialize", 2, 2, "Attempts Remaining:" & attempts.ToString)

                        ' Each attempt waits up to 5 seconds for ACK or NAK. A NAK ends an attempt
                        ' early, and the loop stops at the first ACK.
                        res = SendSimpleMessage(msg, 5, True)

                        objLog.LogText("VSP200.Initialize", 2, 2, "Attempt result: " & res.Result)

                        If res.Result Then Exit While
                        attempts -= 1

                    End While

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.Initialize", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.Initialize", 2, 2, "Exit")
            Return res

        End Function

        ''' <summary>
        ''' Retrieves the serial number of the device.
        ''' </summary>
        Friend Overrides Function RequestDeviceID() As Result
            ' Sends "S95", waits for a full reply packet and extracts a 16-character serial number
            ' from a fixed offset. On success, the serial replaces the raw packet in ResultText.
            objLog.LogText("VSP200.RequestDeviceID", 2, 2, "Enter")

            Dim res As New Result(False)
            Dim attempts As Integer = 2
            Dim cmd As String

            Try
                With SP

                    If .IsOpen Then

                        cmd = Nothing

                        'build command
                        cmd = "" & _
                            STX & _
                            "S95" & _
                            ETX
                        cmd = AddLRC(cmd)

                        While attempts > 0

                            objLog.LogText("VSP200.RequestDeviceID", 2, 2, "Attempts Remaining:" & attempts.ToString)

                            ' Each attempt waits 5 seconds for the data packet after the ACK. Two
                            ' failed attempts leave res holding the status of the second one.
                            res = SendMessageWithReply(cmd, 5, True)

                            objLog.LogText("VSP200.RequestDeviceID", 2, 2, "Attempt result: " & res.Result)

                            If res.Result Then Exit While
                            attempts -= 1

                        End While

                        ' The pattern requires STX, then exactly 46 characters of any kind, then
                        ' 16 digits or spaces. A shorter packet fails the match and Result is set
                        ' to False.
                        If res.Result Then

                            'build the pattern
                            Dim pattern As String = "" & _
                                                    "\x02" & _
                                                    ".{46}" & _
                                                    "(?<serialnum>[\d\s]{16})"

                            'store response
                            Dim resMsg As String = res.ResultText

                            'verify sernum returned
                            If Regex.IsMatch(resMsg, pattern) Then
                                ' The 16-character field is trimmed. For example, a field of four
                                ' spaces followed by "123456789012" yields "123456789012".
                                res.ResultText = Regex.Match(resMsg, pattern).Groups("serialnum").ToString.Trim
                            Else
                                ' The raw packet stays in ResultText when the serial number cannot
                                ' be found, so callers can log it.
                                res.Result = False
                            End If

                        End If

                    Else
                        objLog.LogText("VSP200.RequestDeviceID", 0, 0, "Port closed.")
                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.RequestDeviceID", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.RequestDeviceID", 2, 2, "Exit")
            Return res

        End Function

        ''' <summary>
        ''' Closes the communication port.
        ''' </summary>
        Friend Overrides Function ClosePort() As Result
            ' Closes the port if it is open and returns Result(True) in either case. Result(False)
            ' is returned only when Close throws.
            objLog.LogText("VSP200.ClosePort", 2, 2, "Enter")

            Dim res As Boolean = False

            Try
                If SP.IsOpen Then
                    SP.Close()
                End If

                objLog.LogText("VSP200.ClosePort", 2, 2, "Port Closed")
                res = True
            Catch ex As Exception
                objLog.LogText("VSP200.ClosePort", 0, 0, ex.Message)
            End Try

            objLog.LogText("VSP200.ClosePort", 2, 2, "Exit")
            Return New Result(res)
        End Function

        ''' <summary>
        ''' Cancels all pending transaction on the payment pad.
        ''' </summary>
        Friend Overrides Function Reset() As Result
            ' Stops the swipe timer, breaks any running reply wait, then sends the "72" frame up
            ' to two times, waiting 2 seconds each time for ACK.
            objLog.LogText("VSP200.Reset", 2, 2, "Enter")

            Dim res As New Result(False)
            Dim attempts As Integer = 2
            Dim msg As String

            Try

                ' Cancelling first makes bgTimer_RunWorkerCompleted see e.Cancelled, so no
                ' SwipeTimout event or second DeactivateMSR follows a reset.
                If bgTimer.IsBusy Then
                    objLog.LogText("VSP200.Reset", 2, 2, "CancelAsync")
                    bgTimer.CancelAsync()
                End If

                With SP

                    If .IsOpen Then

                        ' _cancelMsgLoop is set before sending because Reset itself is not
                        ' synchronized. A SendMessageWithReply call running on another thread
                        ' holds the instance lock, so SendSimpleMessage below cannot start until
                        ' that loop sees the flag, exits and releases the lock.
                        msg = Nothing

                        'build the command
                        _cancelMsgLoop = True

                        msg = "" & _
                              STX & _
                              "72" & _
                              ETX
                        msg = AddLRC(msg)

                        objLog.LogText("VSP200.Reset", 2, 2, "Attempting cancel request...")

                        'send until success or attempts are exceeded
                        While attempts > 0

                            objLog.LogText("VSP200.Reset", 2, 2, "Attempts Remaining:" & attempts.ToString)

                            ' The 2-second wait is measured from the write, after the lock has
                            ' been acquired; time spent waiting for the lock is extra.
                            res = SendSimpleMessage(msg, 2, True)

                            objLog.LogText("VSP200.Reset", 2, 2, "Attempt result: " & res.Result)

                            If res.Result Then Exit While
                            attempts -= 1

                        End While

                    Else
                        objLog.LogText("VSP200.Reset", 0, 0, "Port closed.")
                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.Reset", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.Reset", 2, 2, "Exit")
            Return res

        End Function


#Region "MSR"

        ''' <summary>
        ''' Raised when the reader parses and swipe that has been read.
        ''' </summary>
        ''' <param name="ht">The <c>Hashtable</c> contains the ACCOUNT and TRACKII value.</param>
        Friend Event CardSwipe(ByVal ht As Hashtable) Implements IMSRSupport.CardSwipe

        ''' <summary>
        ''' Raised when the reader does not receive a swipe within the specified time.
        ''' </summary>
        Friend Event SwipeTimout() Implements IMSRSupport.SwipeTimout

        ''' <summary>
        ''' Raised when the swipe is cancelled.
        ''' </summary>
        Friend Event SwipeCancel() Implements IMSRSupport.SwipeCancel

        Friend Event SwipeError() Implements IMSRSupport.SwipeError

        ''' <summary>
        ''' This method is not yet implemented for this device.
        ''' </summary>
        Private Property EnableManualRollOver() As Boolean Implements IMSRSupport.EnableManualRollOver
            Get
                ' The getter always returns False and the setter discards its value.
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' This method is not implemented for this device.
        ''' </summary>
        Friend Property MaxSwipeAttempts() As Integer Implements IMSRSupport.MaxSwipeAttempts
            Get
                ' The getter always returns 0 and the setter discards its value.
                Return 0
            End Get
            Set(value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Activates the magstripe reader on the device and starts the receiving data read by the reader.
        ''' </summary>
        Friend Function ActivateMSR(argList As Hashtable) As Result Implements IMSRSupport.ActivateMSR
            ' Sends "Q40" and then "Q1", each needing an ACK. It then re-enables the DataReceived
            ' handler and starts bgTimer for TimeOut seconds. Swipe results arrive later as
            ' events, not in the returned Result.
            objLog.LogText("VSP200.ActivateMSR", 2, 2, "Enter")

            Dim res As New Result(False)
            ' Both send loops share this counter. If "Q40" needs both attempts, "Q1" gets only
            ' one: attempts goes from 2 to 1 after the first failure and is still 1 when the
            ' second loop starts.
            Dim attempts As Integer = 2
            Dim msg As String

            Try

                With SP

                    If .IsOpen Then

                        msg = Nothing

                        'create command
                        msg = "" & _
                                STX & _
                                "Q40" & _
                                ETX

                        msg = AddLRC(msg)

                        'send message until success or attempts are exceeded
                        While attempts > 0

                            objLog.LogText("VSP200.ActivateMSR", 2, 2, "(MSR On)Attempts Remaining:" & attempts.ToString)

                            res = SendSimpleMessage(msg, 5, True)

                            objLog.LogText("VSP200.ActivateMSR", 2, 2, "(MSR On)Attempt result: " & res.Result)

                            If res.Result Then Exit While

                            attempts -= 1

                        End While


                        'send second message
                        If res.ResultStatus = Result.RStatus.OK Then

                            ' "Q1" is sent only after "Q40" was ACKed. Otherwise res keeps the
                            ' failed status and the final check also skips starting the timer.
                            msg = "" & _
                                    STX & _
                                    "Q1" & _
                                    ETX

                            msg = AddLRC(msg)

                            'send message until success or attempts are exceeded
                            While attempts > 0

                                objLog.LogText("VSP200.ActivateMSR", 2, 2, "(Display msg)Attempts Remaining:" & attempts.ToString)

                                res = SendSimpleMessage(msg, 5, True)

                                objLog.LogText("VSP200.ActivateMSR", 2, 2, "(Display msg)Attempt result: " & res.Result)

                                If res.Result Then Exit While
                                attempts -= 1

                            End While

                        End If

                        ' _disableCommEvent is cleared only after both sends. Every send helper
                        ' sets it True, so clearing it earlier would let the ACKs to these
                        ' commands reach SP_DataReceived as if they were swipe data.
                        If res.ResultStatus = Result.RStatus.OK Then

                            'make sure the comm events are not disabled
                            _disableCommEvent = False
                            bgTimer.WorkerSupportsCancellation = True
                            ' Val turns TimeOut into the wait in seconds. If the worker is still
                            ' busy from an earlier activation, RunWorkerAsync throws
                            ' InvalidOperationException, which the Catch below records as error
                            ' 20.
                            bgTimer.RunWorkerAsync(Val(TimeOut))

                        End If

                    Else
                        objLog.LogText("VSP200.ActivateMSR", 0, 0, "Port closed.")
                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.ActivateMSR", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.ActivateMSR", 2, 2, "Exit")
            Return res

        End Function

        ''' <summary>
        ''' Deactivates the magstripe reader.
        ''' </summary>
        Friend Function DeactivateMSR(ByVal argList As Hashtable) As Result Implements IMSRSupport.DeactivateMSR
            ' Sends "S00" up to two times, waiting 5 seconds each time for ACK. It is called from
            ' the caller's thread, asynchronously from SP_DataReceived through
            ' _deactivateMSRDelegate, and from bgTimer_RunWorkerCompleted. It leaves
            ' _disableCommEvent True, so swipes are ignored until ActivateMSR runs again.
            objLog.LogText("VSP200.DeactivateMSR", 2, 2, "Enter")

            Dim res As New Result(False)
            Dim attempts As Integer = 2
            Dim msg As String

            Try

                With SP

                    If .IsOpen Then

                        msg = Nothing

                        'build command message
                        msg = "" & _
                                STX & _
                                "S00" & _
                                ETX
                        msg = AddLRC(msg)

                        'send message until success or attempts are exceeded
                        While attempts > 0

                            objLog.LogText("VSP200.DeactivateMSR", 2, 2, "(MSR Cancel)Attempts Remaining:" & attempts.ToString)

                            res = SendSimpleMessage(msg, 5, True)

                            objLog.LogText("VSP200.DeactivateMSR", 2, 2, "(MSR Cancel)Attempt result: " & res.Result)

                            If res.Result Then Exit While
                            attempts -= 1

                        End While

                    Else
                        objLog.LogText("VSP200.DeactivateMSR", 0, 0, "Port closed.")
                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.DeactivateMSR", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
            End Try

            objLog.LogText("VSP200.DeactivateMSR", 2, 2, "Exit")
            Return res

        End Function

        ''' <summary>
        ''' Parse the Swipe data into tokens contained in a Hashtable.
        ''' </summary>
        ''' <returns>A hashtable with ACCOUNT and TRACKII values. On errors returns <c>Nothing</c></returns>
        ''' <param name="msg">The raw message returned by the MSR.</param>
        Private Function ParseSwipe(ByVal msg As String) As Hashtable
            ' Classifies a raw reader packet by its two-digit code and builds a Hashtable with
            ' RESULT and, for swipes, TRACKII, ACCOUNT and optionally EXPDATE and MEMBER. An
            ' unrecognised packet yields an empty table, so SP_DataReceived raises no event.
            objLog.LogText("VSP200.ParseSwipe", 2, 2, "Enter")

            Dim sht As New Hashtable
            Dim responsePattern As String
            Dim trackpattern As String
            ' A bare EOT (0x04) anywhere in a packet that fails responsePattern counts as a
            ' cancel.
            Dim cancelpattern As String = "\x04"
            ' Captures the text between two '^' (0x5E) characters anywhere in the packet.
            Dim memberpattern As String = "[\x5E](?<member>[^\x5E]+)[\x5E]"
            ' Finds a '.' followed by digits and '=' signs anywhere in the packet; the digits
            ' after the dot are used as the track II text for code "81".
            Dim trackIIpatern As String = "\.(?<track>[\d=]+)"

            Try
                ' The packet starts with STX or 0x0F, followed by a two-digit code, one skipped
                ' character, and data up to the first ETX or 0x0E. That terminator is followed by
                ' one more character. Only the code and data groups are used.
                responsePattern = "(?<format>[\x02\x0F]{1})" & _
                                 "(?<code>[\d]{2})" & _
                                 ".{1}" & _
                                 "(?<data>[^\x03\x0E]*)" & _
                                 "[\x03\x0E]{1}" & _
                                 ".{1}"

                'capture the account and exp date from the track 2 data
                trackpattern = "(?<track>" & _
                               "(?<account>[^=\x1C]+)" & _
                               "(?:" & _
                               "=" & _
                               "(?<year>[0-9]{2})" & _
                               "(?<month>[0-9]{2})" & _
                               "[^\x1C]*" & _
                               ")*" & _
                               ")"

                If Regex.IsMatch(msg, responsePattern) Then

                    Dim matchObj As Match = Regex.Match(msg, responsePattern)

                    ' Code "81" locates the track through trackIIpatern over the whole message
                    ' rather than the data group. RESULT is set to OK even when no track is found.
                    If matchObj.Groups("code").Value.Equals("81") Then

                        sht.Add("RESULT", "OK")

                        matchObj = Regex.Match(msg, trackIIpatern)

                        If matchObj.Success Then

                            'parse the track II data
                            Dim trackMatch As Match
                            Dim trackData As String = matchObj.Groups("track").Value
                            ' trackpattern splits track II at '=', so "4111111111111111=2512101"
                            ' gives account "4111111111111111", year "25" and month "12". Without
                            ' an '=', the whole text up to any 0x1C becomes the account.
                            trackMatch = Regex.Match(trackData, trackpattern)

                            If trackMatch.Success Then

                                'set the values
                                Dim account As String = IIf(trackMatch.Groups("account") Is Nothing, "", trackMatch.Groups("account").Value)
                                ' A named group from the pattern is never Nothing; when it did not
                                ' take part in the match, its Value is "". So these IIf calls
                                ' yield the group's Value, and month and year are "" when the
                                ' track has no '=' part.
                                Dim trackII As String = IIf(trackMatch.Groups("track") Is Nothing, "", trackMatch.Groups("track").Value)
                                Dim expMonth As String = IIf(trackMatch.Groups("month") Is Nothing, "", trackMatch.Groups("month").Value)
                                Dim expYear As String = IIf(trackMatch.Groups("year") Is Nothing, "", trackMatch.Groups("year").Value)

                                'make sure exp date was returned
                                If Not (String.IsNullOrEmpty(expMonth) And String.IsNullOrEmpty(expYear)) Then
                                    ' The expiry is stored month first: year "25" and month "12"
                                    ' give "1225". The entry is added when either part is present,
                                    ' and skipped only when both are empty.
                                    sht.Add("EXPDATE", expMonth & expYear)
                                End If

                                sht.Add("TRACKII", trackII)

                                'ensure valuelink account only contains the clean account number
                                '   attempts to remove all extra digits used in error handling by the merc that managed valuelink.
                                If account.StartsWith("601056") Then
                                    ' Accounts with this prefix are replaced by
                                    ' BuildValuelinkAcctNum(trackII) before ACCOUNT is added;
                                    ' TRACKII keeps the unmodified track.
                                    account = BuildValuelinkAcctNum(trackII)
                                End If

                                sht.Add("ACCOUNT", account)

                            End If

                            'check to see if member number was returned
                            If Regex.IsMatch(msg, memberpattern) Then
                                ' MEMBER is searched for in the full raw message, independently of
                                ' whether track parsing succeeded.
                                sht.Add("MEMBER", Regex.Match(msg, memberpattern).Groups("member").Value)
                            End If

                        End If

                    ElseIf matchObj.Groups("code").Value.Equals("01") Then

                        'use track II pattern
                        Dim trackMatch As Match = Regex.Match(matchObj.Groups("data").Value, trackpattern)

                        ' Code "01" parses the data group directly with trackpattern and adds no
                        ' EXPDATE or MEMBER. RESULT is only added when the track matches, so a
                        ' failed match produces an empty table.
                        If trackMatch.Success Then

                            sht.Add("RESULT", "OK")  'set the value to OK
                            sht.Add("TRACKII", IIf(trackMatch.Groups("track") Is Nothing, "", trackMatch.Groups("track").Value))
                            sht.Add("ACCOUNT", IIf(trackMatch.Groups("account") Is Nothing, "", trackMatch.Groups("account").Value))

                        End If

                    ElseIf matchObj.Groups("code").Value.Equals("03") Then

                        ' Code "03" is a cancel reported inside a framed packet.
                        sht.Add("RESULT", "CANCEL")

                    End If

                ElseIf Regex.IsMatch(msg, cancelpattern) Then
                    ' Any other code, or a packet with neither a frame nor EOT, leaves the table
                    ' without RESULT.
                    sht.Add("RESULT", "CANCEL")
                End If

            Catch ex As Exception
                objLog.LogText("VSP200.ParseSwipe", 0, 0, ex.Message)
                Globals.g_ErrorCode = 20
                Globals.g_ErrorDesc = ex.Message
                ' Returning Nothing on an exception is distinct from an empty table;
                ' SP_DataReceived handles both the same way and raises no event.
                sht = Nothing
            End Try

            objLog.LogText("VSP200.ParseSwipe", 2, 2, "Exit")
            Return sht

        End Function

        ''' <summary>
        ''' Sends the supplied message to the device.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendMessage(ByVal msg As String, ByVal discardBuffer As Boolean) As Result
            ' Writes msg without waiting for any reply, opening the port on demand. Result is True
            ' once Write returns, so it confirms only that the bytes were handed to the port.
            objLog.LogText("VSP200.SendMessage", 2, 2, "Enter")

            'disable com events
            _disableCommEvent = True

            ' _disableCommEvent is set above, before the write, so a reply to this message is not
            ' picked up by SP_DataReceived.
            Dim res As New Result(False)

            Try
                With SP

                    If Not .IsOpen Then .Open()
                    ' Discarding drops unread bytes, including any partial packet not yet consumed
                    ' by a reader.
                    If discardBuffer Then .DiscardInBuffer()
                    .Write(msg)
                    res.Result = True

                End With
            Catch ex As Exception
                objLog.LogText("VSP200.SendMessage", 0, 0, ex.Message)
            End Try
            objLog.LogText("VSP200.SendMessage", 2, 2, "Exit")
            Return res
        End Function

        ''' <summary>
        ''' Sends the supplied message to the device and waits for an ACK or NAK as its response.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendSimpleMessage(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result
            ' Writes msg, then reads one character at a time until it sees ACK (Result True,
            ' status OK), NAK (status RECIEVED_NAK) or the deadline passes (status TIMEOUT). Any
            ' other character is read and ignored.
            objLog.LogText("VSP200.SendSimpleMessage", 2, 2, "Enter")
            objLog.LogText("VSP200.SendSimpleMessage", 2, 2, "TimeOut: " & timeout.ToString)

            'disable com events
            _disableCommEvent = True

            Dim res As New Result(False)
            Dim endTime As DateTime
            Dim rec As Integer

            Try

                With SP

                    If Not .IsOpen Then .Open() 'open the serial port once
                    If discardBuffer Then .DiscardInBuffer() 'discard the in buffer
                    .Write(msg)  'send the message
                    endTime = Now.AddSeconds(timeout)   'add the timeout to the current time

                    Do

                        Try

                            ' ReadChar blocks for up to the port's ReadTimeout, 5000 ms after
                            ' Initialize. The deadline is only checked after each read returns or
                            ' times out, so a silent pad with timeout 2 can hold this loop about 5
                            ' seconds.
                            rec = .ReadChar  'read the next character from the buffer
                            Select Case ChrW(rec)   'match the char so we can take appropriate action

                                Case NAK

                                    res.ResultStatus = Result.RStatus.RECIEVED_NAK

                                    Exit Do

                                Case ACK

                                    res.ResultStatus = Result.RStatus.OK
                                    res.Result = True
                                    Exit Do

                            End Select

                        Catch ex As TimeoutException
                            objLog.LogText("VSP200.SendSimpleMessage", 0, 0, ex.Message)
                        End Try

                        ' The deadline is absolute, fixed once after the write, so a stream of
                        ' unrelated characters cannot extend the wait.
                        If endTime < Now Then
                            res.ResultStatus = Result.RStatus.TIMEOUT
                            Exit Do
                        End If

                        Threading.Thread.Sleep(1)
                    Loop

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.SendSimpleMessage", 0, 0, ex.Message)
            End Try
            objLog.LogText("VSP200.SendSimpleMessage", 2, 2, "Exit")
            Return res
        End Function

        ''' <summary>
        ''' Sends the specified message to the device and wait for a full data packet as its response.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Function SendMessageWithReply(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result
            ' Takes the ACK handshake from SendSimpleMessage, then accumulates input with
            ' ReadExisting until a complete STX…ETX packet, a NAK or an EOT arrives, or the
            ' deadline or Reset ends the wait. A complete packet is ACKed back and returned in
            ' ResultText.
            objLog.LogText("VSP200.SendMessageWithReply", 2, 2, "Enter")
            objLog.LogText("VSP200.SendMessageWithReply", 2, 2, "TimeOut: " & timeout.ToString)

            'disable com events
            _disableCommEvent = True

            ' Clearing the flag here means a Reset issued before this call begins has no effect on
            ' this wait; only a Reset issued during the loop stops it.
            _cancelMsgLoop = False
            Dim temp As String = String.Empty
            Dim endTime As DateTime
            Dim res As New Result(False)

            Try

                With SP

                    ' The buffer is discarded once here, so the inner SendSimpleMessage is told
                    ' not to discard again. If the handshake fails, res keeps its initial
                    ' Result(False) state.
                    If discardBuffer Then .DiscardInBuffer() 'discard the in buffer

                    'send message and receive ACK
                    If Not SendSimpleMessage(msg, 5, False).Result Then
                        '----- receiving ACK-----

                    Else
                        '----- receiving valid data string -----

                        'add to the timeout to get the end time
                        endTime = Now.AddSeconds(timeout)

                        Do

                            Try

                                'build the temp string so we can parse the swipe data
                                temp &= .ReadExisting()

                                ' The checks run in this order, so a buffer holding both a full
                                ' packet and a NAK or EOT is treated as a successful packet.
                                If Regex.IsMatch(temp, "\x02.+\x03") Then

                                    'send ACK
                                    res.ResultText = temp
                                    res.Result = True
                                    res.ResultStatus = Result.RStatus.OK
                                    ' ACKing the packet lets the pad consider the exchange
                                    ' complete; ResultText holds everything read, including any
                                    ' bytes before STX.
                                    .Write(ACK)
                                    Exit Do

                                ElseIf temp.Contains(NAK) Then

                                    'received NAK
                                    res.ResultText = temp
                                    res.Result = False
                                    res.ResultStatus = Result.RStatus.RECIEVED_NAK
                                    Exit Do

                                ElseIf temp.Contains(EOT) Then

                                    'received EOT
                                    res.ResultText = temp
                                    res.Result = False
                                    res.ResultStatus = Result.RStatus.RECIEVED_EOT
                                    Exit Do

                                End If

                            Catch ex As TimeoutException
                                objLog.LogText("VSP200.SendMessageWithReply", 0, 0, ex.Message)
                            End Try

                            ' Both an elapsed deadline and a Reset set the status to TIMEOUT, so
                            ' GetManualData and GetManualAccount cannot tell them apart.
                            If endTime < Now Or _cancelMsgLoop Then
                                res.ResultStatus = Result.RStatus.TIMEOUT
                                Exit Do
                            End If

                            Threading.Thread.Sleep(1)
                        Loop

                    End If

                End With

            Catch ex As Exception
                objLog.LogText("VSP200.SendMessageWithReply", 0, 0, ex.Message)
            Finally
                ' The flag is always cleared on exit, so a cancel request affects at most the one
                ' loop that observed it.
                _cancelMsgLoop = False
            End Try

            objLog.LogText("VSP200.SendMessageWithReply", 2, 2, "Exit")
            Return res
        End Function

        ''' <summary>
        ''' Handle all incoming serial data.
        ''' </summary>
        Private Sub SP_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SP.DataReceived

            ' Every send helper sets _disableCommEvent True, and only ActivateMSR clears it. So
            ' this handler processes input only while a swipe has been requested, and replies to
            ' commands never arrive here.
            If _disableCommEvent Then Return

            Dim memData As New Text.StringBuilder
            ' TimeOut is parsed as whole seconds, so a value such as "30" allows 30 seconds for
            ' the rest of the packet to arrive.
            Dim cancelTime As DateTime = Now.AddSeconds(Integer.Parse(TimeOut))

            'read all the data
            Try
                Do


                    'attempt to read remaining data
                    Try

                        ' Reading stops on the first exception other than a timeout, and whatever
                        ' was collected so far is parsed.
                        memData.Append(SP.ReadExisting)

                    Catch ex As Exception
                        objLog.LogText("VSP200.SP_DataReceived", 0, 0, "Exception : " & ex.Message)
                        Exit Do
                    End Try

                    'wait
                    Threading.Thread.Sleep(50)

                    'check for timeout
                    If Now > cancelTime Then
                        ' The TimeoutException is caught just below, so processing continues with
                        ' the partial data, which ParseSwipe will usually leave without RESULT.
                        Throw New TimeoutException("Serial read timeout. Timeout:" & TimeOut)
                    End If

                Loop Until Regex.IsMatch(memData.ToString, "\x02.+\x03") Or memData.ToString.Equals(EOT)

                objLog.LogText("VSP200.SP_DataReceived", 2, 2, "Full data packet recieved")

            Catch ex As TimeoutException
                objLog.LogText("VSP200.SP_DataReceived", 0, 0, "Exception: " & ex.Message)
                memData.Append("")
            End Try

            ' Both buffers are emptied before the ACK, so leftover bytes cannot start a second
            ' DataReceived pass over the same swipe.
            If SP.IsOpen Then
                SP.DiscardInBuffer()
                SP.DiscardOutBuffer()
            End If

            'store the data
            Dim data As String = memData.ToString
            ' Sending the ACK through SendMessage also sets _disableCommEvent True again, so later
            ' input is ignored until ActivateMSR is called. The ACK is sent whether or not the
            ' packet parses.
            Dim swipeData As New Hashtable

            'send ack so that padid can receive another message after it has a received a msr track
            SendMessage(ACK, True)

            objLog.LogText("VSP200.SP_DataReceived", 2, 2, "Parse swipe data")

            'parse the data
            swipeData = ParseSwipe(data)

            If swipeData IsNot Nothing AndAlso swipeData.Contains("RESULT") Then

                ' DeactivateMSR runs through BeginInvoke so this handler goes on to raise its
                ' event without waiting for the pad's ACK.
                objLog.LogText("VSP200.SP_DataReceived", 2, 2, "ht(result): " & swipeData("RESULT"))

                'send instruction to stop blinking light
                _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)

                ' Cancelling makes bgTimer_RunWorkerCompleted skip SwipeTimout, because a result
                ' has already been reported.
                If bgTimer.IsBusy Then
                    objLog.LogText("VSP200.SP_DataReceived", 2, 2, "CancelAsync")
                    bgTimer.CancelAsync()
                End If

                ' A RESULT of "CANCEL" raises SwipeCancel; an "OK" result raises CardSwipe with
                ' the whole table, including the RESULT key.
                If swipeData("RESULT") = "CANCEL" Then

                    objLog.LogText("VSP200.SP_DataReceived", 2, 2, "Raise cancel event")
                    RaiseEvent SwipeCancel()

                Else

                    objLog.LogText("VSP200.SP_DataReceived", 2, 2, "Raise swipe event")
                    RaiseEvent CardSwipe(swipeData)

                End If

            End If

        End Sub

#End Region


#Region "BG Worker"

        ''' <summary>
        ''' Acts as the swipe countdown: ActivateMSR starts it with the timeout in seconds, and
        ''' Reset or SP_DataReceived cancel it once the swipe is no longer pending.
        ''' </summary>
        Private WithEvents bgTimer As New ComponentModel.BackgroundWorker

        ''' <summary>
        ''' Asynchronous counter.
        ''' </summary>
        Private Sub bgTimer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgTimer.DoWork

            ' Polls every 100 ms until the given number of seconds has passed or cancellation is
            ' requested. In the second case, it sets e.Cancel so that completion is reported as
            ' cancelled.
            objLog.LogText("VSP200.bgTimer_DoWork", 2, 2, "Enter")

            Try

                ' This early exit does not set e.Cancel, so RunWorkerCompleted treats it like an
                ' elapsed wait. With an argument of 0, SwipeTimout is raised at once.
                If e.Argument Is Nothing OrElse CInt(e.Argument) <= 0 Then
                    objLog.LogText("VSP200.bgTimer_DoWork", 2, 2, "Invalid argument")
                    bgTimer.CancelAsync()
                    Exit Sub
                End If

                Dim waitTime As Integer = CInt(e.Argument)
                Dim cancelTime As DateTime = Now.AddSeconds(waitTime)

                objLog.LogText("VSP200.bgTimer_DoWork", 2, 2, "Timeout: " & waitTime)

                ' Cancellation is noticed within about 100 ms, the sleep interval below.
                While (Now < cancelTime)

                    'exit if task is cancelled
                    If bgTimer.CancellationPending Then
                        objLog.LogText("VSP200.bgTimer_DoWork", 2, 2, "Cancelled")
                        e.Cancel = True
                        Exit Sub
                    End If

                    'wait for a small time
                    System.Threading.Thread.Sleep(100)

                End While

            Catch ex As Exception
                objLog.LogText("VSP200.bgTimer_DoWork", 0, 0, ex.Message)
            Finally
                objLog.LogText("VSP200.bgTimer_DoWork", 2, 2, "Exit")
            End Try

        End Sub

        ''' <summary>
        ''' Raise the swipe timout event.
        ''' </summary>
        Private Sub bgTimer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgTimer.RunWorkerCompleted
            ' Runs after DoWork ends. Only an uncancelled finish, meaning the full wait elapsed
            ' with no swipe, reset or cancel, turns the reader off and reports a timeout.
            objLog.LogText("VSP200.bgTimer_RunWorkerCompleted", 2, 2, "Enter")

            Try

                'Raise Timemout event if task ran through wait time
                If Not e.Cancelled Then

                    objLog.LogText("VSP200.bgTimer_RunWorkerCompleted", 2, 2, "Raise SwipeTimeout event")

                    ' DeactivateMSR runs synchronously here and completes, or exhausts its two
                    ' 5-second attempts, before SwipeTimout is raised.
                    DeactivateMSR(Nothing)
                    RaiseEvent SwipeTimout()

                Else
                    objLog.LogText("VSP200.bgTimer_RunWorkerCompleted", 2, 2, "Worker canceled")
                End If

            Catch ex As Exception
                objLog.LogText("VSP200.bgTimer_RunWorkerCompleted", 0, 0, ex.Message)
            Finally
                objLog.LogText("VSP200.bgTimer_RunWorkerCompleted", 2, 2, "Exit")
            End Try

        End Sub

#End Region


    End Class
End Namespace
