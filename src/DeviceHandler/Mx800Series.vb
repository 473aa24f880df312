' Drives a PIN pad over a serial port or an IP link for swipes, PIN entry, signatures, keyed input
' and display text. Initialize binds five transport delegates to the serial or IP routines, and
' most requests then go through them, so it must run first. Screens go through ShowForm, which
' initializes a named device form, sets its control properties and shows it; a read then waits for
' the form's XEVT event. Swipes arrive asynchronously: ActivateMSR enables the reader and a
' timeout worker, a data-received handler collects and parses the frame, and the outcome is raised
' as an event. Reset and DeactivateMSR stop running read loops through _cancelMsgLoop.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SIM.BELTERIX.Utils.StringUtils

Namespace SIM.DeviceHandler
Friend Class Mx800Series
    Inherits DeviceHandlerBase
    Implements IMSRSupport, IDataInputSupport, IDisplaySupport, IPINSupport

#Region "->Constants ( Public Shared ReadOnly )"
    ''' <summary>
    ''' One control property for the XSPV request built in SetFormParams, sent as text between FS
    ''' separators in the order control ID, property name, property type, value. Callers reuse one
    ''' variable and reset it with Nothing or New between entries; List.Add stores a copy of the
    ''' structure, so entries already added are not changed by later assignments.
    ''' </summary>
    Private Structure FormParam
        Dim ControlID As String
        Dim PropName As String
        Dim PropType As String
        Dim PropValue As String
    End Structure
    ''' <summary>
    ''' The five transport delegate types let the request methods ignore which link is in use;
    ''' Initialize points the matching fields at either the Serial or the IP implementation of each.
    ''' </summary>
    Private Delegate Function SendMessageDelegate(ByVal msg As String, _
                                                  ByVal discardBuffer As Boolean) As Result
    Private Delegate Function SendSimpleMessageDelegate(ByVal msg As String, _
                                                        ByVal timeout As Integer, _
                                                        ByVal discardBuffer As Boolean) As Result
    Private Delegate Function SendMessageWithReplyDelegate(ByVal msg As String, _
                                                           ByVal timeout As Integer, _
                                                           ByVal discardBuffer As Boolean) As Result
    Private Delegate Function ReadEventDataDelegate(ByVal timeout As Integer) As Result
    Private Delegate Function GetSigDataDelegate(ByVal timeout As Integer) As Result
    ''' <summary>
    ''' The values are distinct powers of two, but AccountEnumToString matches them one at a time,
    ''' so a combined value such as CREDIT Or DEBIT, which is 3, is reported as the default
    ''' "CREDIT".
    ''' </summary>
    Friend Enum PaymentType
        UNKNOWN = 0
        CREDIT = 1
        DEBIT = 2
        CHECK = 4
        EBT = 8
        GIFT = 16
    End Enum
    ''' <summary>
    ''' Lets DeactivateMSR run on a thread-pool thread through BeginInvoke, so the data-received
    ''' handlers can go on while the cancel request is sent to the pad.
    ''' </summary>
    Private Delegate Function DeactivateMSRDelegate(ByVal ht As Hashtable) As Result


#End Region
#Region "->Event delegates"

    ''' <summary>
    ''' These events are raised from the data-received handlers and from the swipe timer's
    ''' completion handler rather than as part of the ActivateMSR call, so subscribers may run on a
    ''' background thread.
    ''' </summary>
    Friend Event CardSwipe As IMSRSupport.CardSwipeEventHandler Implements IMSRSupport.CardSwipe
    Friend Event SwipeCancel As IMSRSupport.SwipeCancelEventHandler Implements IMSRSupport.SwipeCancel
    Friend Event SwipeTimout As IMSRSupport.SwipeTimoutEventHandler Implements IMSRSupport.SwipeTimout
    Friend Event SwipeError As IMSRSupport.SwipeErrorEventHandler Implements IMSRSupport.SwipeError

#End Region
#Region "->Private Variables"

    ''' <summary>
    ''' Declared WithEvents so SP_DataReceived handles incoming swipe data. Initialize configures
    ''' the port but does not open it; the serial send and read routines open it when they find it
    ''' closed.
    ''' </summary>
    Private WithEvents SP As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Declared WithEvents so its ReceiveTrigger reaches IPReceiveTrigger. Its MonitorBuffer worker
    ''' is started by ActivateMSR and cancelled by Reset and DeactivateMSR.
    ''' </summary>
    Private WithEvents MXIP As New MX_IP

    ''' <summary>
    ''' Bound by Initialize. Until then these five fields are Nothing, and any Invoke on them
    ''' throws, which the callers' Catch blocks log and record as ERR_DEVICE_ERROR.
    ''' </summary>
    Private _SendSimpleMessage As SendSimpleMessageDelegate
    Private _SendMessage As SendMessageDelegate
    Private _SendMessageWithReply As SendMessageWithReplyDelegate
    Private _ReadEventData As ReadEventDataDelegate
    Private _GetSigData As GetSigDataDelegate
    Private _MSRState As IMSRSupport.MSRState
    ''' <summary>
    ''' Bound at construction, so both data-received handlers can queue DeactivateMSR with
    ''' BeginInvoke. SP_DataReceived keeps the IAsyncResult of its first call so it can wait on that
    ''' cancel with EndInvoke.
    ''' </summary>
    Private _deactivateMSRDelegate As New DeactivateMSRDelegate(AddressOf DeactivateMSR)
    ''' <summary>
    ''' Raised by ActivateMSR each time the reader is switched on with an ACK, and cleared only when
    ''' an argList holds RESET_ATTEMPT_COUNT. On a bad read the handlers re-activate while it is
    ''' below _MaxSwipeAttempts: with a maximum of 3, the first activation gives 1, two bad reads
    ''' re-activate to 2 and 3, and the third bad read finds 3 and goes to manual roll-over or
    ''' SwipeError.
    ''' </summary>
    Private _SwipeAttempts As Integer = 0
    ''' <summary>
    ''' When True, a bad read past the swipe limit falls back to GetManualAccount instead of raising
    ''' SwipeError.
    ''' </summary>
    Private _EnableManualRollOver As Boolean = False
    Private _MaxSwipeAttempts As Integer = 999
    ''' <summary>
    ''' Shared cancel signal for the polling loops in the ReadEventData, SendMessageWithReply and
    ''' GetSigData routines. Reset and DeactivateMSR set it, each loop tests it on every pass and
    ''' clears it in Finally, and the SendMessageWithReply routines also clear it on entry, so only
    ''' a cancel raised while they wait stops them.
    ''' </summary>
    Private _cancelMsgLoop As Boolean = False
    ''' <summary>
    ''' Swipe timeout worker. ActivateMSR starts it with TimeOut seconds, and most other operations
    ''' cancel it; if it runs to the end uncancelled, its completion handler switches the reader off
    ''' and raises SwipeTimout.
    ''' </summary>
    Private WithEvents bgTimer As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Overwritten by the constructor. It selects the set of form names and the model-specific
    ''' branches in SetSigParams and GetAccountType.
    ''' </summary>
    Private _deviceModel As PinPad.DeviceType = PinPad.DeviceType.ppdVerifone_POSAPP
    ''' <summary>
    ''' Maps the logical screen keys used in this class to the device form names for the model. It
    ''' is filled once in the constructor; a key missing here would make the indexer throw
    ''' KeyNotFoundException inside the caller's Try.
    ''' </summary>
    Private _formNames As IDictionary(Of String, String) = New Dictionary(Of String, String)

#End Region
#Region "->Internal Methods"

#Region "->PIN"

    ''' <summary>
    ''' Requests PIN entry on the pad for the ACCOUNT value in argList and returns the KSN and PIN
    ''' found by ParsePin in ReturnValues. A missing or empty ACCOUNT, or a Nothing argList, ends in
    ''' the Catch block with the initial failed Result and ERR_DEVICE_ERROR set.
    ''' </summary>
    Friend Function GetPin(ByVal argList As Hashtable) As Result Implements IPINSupport.GetPin

        objLog.LogText("Mx800Series.GetPin", 2, 2, "Enter")
        Dim result As New Result(False)
        Dim attempts As Integer = 1

        Try

            ' Cancels a pending swipe timeout so the timer ends as cancelled rather than raising
            ' SwipeTimout while the customer keys the PIN.
            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.GetPin", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            ' A bare ACK sent with discardBuffer True empties the input buffer first, so stale
            ' bytes from an earlier exchange cannot be taken as the PIN reply.
            _SendMessage.Invoke(ACK, True)

            Dim reqData As String = Nothing
            Dim msg As String = Nothing
            Dim acc As String = Nothing

            If argList.ContainsKey("ACCOUNT") Then
                acc = argList("ACCOUNT")
            End If

            If String.IsNullOrEmpty(acc) Then
                Dim errText As String = "Account or data missing."
                objLog.LogText("Mx800Series.GetPin", 0, 0, errText)
                Throw New Exception(errText)
            End If

            ' The Z62 fields follow each other with FS separators: the account, a fixed parameter
            ' block sent as it stands, and the two prompt lines for the pad.
            reqData = SYN + "Z62." + acc + FS + _
                      "0412" + _
                      "N" + FS + _
                      "ENTER PIN" + FS + _
                      "PROCESSING..." + _
                      ETX

            msg = AddLRC(reqData)

            ' With attempts starting at 1 the request is sent once. The reply wait uses TimeOut
            ' rather than the 5 seconds used for short commands, because it covers the customer's
            ' keying.
            While attempts > 0
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendMessageWithReply.Invoke(msg, TimeOut, True)
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

            ' Only a framed reply reaches ParsePin; a NAK, EOT, timeout or cancel is returned with
            ' the status the transport reported.
            If result.ResultStatus = Result.RStatus.OK Then
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Received pin response...")

                Dim resp As String = result.ResultText
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Parse pin response...")
                result = ParsePin(resp)
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Parse result: " & result.ResultStatus.ToString)

            Else
                objLog.LogText("Mx800Series.GetPin", 2, 2, "Failed to get pin. ResultStatus: " & result.ResultStatus.ToString)
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetPin", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetPin", 2, 2, "Exit")
        Return result

    End Function

    ''' <summary>
    ''' Decodes the PIN reply: a 73 frame holding five zeros, a KSN of 10 to 20 word characters and
    ''' a 16-character PIN before ETX. The KSN group is greedy but must leave 16 characters for the
    ''' PIN, so 36 characters split as 20 and 16, 30 split as 14 and 16, and 40 do not match at all.
    ''' A 73 frame carrying only EOT is mapped to RECIEVED_EOT, and any other text leaves the
    ''' initial failed Result.
    ''' </summary>
    Friend Function ParsePin(ByVal msg As String) As Result Implements IPINSupport.ParsePin

        objLog.LogText("Mx800Series.ParsePin", 2, 2, "Enter")
        Dim match As Match
        Dim ht As New Hashtable

        Dim result As New Result(False)

        Try
            Dim pattern As String
            Dim pattern_cancel As String
            pattern = "\x0273\.[0]{5}(?<ksn>[\w]{10,20})(?<pin>[\w]{16})\x03"
            pattern_cancel = "\x0273\.\x04\x03"

            match = Regex.Match(msg, pattern)

            If Not match Is Nothing AndAlso match.Groups.Count >= 3 Then
                ht.Add("KSN", match.Groups.Item("ksn").Value)
                ht.Add("PIN", match.Groups.Item("pin").Value)
                result.Result = True
                result.ReturnValues = ht

            ElseIf Regex.IsMatch(msg, pattern_cancel) Then
                result.Result = False
                result.ResultStatus = Result.RStatus.RECIEVED_EOT
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.ParsePin", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message

        End Try

        objLog.LogText("Mx800Series.ParsePin", 2, 2, "Exit")

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Configures the chosen link, binds the five transport delegates to its routines, and then
    ''' runs Reset so no request is left pending on the pad and the screen is cleared; the Result
    ''' returned is Reset's. A failed IP connect returns early without binding the delegates or
    ''' resetting, and an unknown CommType throws into the Catch.
    ''' </summary>
    Friend Overrides Function Initialize() As Result
        Const FuncName As String = "Initialize"
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")


        Dim result As New Result(False)
        Dim attempts As Integer = 2
        Try

            If CommType = PinPad.MxCommType.Serial Then

                ' The port is closed before it is reconfigured because SerialPort refuses some
                ' changes, such as a new PortName, while it is open.
                With SP
                    If .IsOpen Then
                        .Close()
                    End If
                    .BaudRate = SerialBaud
                    .PortName = SerialPort
                    .DataBits = SerialDataBits
                    ' This 5000 ms ReadTimeout bounds each blocking ReadChar in
                    ' SendSimpleMessageSerial, so that routine can overrun its own deadline by up
                    ' to one ReadTimeout.
                    .ReadTimeout = 5000
                    .StopBits = SerialStopBits
                    ' Only E, O and N are recognised; any other SerialParity value leaves the
                    ' port's previous Parity setting in place.
                    Select Case SerialParity
                        Case "E"
                            .Parity = IO.Ports.Parity.Even
                        Case "O"
                            .Parity = IO.Ports.Parity.Odd
                        Case "N"
                            .Parity = IO.Ports.Parity.None
                    End Select
                End With


                _SendSimpleMessage = AddressOf SendSimpleMessageSerial
                _SendMessage = AddressOf SendMessageSerial
                _SendMessageWithReply = AddressOf SendMessageWithReplySerial
                _ReadEventData = AddressOf ReadEventDataSerial
                _GetSigData = AddressOf GetSigDataSerial

            ElseIf CommType = PinPad.MxCommType.IP Then

                ' SSL settings are applied before any connect. An empty SSLCertificate leaves
                ' MXIP's certificate as it was.
                MXIP.MxSSL = UseSSL
                If Not String.IsNullOrEmpty(SSLCertificate) Then
                    MXIP.MxSSLCertificate = SSLCertificate
                End If

                ' An existing connection is reused rather than reopened.
                If Not MXIP.IsConnected Then
                    If Not MXIP.IPConnect(IPAddress, IPPort, False) Then Return result
                End If

                _SendSimpleMessage = AddressOf SendSimpleMessageIP
                _SendMessageWithReply = AddressOf SendMessageWithReplyIP
                _SendMessage = AddressOf SendMessageIP
                _ReadEventData = AddressOf ReadEventDataIP
                _GetSigData = AddressOf GetSigDataIP
            Else
                Throw New Exception("Invalid Comm Type selected: " & CommType.ToString)
            End If

            ' Reset goes through the delegates bound just above, so it has to come after the
            ' branches that bind them.
            result = Reset()

        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends XVER with two attempts and a 5-second reply wait, then takes the UNITID value up to
    ''' the first slash, trims it and strips dashes: a reply holding "UNITID= 12-345-678/" gives
    ''' "12345678" in ResultText. A reply without UNITID sets Result False but leaves the raw reply
    ''' in ResultText.
    ''' </summary>
    Friend Overrides Function RequestDeviceID() As Result
        Const FuncName As String = "RequestDeviceID"
        Dim attempts As Integer = 2

        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")
        Dim result As New Result(False)

        Try
            Dim pattern As String
            Dim reqData As String = Nothing
            Dim msg As String = Nothing

            reqData = SYN + "XVER" + ETX
            msg = AddLRC(reqData)

            While attempts > 0
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendMessageWithReply.Invoke(msg, 5, True)
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

            If result.Result Then
                pattern = "UNITID=(?<serialnum>[^/]*)/"

                Dim resp As String = result.ResultText
                If Regex.IsMatch(resp, pattern) Then

                    result.ResultText = Regex.Match(resp, pattern).Groups.Item("serialnum").ToString.Trim.Replace("-", "")
                Else
                    result.Result = False
                End If
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")

        Return result
    End Function

    ''' <summary>
    ''' Closes only the serial port; an IP connection is left to CloseMXIPConnection and Shutdown.
    ''' It returns True whenever no exception occurred, including when the port was already closed.
    ''' </summary>
    Friend Overrides Function ClosePort() As Result
        Const FuncName As String = "ClosePort"
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")
        Dim ret As Boolean = False
        Try

            If SP.IsOpen Then
                SP.Close()
            End If
            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Port Closed")

            ret = True
        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
        End Try
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")

        Return New Result(ret)
    End Function

    ''' <summary>
    ''' Cancels the swipe timer and the IP monitor, signals any running poll loop to stop, then
    ''' sends the 72 request, which expects an ACK, followed by XCLS, which expects a reply. The
    ''' Result returned is that of the last send made.
    ''' </summary>
    Friend Overrides Function Reset() As Result
        Const FuncName As String = "Reset"
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")
        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.Reset", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If
            If CommType = PinPad.MxCommType.IP AndAlso MXIP.MonitorBuffer.IsBusy Then MXIP.MonitorBuffer.CancelAsync()

            Dim reqData As String = Nothing
            Dim msg As String = Nothing

            ' The flag is set before the first send because the transport routines are
            ' Synchronized on this instance. A read loop running on another thread holds that
            ' lock, and only after it sees this flag and exits can the sends below get in.
            _cancelMsgLoop = True

            reqData = SYN + "72" + ETX
            msg = AddLRC(reqData)

            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempting cancel request...")
            ' Both loops share one attempts counter, so the XCLS loop gets what the cancel loop
            ' left: 2 if the first cancel send got an ACK, 1 after one failed try, and none after
            ' two, in which case XCLS is never sent and the failed cancel result is returned.
            While attempts > 0
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendSimpleMessage(msg, 5, True)
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

            reqData = SYN + "XCLS" + ETX
            msg = AddLRC(reqData)

            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempting clear screen request...")
            While attempts > 0
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendMessageWithReply.Invoke(msg, 5, True)
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While


        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")
        Return result
    End Function

#End Region
#Region "IMSRSupport Interface Methods"

    Friend Property EnableManualRollOver() As Boolean Implements IMSRSupport.EnableManualRollOver
        Get
            Return _EnableManualRollOver
        End Get
        Set(ByVal value As Boolean)
            _EnableManualRollOver = value
        End Set
    End Property

    Friend Property MaxSwipeAttempts() As Integer Implements IMSRSupport.MaxSwipeAttempts
        Get
            Return _MaxSwipeAttempts
        End Get
        Set(ByVal value As Integer)
            _MaxSwipeAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the swipe form, switches the reader on with Q13, and arms the asynchronous swipe path:
    ''' the attempt counter, the serial DataReceived handler, the IP monitor worker and the swipe
    ''' timeout. The swipe itself arrives later through the events raised by SP_DataReceived or
    ''' IP_DataReceived, not through the Result returned here.
    ''' </summary>
    Friend Function ActivateMSR(ByVal argList As System.Collections.Hashtable) As Result Implements IMSRSupport.ActivateMSR
        Const FuncName As String = "ActivateMSR"
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try
            ' Only the presence of RESET_ATTEMPT_COUNT matters; its value is never read. The
            ' data-received handlers pass Nothing, so their re-activations keep counting toward
            ' the limit.
            If argList IsNot Nothing AndAlso argList.ContainsKey("RESET_ATTEMPT_COUNT") Then
                _SwipeAttempts = 0
            End If

            result = ShowForm(_formNames("SWIPE"), Nothing)

            If result.ResultStatus = Result.RStatus.OK Then

                Dim reqData As String = Nothing
                Dim msg As String = Nothing

                reqData = SYN + "Q13" + ETX
                msg = AddLRC(reqData)

                While attempts > 0
                    objLog.LogText("Mx800Series." & FuncName, 2, 2, "(MSR On)Attempts Remaining:" & attempts.ToString)
                    result = _SendSimpleMessage.Invoke(msg, 5, True)
                    objLog.LogText("Mx800Series." & FuncName, 2, 2, "(MSR On)Attempt result: " & result.Result)
                    If result.Result Then
                        Exit While
                    End If
                    attempts -= 1
                End While


                ' Counting and enabling happen only after Q13 got an ACK. _disableCommEvent is
                ' cleared after the send because SendSimpleMessageSerial sets it, and clearing it
                ' is what lets SP_DataReceived process the coming swipe.
                If result.ResultStatus = Result.RStatus.OK Then

                    _SwipeAttempts += 1
                    _disableCommEvent = False

                    If CommType = PinPad.MxCommType.IP Then
                        'run monitor in background
                        If MXIP.MonitorBuffer.CancellationPending Then
                            ' Reached when a cancel of the previous monitor run is still pending.
                            ' RunWorkerAsync throws on a worker that is still busy, so activation
                            ' stops here with GENERAL_ERROR, after the reader has already been
                            ' switched on and counted.
                            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Monitor unable to start. Aborting...")
                            result = New Result(False, Result.RStatus.GENERAL_ERROR, "Thread canceling")
                            Return result
                        End If
                        MXIP.MonitorBuffer.WorkerSupportsCancellation = True

                        MXIP.MonitorBuffer.RunWorkerAsync(5)
                    End If

                    ' Val reads the leading number of TimeOut, so "30" arms a 30-second timer,
                    ' while "999" or more arms none and no SwipeTimout is raised. bgTimer must
                    ' have finished its previous run, since RunWorkerAsync on a busy worker throws
                    ' into the Catch.
                    If Val(TimeOut) < 999 Then
                        bgTimer.WorkerSupportsCancellation = True
                        bgTimer.RunWorkerAsync(Val(TimeOut))
                    End If
                End If


            Else
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "Failed to display form, aborting...")
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Stops the IP monitor and the swipe timer, signals running poll loops to quit, and sends the
    ''' 72 cancel with two attempts; the Result is that of the cancel send. The data-received
    ''' handlers queue it through _deactivateMSRDelegate, and the timer's completion handler calls
    ''' it directly.
    ''' </summary>
    Friend Function DeactivateMSR(ByVal argList As Hashtable) As Result Implements IMSRSupport.DeactivateMSR
        Const FuncName As String = "DeactivateMSR"
        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            If CommType = PinPad.MxCommType.IP AndAlso MXIP.MonitorBuffer Is Nothing = False Then
                If MXIP.MonitorBuffer.IsBusy Then
                    objLog.LogText("Mx800Series." & FuncName, 2, 2, "Canceling IP monitor Async...")
                    MXIP.MonitorBuffer.CancelAsync()
                End If
            End If

            If bgTimer IsNot Nothing AndAlso bgTimer.IsBusy Then
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            ' Over an SSL IP link the text display form is shown first; its result is ignored and
            ' the cancel is sent regardless.
            If CommType = PinPad.MxCommType.IP AndAlso UseSSL Then
                ShowForm(_formNames("TXT_DISPLAY"), Nothing)
            End If

            Dim reqData As String = Nothing
            Dim msg As String = Nothing

            ' Unlike Reset, nothing here sends a reply-waiting request afterwards, so the flag
            ' stays set until a poll loop or a SendMessageWithReply call clears it. A
            ' ReadEventData or GetSigData call started before then ends as TRANSACTION_CANCELED at
            ' its first cancel check.
            _cancelMsgLoop = True

            reqData = SYN + "72" + ETX
            msg = AddLRC(reqData)

            objLog.LogText("Mx800Series." & FuncName, 2, 2, "Attempting cancel request...")
            While attempts > 0
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "(MSR Cancel)Attempts Remaining:" & attempts.ToString)
                result = _SendSimpleMessage.Invoke(msg, 5, True)
                objLog.LogText("Mx800Series." & FuncName, 2, 2, "(MSR Cancel)Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

        Catch ex As Exception
            objLog.LogText("Mx800Series." & FuncName, 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series." & FuncName, 2, 2, "Exit")
        Return result

    End Function

    ''' <summary>
    ''' Turns one swipe frame into a Hashtable whose RESULT is OK, BAD_READ, MISSING_TRACKII or
    ''' CANCEL, plus READ_METHOD, IS_RFID, MEMBER, TRACKII, ACCOUNT and EXPDATE when they are found.
    ''' A frame that matches the value-add pattern with a code other than 81, or text that matches
    ''' neither test, gives an empty table, which the handlers ignore; an exception gives Nothing.
    ''' </summary>
    Public Function ParseSwipe(ByVal msg As String) As Hashtable

        objLog.LogText("Mx800Series.ParseSwipe", 2, 2, "Enter")
        Dim ht As New Hashtable
        ' Captures the text between the first two carets after STX; with no caret pair there is no
        ' MEMBER entry.
        Dim memberPattern As String = "\x02.+?[\^](?<member>[^\^]+)[\^]"
        ' The character just before ETX gives the read method. Only R sets IS_RFID True, any other
        ' matched character gives False, and with no match neither key is added.
        Dim readMethodPattern As String = "(?<method>[M|R])" & ETX
        ' Matches a format character (SYN or character code 15), a two-digit code, one further
        ' character, then data up to ETX or character code 14, and that terminator. Only code 81
        ' is parsed further.
        Dim valueaddPattern As String = _
            "(?<format>[" & SYN & ChrW(15) & "]{1})(?<code>[\d]{2}).(?<data>[^" & ETX & ChrW(14) & "]*)[" & ETX & ChrW(14) & "]{1}"
        Dim aborted As String = EOT

        ' Finds a track after a dot, bar or FS: an account of at least five characters other than
        ' = and FS, optionally followed by = with two year digits and two month digits. For
        ' "5123450000001234=2812101" after an FS, the account is 5123450000001234, the year 28 and
        ' the month 12, and the whole run up to the next FS is the track.
        Dim pattern_track As String = "[.|\x1c](?<track>(?<account>[^=\x1c]{5,})(?:=(?<year>[0-9]{2})(?<month>[0-9]{2})[^\x1c]*)*)"
        Try
            If Regex.IsMatch(msg, valueaddPattern) Then

                Dim match As Match = Regex.Match(msg, valueaddPattern)
                If match.Groups.Item("code").Value.Equals("81") Then

                    ht.Add("RESULT", "OK")

                    match = Regex.Match(msg, readMethodPattern)
                    If match.Success Then
                        ht.Add("READ_METHOD", match.Groups.Item("method").Value)

                        If match.Groups.Item("method").Value = "R" Then
                            ht.Add("IS_RFID", True)
                        Else
                            ht.Add("IS_RFID", False)
                        End If
                    End If

                    match = Regex.Match(msg, memberPattern)
                    If match.Success Then
                        ht.Add("MEMBER", Regex.Match(msg, memberPattern).Groups.Item("member").Value)
                    End If

                    Dim matches As System.Text.RegularExpressions.MatchCollection = Regex.Matches(msg, pattern_track)
                    Dim acc As String
                    Dim trackII As String
                    Dim m As String
                    Dim y As String

                    objLog.LogText("Mx800Series.ParseSwipe", 2, 2, "# of track matches: " & matches.Count)

                    ' No track-like run at all is a bad read. The RESULT entry set above is
                    ' overwritten through Item rather than added again, so no duplicate-key
                    ' exception arises.
                    If matches.Count = 0 Then
                        ht.Item("RESULT") = "BAD_READ"
                    Else
                        For Each match In matches

                            ' Runs that contain a caret are skipped, so the first caret-free run
                            ' is taken as track II and the loop stops there. If every run has a
                            ' caret, TRACKII is never added and RESULT becomes MISSING_TRACKII
                            ' below.
                            If match.Groups.Item("track").Value.Contains("^") = False Then

                                ' Groups.Item with a name defined in the pattern returns a Group
                                ' whose Value is empty when that group did not take part, so these
                                ' normally take that empty Value rather than the "" branch.
                                acc = IIf(match.Groups.Item("account") Is Nothing, _
                                          "", match.Groups.Item("account").Value)
                                trackII = IIf(match.Groups.Item("track") Is Nothing, _
                                         "", match.Groups.Item("track").Value)
                                m = IIf(match.Groups.Item("month") Is Nothing, _
                                       "", match.Groups.Item("month").Value)
                                y = IIf(match.Groups.Item("year") Is Nothing, _
                                       "", match.Groups.Item("year").Value)

                                ' The expiry is stored month first, so year 28 and month 12 become
                                ' "1228". It is added when either part is present, which with this
                                ' pattern means both or neither.
                                If Not (String.IsNullOrEmpty(m) And String.IsNullOrEmpty(y)) Then
                                    objLog.LogText("Mx800Series.ParseSwipe", 2, 2, "ExpDate Len: " & (m & y).Length.ToString)
                                    ht.Add("EXPDATE", m & y)
                                End If

                                ht.Add("TRACKII", trackII)
                                ' For accounts with this prefix the account number is rebuilt from
                                ' the whole track by BuildValuelinkAcctNum instead of being taken
                                ' from the account group.
                                If acc.StartsWith("601056") Then
                                    acc = BuildValuelinkAcctNum(trackII)
                                End If
                                objLog.LogText("Mx800Series.ParseSwipe", 2, 2, "Acc Len: " & acc.Length.ToString)
                                ht.Add("ACCOUNT", acc)
                                Exit For
                            End If
                        Next

                        If ht.Contains("TRACKII") = False Then
                            ht.Item("RESULT") = "MISSING_TRACKII"
                        End If
                    End If

                End If

            ElseIf Regex.IsMatch(msg, aborted) Then
                ' EOT anywhere in text that failed the value-add pattern is read as a cancel.
                ht.Add("RESULT", "CANCEL")
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.ParseSwipe", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
            ' Nothing, not an empty table, signals a parse exception; both data-received handlers
            ' test for it before reading RESULT.
            ht = Nothing
        End Try

        objLog.LogText("Mx800Series.ParseSwipe", 2, 2, "Exit")
        Return ht

    End Function
#End Region
#Region "->IDataInputSupport Interface Methods"
    ''' <summary>
    ''' Throws outside any Try, so unlike the other interface methods it reaches the caller as an
    ''' exception and sets no g_ErrorCode.
    ''' </summary>
    Friend Function GetManualExpDate(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetManualExpDate

        Throw New NotImplementedException("Method not supported by child class.")

    End Function
    ''' <summary>
    ''' Passes an already framed parameter request through AddLRC and sends it with two attempts,
    ''' waiting 5 seconds each for an ACK. requestType is used only in the log.
    ''' </summary>
    Private Function SendParamRequest(ByVal msg As String, _
                                      ByVal requestType As String) As Result
        objLog.LogText("Mx800Series.SendParamRequest", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            msg = AddLRC(msg)

            objLog.LogText("Mx800Series.SendParamRequest", 2, 2, "Setting parameter: " & requestType)
            While attempts > 0
                objLog.LogText("Mx800Series.SendParamRequest", 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendSimpleMessage.Invoke(msg, 5, True)
                objLog.LogText("Mx800Series.SendParamRequest", 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendParamRequest", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.SendParamRequest", 2, 2, "Exit")
        Return result

    End Function
    ''' <summary>
    ''' Sends the two signature-capture parameter requests in order. The second, whose digits depend
    ''' on _deviceModel, is sent only after the first got an ACK, and the Result is that of the last
    ''' request sent.
    ''' </summary>
    Private Function SetSigParams() As Result
        objLog.LogText("Mx800Series.SetSigParams", 2, 2, "Enter")

        Dim result As New Result(False)

        Try

            Dim req As String = Nothing
            req = SYN + "S030000030000060" + ETX
            result = SendParamRequest(req, "SetSigCapParams")

            If result.Result Then

                If _deviceModel = PinPad.DeviceType.ppdVerifone_MX860 Then
                    req = SYN + "S040011264712001" + ETX

                Else
                    req = SYN + "S040100963201721" + ETX
                End If

                result = SendParamRequest(req, "SetSigCapBoxArea")
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.SetSigParams", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.SetSigParams", 2, 2, "Result: " & result.ResultStatus.ToString)
        objLog.LogText("Mx800Series.SetSigParams", 2, 2, "Exit")

        Return result

    End Function
    ''' <summary>
    ''' Sets the capture parameters, shows the signature form, sends S00 and waits up to TimeOut for
    ''' the S01 header, then collects S02 packets through _GetSigData until one reports no more
    ''' data. The whole signature comes back Base64-encoded in ResultText, while ReturnValues still
    ''' holds only the last packet's SIGDATA, MOREDATA and BYTECOUNT.
    ''' </summary>
    Public Function GetSignature(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetSignature
        objLog.LogText("Mx800Series.GetSignature", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim match As Match = Nothing
        Dim byteCount As Integer = 0
        Try

            objLog.LogText("Mx800Series.GetSignature", 2, 2, "Setting sig params...")

            result = SetSigParams()

            If result.Result Then

                objLog.LogText("Mx800Series.GetSignature", 2, 2, "Showing sig form...")

                result = ShowForm(_formNames("SIGNATURE"), Nothing)
                If result.Result Then
                    objLog.LogText("Mx800Series.GetSignature", 2, 2, "Request sig data...")

                    result = _SendMessageWithReply.Invoke(AddLRC(SYN + "S00" + ETX), TimeOut, True)

                    If result.Result Then

                        objLog.LogText("Mx800Series.GetSignature", 2, 2, "Received sig response header...")
                        ' The header carries a five-digit total and a four-digit packet size
                        ' followed by five more characters. Only the total is used, to tell an
                        ' empty signature from a real one; it is not compared with the bytes
                        ' collected.
                        match = Regex.Match(result.ResultText, "\x02S01(?<totalbytes>[\d]{5})(?<packetbytes>[\d]{4}).{5}\x03")

                        If match.Success Then
                            byteCount = Val(match.Groups.Item("totalbytes").Value)

                            ' A total of zero, as in "00000", is reported as RECIEVED_EOT rather
                            ' than as an empty success.
                            If byteCount > 0 Then
                                objLog.LogText("Mx800Series.GetSignature", 2, 2, "Receiving sig data...")


                                Dim sigData As New List(Of Byte)

                                ' Each packet gets a 5-second wait. MOREDATA Y asks for the next
                                ' packet, and any other flag ends the loop. A failed packet ends
                                ' the loop with that failure, and the bytes gathered so far are
                                ' dropped.
                                Do
                                    result = _GetSigData.Invoke(5)
                                    If result.Result Then
                                        sigData.AddRange(CType(result.ReturnValues("SIGDATA"), Byte()))
                                        If result.ReturnValues("MOREDATA").ToString = "Y" Then
                                            Continue Do
                                        Else
                                            result.ResultText = Convert.ToBase64String(sigData.ToArray())
                                            Exit Do
                                        End If
                                    Else
                                        Exit Do
                                    End If

                                Loop

                            Else
                                objLog.LogText("Mx800Series.GetSignature", 2, 2, "Total bytes are zero, aborting...")
                                result = New Result(False, Result.RStatus.RECIEVED_EOT)
                            End If
                        Else
                            ' Reached when the reply was framed but was not an S01 header.
                            result = New Result(False, Result.RStatus.GENERAL_ERROR)
                        End If

                    End If
                End If 'OK to show sig form

            Else
                objLog.LogText("Mx800Series.GetSignature", 2, 2, "Unable to set sig params, aborting...")

            End If 'OK to set sig params


        Catch ex As Exception
            objLog.LogText("Mx800Series.GetSignature", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetSignature", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Maps each exact PaymentType value to its name; any value not listed keeps the "CREDIT"
    ''' default.
    ''' </summary>
    Private Function AccountEnumToString(ByVal type As PaymentType) As String

        objLog.LogText("Mx800Series.AccountEnumToString", 2, 2, "Enter")
        Dim accountType As String = "CREDIT"
        Try

            Select Case type
                Case PaymentType.CHECK
                    accountType = "CHECK"
                Case PaymentType.CREDIT
                    accountType = "CREDIT"
                Case PaymentType.DEBIT
                    accountType = "DEBIT"
                Case PaymentType.EBT
                    accountType = "EBT"
                Case PaymentType.GIFT
                    accountType = "GIFT"
                Case PaymentType.UNKNOWN
                    accountType = "UNKNOWN"
            End Select

        Catch ex As Exception
            objLog.LogText("Mx800Series.AccountEnumToString", 0, 0, ex.Message)

        End Try

        objLog.LogText("Mx800Series.AccountEnumToString", 2, 2, "Exit")

        Return accountType

    End Function

    ''' <summary>
    ''' Lets the customer choose among the enabled payment types on the PAY_TYPE form and returns
    ''' the chosen type's name in ResultText. With one type enabled or none, no form is shown: one
    ''' type is returned as is, and none returns "CREDIT".
    ''' </summary>
    Friend Function GetAccountType(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetAccountType
        objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim paymentType As PaymentType = PaymentType.CREDIT
        Try

            If argList Is Nothing Then
                argList = New Hashtable
            End If

            objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Getting enabled payment types...")
            Dim paymentList As Dictionary(Of Integer, PaymentType) = BuildPaymentTypeDictionary(argList)

            If paymentList.Count <= 1 Then
                'Only one payment type so don't show the form, just set paymentType and return OK
                If paymentList.Count = 1 Then paymentType = Linq.Enumerable.First(paymentList.Values)
                result = New Result(True, Result.RStatus.OK, AccountEnumToString(paymentType))
                objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Only credit is enabled, so set to that.")
            Else


                Dim formParams As New List(Of FormParam)
                Dim formParam As New FormParam

                ' Only the enabled types' controls get a VISIBLE property set.
                For Each param As KeyValuePair(Of Integer, PaymentType) In paymentList

                    formParam = Nothing
                    formParam.ControlID = param.Key.ToString
                    formParam.PropName = "VISIBLE"
                    formParam.PropType = "BOOL"
                    formParam.PropValue = "1"
                    formParams.Add(formParam)

                    ' For this model a second control, four IDs higher, is made visible too, so
                    ' control 2 also reveals control 6.
                    If _deviceModel = PinPad.DeviceType.ppdVerifone_MX870 Then
                        formParam = Nothing
                        formParam.ControlID = (param.Key + 4).ToString
                        formParam.PropName = "VISIBLE"
                        formParam.PropType = "BOOL"
                        formParam.PropValue = "1"
                        formParams.Add(formParam)
                    End If
                Next


                objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Show form...")
                result = ShowForm(_formNames("PAY_TYPE"), formParams)
                If result.Result Then
                    objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Read event data...")
                    ' The form's event is read with the full TimeOut because it waits for the
                    ' customer's touch.
                    result = _ReadEventData(TimeOut)
                    If result.Result Then
                        objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Parse event data...")
                        result = ParseXEVTResponse(result.ResultText)
                        objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Parse response status: " & result.ResultStatus.ToString)
                        If result.Result Then
                            objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Selected key index: " & result.ResultText)
                            ' The control ID reported by the device is the dictionary key: "4"
                            ' maps back to EBT and returns "EBT". Val turns the text into a number
                            ' for the Integer key.
                            result.ResultText = AccountEnumToString(paymentList.Item(Val(result.ResultText)))
                            objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Selected payment type: " & result.ResultText)
                        End If
                    Else
                        objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Error reading form event...")
                    End If
                Else
                    objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Error displaying form...")

                End If 'show form
            End If


        Catch ex As Exception
            objLog.LogText("Mx800Series.GetAccountType", 0, 0, ex.Message)

            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetAccountType", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Only key presence in argList counts, never the values. The dictionary keys are the PAY_TYPE
    ''' form's control IDs, 2 to 5 for credit, debit, EBT and gift; debit needs HAS_TRACK as well as
    ''' DEBIT.
    ''' </summary>
    Private Function BuildPaymentTypeDictionary(ByVal argList As Hashtable) As Dictionary(Of Integer, PaymentType)

        objLog.LogText("Mx800Series.BPTD", 2, 2, "Enter")

        Dim ptDict As New Dictionary(Of Integer, PaymentType)

        If argList.ContainsKey("CREDIT") Then
            objLog.LogText("Mx800Series.BPTD", 2, 2, "Credit enabled")
            ptDict.Add(2, PaymentType.CREDIT)
        End If
        If argList.ContainsKey("DEBIT") And argList.ContainsKey("HAS_TRACK") Then
            objLog.LogText("Mx800Series.BPTD", 2, 2, "Debit enabled")
            ptDict.Add(3, PaymentType.DEBIT)
        End If
        If argList.ContainsKey("EBT") Then
            objLog.LogText("Mx800Series.BPTD", 2, 2, "EBT enabled")
            ptDict.Add(4, PaymentType.EBT)
        End If
        If argList.ContainsKey("GIFT") Then
            objLog.LogText("Mx800Series.BPTD", 2, 2, "Gift enabled")
            ptDict.Add(5, PaymentType.GIFT)
        End If

        objLog.LogText("Mx800Series.BPTD", 2, 2, "Exit")

        Return ptDict

    End Function

    ''' <summary>
    ''' Fills in a default prompt and a maximum of 4 digits when argList lacks them, then collects
    ''' the entry through GetUserInput. The defaults are added to the caller's Hashtable and remain
    ''' there after the call; a Nothing argList is replaced by a new table.
    ''' </summary>
    Friend Function GetCVV(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetCVV
        objLog.LogText("Mx800Series.GetCVV", 2, 2, "Enter")

        Dim result As New Result(False)

        Try
            If argList Is Nothing Then
                argList = New Hashtable
            End If

            If Not argList.ContainsKey("PROMPT") Then
                argList.Add("PROMPT", "Enter Card Verification Value.")
            End If

            If Not argList.ContainsKey("MAX_LENGTH") Then
                argList.Add("MAX_LENGTH", "4")
            End If

            objLog.LogText("Mx800Series.GetCVV", 2, 2, "Request user input...")

            result = GetUserInput(argList)

            objLog.LogText("Mx800Series.GetCVV", 2, 2, "Result: " & result.ResultStatus.ToString)

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetCVV", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetCVV", 2, 2, "Exit")

        Return result

    End Function
    ''' <summary>
    ''' Follows the same flow as GetCVV with a maximum of 9 digits; the defaults are likewise
    ''' written into the caller's table.
    ''' </summary>
    Friend Function GetZIP(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetZIP
        objLog.LogText("Mx800Series.GetZIP", 2, 2, "Enter")

        Dim result As New Result(False)

        Try
            If argList Is Nothing Then
                argList = New Hashtable
            End If

            If Not argList.ContainsKey("PROMPT") Then
                argList.Add("PROMPT", "Enter zip code.")
            End If

            If Not argList.ContainsKey("MAX_LENGTH") Then
                argList.Add("MAX_LENGTH", "9")
            End If

            objLog.LogText("Mx800Series.GetZIP", 2, 2, "Request user input...")

            result = GetUserInput(argList)

            objLog.LogText("Mx800Series.GetZIP", 2, 2, "Result: " & result.ResultStatus.ToString)


        Catch ex As Exception
            objLog.LogText("Mx800Series.GetZIP", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetZIP", 2, 2, "Exit")

        Return result

    End Function
    ''' <summary>
    ''' Shows the RET_DATA form with control 2 captioned by PROMPT and control 1 set up for
    ''' MAX_LENGTH characters, 10 by default, then reads and parses the form's event. The entry
    ''' comes back in ResultText with placeholder underscores removed and trimmed.
    ''' </summary>
    Private Function GetUserInput(ByVal argList As Hashtable) As Result
        objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Enter")

        Dim inputLength As Integer = 10
        Dim result As New Result(False)

        Try

            ' Val parses the leading digits, so "4" gives 4, while a non-numeric value gives 0 and
            ' makes both strings below empty.
            If argList.ContainsKey("MAX_LENGTH") Then
                If Not argList("MAX_LENGTH") Is Nothing Then
                    inputLength = Val(argList("MAX_LENGTH").ToString)
                End If
            End If

            objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Max input length: " & inputLength)

            Dim formParams As New List(Of FormParam)
            Dim formParam As New FormParam

            formParam.ControlID = "2"
            formParam.PropName = "CAPTION"
            formParam.PropType = "STRING"
            ' A missing PROMPT leaves PropValue Nothing, which the & concatenation in
            ' SetFormParams sends as an empty caption.
            formParam.PropValue = argList("PROMPT")
            formParams.Add(formParam)

            formParam = New FormParam
            formParam.ControlID = "1"
            formParam.PropName = "DISPLAY_STRING"
            formParam.PropType = "STRING"
            ' The display string is one underscore and the format string one N per allowed
            ' character, so a length of 4 sends "____" and "NNNN".
            formParam.PropValue = New String("_"c, inputLength)
            formParams.Add(formParam)

            formParam = New FormParam
            formParam.ControlID = "1"
            formParam.PropName = "FORMAT_STRING"
            formParam.PropType = "STRING"
            formParam.PropValue = New String("N"c, inputLength)
            formParams.Add(formParam)

            objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Show form...")
            result = ShowForm(_formNames("RET_DATA"), formParams)
            If result.Result Then
                objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Read event data...")

                result = _ReadEventData(TimeOut)
                If result.Result Then
                    objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Parse event data...")
                    result = ParseXEVTResponse(result.ResultText)
                    If result.Result Then
                        ' Unfilled placeholders are still in the returned text, so "12__" becomes
                        ' "12".
                        result.ResultText = result.ResultText.Replace("_", "").Trim
                    End If
                Else
                    objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Error reading form event...")
                End If
            Else
                objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Error displaying form...")
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetUserInput", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Result: " & result.Result.ToString & ", " & result.ResultStatus.ToString)

        objLog.LogText("Mx800Series.GetUserInput", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Tries the XGCD keyed-entry request first and falls back to two-form entry only when it
    ''' reports VSP_DISABLED; any other failure from XGCD is returned as is. A TIMEOUT or
    ''' RECIEVED_EOT from either path triggers Reset, which cancels the pending request and clears
    ''' the screen.
    ''' </summary>
    Friend Function GetManualAccount(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetManualAccount

        objLog.LogText("Mx800Series.GetManualAccount", 2, 2, "Enter")

        Dim result As New Result(False)

        'Try VSP method
        result = RequestManualCardVSP(argList)
        If result.ResultStatus = Result.RStatus.VSP_DISABLED Then
            'problem with VSP method, so try 2 field entry
            result = RequestManualCard(argList)
        End If

        If result.ResultStatus = Result.RStatus.TIMEOUT Or result.ResultStatus = Result.RStatus.RECIEVED_EOT Then
            Reset()
        End If

        objLog.LogText("Mx800Series.GetManualAccount", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Reads the control type from the first XEVT field and takes the result from the rest of the
    ''' event according to that type. Type 0 needs five fields and maps the key event: 2 returns OK
    ''' with the value field, 3 RECIEVED_EOT, 4 TIMEOUT, and unlisted codes GENERAL_ERROR. Type 2
    ''' needs a literal 0 in the third field and returns the control ID. Any other type, or a frame
    ''' that fails its pattern, returns the initial failed Result.
    ''' </summary>
    Private Function ParseXEVTResponse(ByVal resp As String) As Result

        objLog.LogText("Mx800Series.ParseXEVTResponse", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim pattern As String = Nothing
        Dim match As Match = Nothing

        Try

            pattern = "\x02XEVT\x1c(?<control_type>[^\x1c]+)\x1c"
            match = Regex.Match(resp, pattern)

            ' When the first pattern fails, this Value is empty, no Case matches, and the initial
            ' failed Result is returned.
            Dim strCtrlType As String = match.Groups.Item("control_type").Value

            Select Case strCtrlType.Trim.ToUpper
                Case "0"
                    ' For example, fields 0, 1, 2 and 1234 followed by a form name give key event
                    ' 2 and an OK result with the text "1234".
                    pattern = "\x02XEVT\x1c(?<control_type>[^\x1c]+)\x1c" & _
                              "(?<control_id>[^\x1c]+)\x1c" & _
                              "(?<key_event>[^\x1c]+)\x1c" & _
                              "(?<value>[^\x1c]*)\x1c" & _
                              "(?<form_name>[^\x03]*)"

                    match = Regex.Match(resp, pattern)


                    If match.Success Then

                        Dim strKeyEvent As String = match.Groups.Item("key_event").Value
                        Select Case strKeyEvent.ToUpper
                            ' Visual Basic Case clauses do not fall through, so key events 1 and 5
                            ' run these empty clauses and leave the initial failed Result; they
                            ' are not handled as 2.
                            Case "1"
                            Case "5"
                            Case "2"
                                result = New Result(True, Result.RStatus.OK, match.Groups.Item("value").Value)
                            Case "3"
                                result = New Result(False, Result.RStatus.RECIEVED_EOT)
                            Case "4"
                                result = New Result(False, Result.RStatus.TIMEOUT)
                            Case Else
                                result = New Result(False, Result.RStatus.GENERAL_ERROR)
                        End Select

                    End If

                Case "2"
                    pattern = "\x02XEVT\x1c(?<control_type>[^\x1c]+)\x1c" & _
                              "(?<control_id>[^\x1c]+)\x1c" & _
                              "[0]\x1c" & _
                              "(?<form_name>[^\x03]*)" 'Not all forms include the FORM_NAME property (ex: ItemList)

                    match = Regex.Match(resp, pattern)

                    If match.Success Then
                        Dim ctrlID As String = match.Groups.Item("control_id").Value
                        ' For a type 2 event with fields 2, 4 and 0, the text "4" is the touched
                        ' control's ID. GetAccountType and GetPredefinedCashBack look it up, while
                        ' ConfirmAmount and GetCashBack compare it with "2".
                        result = New Result(True, Result.RStatus.OK, ctrlID)

                    End If

            End Select

        Catch ex As Exception
            objLog.LogText("Mx800Series.ParseXEVTResponse", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message

        End Try

        objLog.LogText("Mx800Series.ParseXEVTResponse", 2, 2, "Exit")
        Return result

    End Function

    ''' <summary>
    ''' Collects a keyed card number and expiry on two consecutive forms, each shown, read with
    ''' TimeOut and parsed. Only when both steps give OK are ACCOUNT, without dashes, and EXPDATE,
    ''' without slashes so "12/28" becomes "1228", returned; otherwise the Result of the step that
    ''' stopped the chain comes back. argList is not read.
    ''' </summary>
    Private Function RequestManualCard(ByVal argList As Hashtable) As Result

        objLog.LogText("Mx800Series.RequestManualCard", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim rAccount As New Result(False)
        Dim rExpDate As New Result(False)

        Try

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.RequestManualCard", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            ' The ACK with discardBuffer True clears stale input, so the form event read below is
            ' not satisfied by old data left in the buffer.
            _SendMessage.Invoke(ACK, True)


            result = ShowForm(_formNames("MANUAL_CARD"), Nothing)

            If result.ResultStatus = Result.RStatus.OK Then

                result = _ReadEventData(TimeOut)

                If result.ResultStatus = Result.RStatus.OK Then

                    result = ParseXEVTResponse(result.ResultText)

                    If result.ResultStatus = Result.RStatus.OK Then

                        rAccount = result

                        result = ShowForm(_formNames("MANUAL_EXP"), Nothing)

                        If result.ResultStatus = Result.RStatus.OK Then

                            result = _ReadEventData(TimeOut)
                            If result.ResultStatus = Result.RStatus.OK Then

                                result = ParseXEVTResponse(result.ResultText)

                                If result.ResultStatus = Result.RStatus.OK Then
                                    rExpDate = result
                                End If 'exp date parsed OK
                            End If 'exp date event OK
                        End If 'exp date form OK
                    End If 'account parsed OK
                End If 'account event OK
            End If 'Account form OK

            ' Both partial results were kept aside because result is overwritten at each step.
            If rAccount.Result AndAlso rExpDate.Result Then
                result = New Result(True, Result.RStatus.OK)
                result.ReturnValues = New Hashtable
                result.ReturnValues.Add("ACCOUNT", rAccount.ResultText.Replace("-", "").Trim)
                result.ReturnValues.Add("EXPDATE", rExpDate.ResultText.Replace("/", "").Trim)
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.RequestManualCard", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.RequestManualCard", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Sends one XGCD request that prompts for the card number and expiry on the pad and waits
    ''' TimeOut for the combined reply. Code 1 returns ACCOUNT and EXPDATE from the bar-separated
    ''' data, code 0 is classified by its text, and an empty reply is treated as a timeout.
    ''' </summary>
    Private Function RequestManualCardVSP(ByVal argList As Hashtable) As Result

        objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            _SendMessage.Invoke(ACK, True)


            Dim reqData As String = Nothing
            Dim msg As String = Nothing

            reqData = SYN & _
                      "XGCD" & FS & _
                      "PLEASE ENTER ACCOUNT#" & FS & _
                      "8" & FS & _
                      "19" & FS & _
                      "1" & FS & _
                      "PLEASE ENTER EXPIRATION DATE" & FS & _
                      "3" & _
                      ETX

            msg = AddLRC(reqData)

            objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "Attempting manual entry(VSP) request...")
            While attempts > 0
                objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendMessageWithReply.Invoke(msg, TimeOut, True)
                objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                ' A cancelled wait is not retried, so a Reset or DeactivateMSR during the entry
                ' ends both attempts.
                If result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED Then
                    Exit While
                End If
                attempts -= 1
            End While

            If result.Result Then
                Dim pattern As String = Nothing
                Dim match As Match
                Dim resp As String = result.ResultText
                ' The reply is SYN, XGCD, FS, a one-character code, FS, and data running up to
                ' ETX.
                pattern = SYN & "XGCD" & FS & "(?<code>[0|1]{1})" & FS & "(?<data>[^" & ETX & "]+)"

                If Regex.IsMatch(resp, pattern) Then

                    match = Regex.Match(resp, pattern)

                    Dim code As String = match.Groups.Item("code").Value
                    Dim strData As String = match.Groups.Item("data").Value

                    If Val(code) = 1 Then
                        ' Data "5123450000001234|1228" gives ACCOUNT "5123450000001234" and
                        ' EXPDATE "1228", unchanged; a single field gives ACCOUNT only.
                        Dim lstData As String() = strData.Split("|")
                        result.ReturnValues = New Hashtable
                        If lstData.Length > 0 Then result.ReturnValues.Add("ACCOUNT", lstData(0))
                        If lstData.Length > 1 Then result.ReturnValues.Add("EXPDATE", lstData(1))
                    ElseIf Val(code) = 0 Then
                        objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, strData)
                        ' The tests run in this order and the first hit wins, so any text
                        ' containing CANC is read as a cancel before FAILURE or the two HTDES
                        ' messages are looked at. Only the two HTDES texts give VSP_DISABLED, the
                        ' status that makes GetManualAccount fall back to two-form entry.
                        If strData.ToUpper.Contains("CANC") Then
                            result.ResultStatus = Result.RStatus.RECIEVED_EOT
                            result.Result = False
                        ElseIf strData.ToUpper.Contains("FAILURE") Then
                            result.ResultStatus = Result.RStatus.GENERAL_ERROR
                            result.Result = False
                        ElseIf strData.ToUpper.Contains("HTDES MODULE NOT INSTALLED") Then
                            'VSP disabled
                            result.ResultStatus = Result.RStatus.VSP_DISABLED
                            result.Result = False
                        ElseIf strData.ToUpper.Contains("HTDES ENCRYPTION OFF") Then
                            'VSP disabled
                            result.ResultStatus = Result.RStatus.VSP_DISABLED
                            result.Result = False
                        Else
                            result = New Result(False)
                        End If

                    Else
                        result = New Result(False)
                        objLog.LogText("Mx800Series.RequestManualCardVSP", 0, 0, "Device returned failure code: " & code)
                    End If

                Else
                    ' Reached when the reply is not an XGCD frame: empty text is reported as
                    ' TIMEOUT, and anything else as a plain failure.
                    If String.IsNullOrEmpty(resp) Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        result.Result = False
                        objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "No data present, assuming timeout.")

                    Else
                        result = New Result(False)

                    End If

                End If

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.RequestManualCardVSP", 0, 0, ex.Message)

            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series.RequestManualCardVSP", 2, 2, "Exit")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Shows PROMPT and AMOUNT joined by a space on the YES_NO form, reads its event with TimeOut,
    ''' and returns a bare Result that is True only when the parsed event text is "2".
    ''' </summary>
    Friend Function ConfirmAmount(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.ConfirmAmount

        objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "Enter")

        Dim result As New Result(False)

        Try

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            Dim formParams As New List(Of FormParam)
            Dim formParam As New FormParam

            formParam.ControlID = "1"
            formParam.PropName = "CAPTION"
            formParam.PropType = "STRING"
            formParam.PropValue = argList("PROMPT") & " " & argList("AMOUNT")
            formParams.Add(formParam)

            'SEND THE DATA
            objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "Display form...")
            result = ShowForm(_formNames("YES_NO"), formParams)
            If result.Result Then
                result = _ReadEventData.Invoke(TimeOut)
                If result.Result Then
                    result = ParseXEVTResponse(result.ResultText)
                    ' Only the parsed text is used here; the parse result's own status is replaced
                    ' by this bare Result.
                    result = New Result(result.ResultText.Trim.Equals("2"))
                Else
                    objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "Error reading form event...")
                End If
            Else
                objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "Error displaying form...")

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.ConfirmAmount", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.ConfirmAmount", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Asks on the YES_NO form whether cash back is wanted and, when the answer is "2", collects an
    ''' amount by free entry or from the predefined list, retrying up to three times while the
    ''' amount exceeds MAXCASHBACK. A missing or non-positive MAXCASHBACK returns the initial failed
    ''' Result without showing anything.
    ''' </summary>
    Friend Function GetCashBack(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetCashBack

        objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Enter")

        Dim result As New Result(False)

        Try

            Dim strMaxCashBack As String = CStr(argList("MAXCASHBACK"))
            Dim strPredefinedCashBack As String = CStr(argList("PREDEFINED_CASHBACK"))

            If String.IsNullOrEmpty(strMaxCashBack) OrElse Val(strMaxCashBack) <= 0 Then
                objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Invalid maximum cashback value: " & strMaxCashBack)
            Else

                Dim formParams As New List(Of FormParam)
                Dim formParam As New FormParam

                formParam.ControlID = "1"
                formParam.PropName = "CAPTION"
                formParam.PropType = "STRING"
                formParam.PropValue = "Would you like cash back?"
                formParams.Add(formParam)

                'SEND THE DATA
                objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Show form...")

                result = ShowForm(_formNames("YES_NO"), formParams)
                If result.Result Then

                    objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Read event data...")

                    result = _ReadEventData.Invoke(TimeOut)
                    If result.Result Then
                        objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Parse event data...")
                        result = ParseXEVTResponse(result.ResultText)
                        ' True only for a successful parse whose text is "2"; anything else,
                        ' including a form or read failure, counts as declined below.
                        result = New Result(result.Result AndAlso result.ResultText.Trim.Equals("2"))
                    Else
                        objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Error reading form event...")
                    End If
                Else
                    objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Error displaying form...")

                End If 'show form

                If result.Result Then
                    result = New Result(False)
                    Dim i As Integer = 0
                    ' Loops until an amount is accepted: a failed entry ends it at once, and an
                    ' amount above the maximum is retried while i is below 3. With MAXCASHBACK
                    ' "40" and entries of 50, 60 and 70, the third pass exits with
                    ' TRANSACTION_CANCELED; an entry of 25 exits at once with ResultText "25".
                    Do Until result.Result
                        i += 1
                        objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Getting cashback attempt: " & i.ToString)

                        If String.IsNullOrEmpty(strPredefinedCashBack) Then

                            ' These defaults go into the caller's argList. MAX_LENGTH is the digit
                            ' count of the maximum, so "40" allows two digits, and entries up to
                            ' 99 are then stopped by the comparison below.
                            If argList.ContainsKey("PROMPT") = False Then
                                argList.Add("PROMPT", "Enter the amount of cash back in whole dollars.")
                            End If

                            If argList.ContainsKey("MAX_LENGTH") = False Then
                                argList.Add("MAX_LENGTH", strMaxCashBack.Length)
                            End If

                            objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Request user input...")

                            result = GetUserInput(argList)
                            objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Result: " & result.ResultStatus.ToString)
                        Else

                            ' Display Predefined Cash Back amounts
                            objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Request predefined cashback...")
                            result = GetPredefinedCashBack(strPredefinedCashBack)
                            objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Result: " & result.ResultStatus.ToString)

                        End If

                        ' Val compares leading numbers, so a predefined amount of "20.00" counts
                        ' as 20.
                        If Val(strMaxCashBack) < Val(result.ResultText) Then
                            result = New Result(False, Result.RStatus.TRANSACTION_CANCELED)
                            If i < 3 Then
                                Continue Do
                            End If
                        End If

                        If Not result.Result Then
                            Exit Do
                        End If

                    Loop

                Else
                    ' Also reached after a form or read failure, so those return OK with "0", the
                    ' same as a declined offer.
                    objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Cashback declined. Setting to 0")
                    result = New Result(True, Result.RStatus.OK, "0")
                End If
            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetCashBack", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetCashBack", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Shows the predefined amounts on the PRE_CASHBACK form, one control per amount, and returns
    ''' the chosen amount with everything but digits and dots removed, so "$20" becomes "20". An
    ''' event that parses as a failure returns OK with "0", and an empty list returns the initial
    ''' failed Result.
    ''' </summary>
    Public Function GetPredefinedCashBack(ByVal predefinedCB As String) As Result

        objLog.LogText("Mx800Series.GetPredefinedCashBack", 2, 2, "Enter")

        Dim cb As Hashtable = GetPredefinedCBList(predefinedCB)
        Dim result As New Result(False)


        Try

            If cb.Keys.Count > 0 Then

                Dim cbEnum As IDictionaryEnumerator = cb.GetEnumerator
                Dim formParams As New List(Of FormParam)
                Dim formParam As New FormParam

                ' Hashtable order is not defined, but each property carries its own control ID, so
                ' every amount lands on its own control whatever order the requests go out in.
                While cbEnum.MoveNext
                    formParam = Nothing
                    formParam.ControlID = cbEnum.Key.ToString
                    formParam.PropName = "VISIBLE"
                    formParam.PropType = "BOOL"
                    formParam.PropValue = "1"
                    formParams.Add(formParam)

                    formParam = Nothing
                    formParam.ControlID = cbEnum.Key.ToString
                    formParam.PropName = "CAPTION"
                    formParam.PropType = "STRING"
                    formParam.PropValue = cbEnum.Value
                    formParams.Add(formParam)
                End While

                result = ShowForm(_formNames("PRE_CASHBACK"), formParams)
                If result.Result Then
                    result = _ReadEventData.Invoke(TimeOut)
                    If result.Result Then
                        result = ParseXEVTResponse(result.ResultText)

                        Dim CBamt As String
                        If result.Result Then
                            ' The reported control ID is the key assigned by GetPredefinedCBList,
                            ' so ID 3 picks the second amount in the list.
                            CBamt = CStr(cb.Item(Integer.Parse(result.ResultText)))
                            CBamt = Regex.Replace(CBamt, "[^0-9.]", "")
                        Else
                            CBamt = "0"
                        End If

                        result = New Result(True, Result.RStatus.OK, CBamt)
                    Else
                        objLog.LogText("Mx800Series.GetPredefinedCashBack", 2, 2, "Error reading form event...")
                    End If
                Else
                    objLog.LogText("Mx800Series.GetPredefinedCashBack", 2, 2, "Error displaying form...")

                End If

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetPredefinedCashBack", 0, 0, ex.Message)

            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.GetPredefinedCashBack", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Splits the list into runs of dollar signs, letters, digits, underscores and dots, keyed from
    ''' 2 upward: "$10|$20|$40" gives 2 for "$10", 3 for "$20" and 4 for "$40". Any other character,
    ''' such as a bar, comma or space, only separates entries.
    ''' </summary>
    Private Function GetPredefinedCBList(ByVal predeterminedCB As String) As Hashtable
        objLog.LogText("Mx800Series.GetPredefinedCBList", 2, 2, "Enter")

        Dim ht As New Hashtable

        Try
            Dim match As MatchCollection = Regex.Matches(predeterminedCB, _
                                                         "(?:(?<amount>[$\w.]+)[|]*)")
            Dim i As Integer = 2
            For Each m As Match In match
                If Not String.IsNullOrEmpty(m.Groups.Item("amount").Value) Then
                    ht.Add(i, m.Groups.Item("amount").Value)
                    i += 1
                End If
            Next
        Catch ex As Exception
            objLog.LogText("Mx800Series.GetPredefinedCBList", 0, 0, ex.Message)
        End Try

        Return ht

    End Function

#End Region
#Region "->IDisplaySupport Interface Methods"
    ''' <summary>
    ''' Shows displayString as the caption of control 1 on the TXT_DISPLAY form after cancelling any
    ''' pending swipe timeout; no form event is read.
    ''' </summary>
    Friend Function SetDisplay(ByVal displayString As String) As Result Implements IDisplaySupport.SetDisplay

        objLog.LogText("Mx800Series.SetDisplay", 2, 2, "Enter")

        Dim result As New Result(False)

        Try
            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.SetDisplay", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            Dim formParams As New List(Of FormParam)
            Dim formParam As New FormParam

            formParam.ControlID = "1"
            formParam.PropName = "CAPTION"
            formParam.PropType = "STRING"
            formParam.PropValue = displayString
            formParams.Add(formParam)

            'SEND THE DATA
            objLog.LogText("Mx800Series.SetDisplay", 2, 2, "Display form...")
            result = ShowForm(_formNames("TXT_DISPLAY"), formParams)
            If result.Result Then
                objLog.LogText("Mx800Series.SetDisplay", 2, 2, "Form displayed...")
            Else
                objLog.LogText("Mx800Series.SetDisplay", 2, 2, "Error displaying form...")

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.SetDisplay", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try

        objLog.LogText("Mx800Series.SetDisplay", 2, 2, "Exit")

        Return result

    End Function

#End Region
#Region "->Form Dispatchers"
    ''' <summary>
    ''' Sends one XSPV request per FormParam, each waiting 5 seconds for a reply, and stops at the
    ''' first that gets none. An empty or Nothing list succeeds without sending anything. Only the
    ''' receipt of a framed reply is checked, not its content.
    ''' </summary>
    Private Function SetFormParams(ByVal paramList As IList(Of FormParam)) As Result

        objLog.LogText("Mx800Series.SetFormParams", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            If paramList Is Nothing OrElse paramList.Count < 1 Then
                objLog.LogText("Mx800Series.SetFormParams", 2, 2, "No form params...")
                Return New Result(True)
            End If

            For Each formParam As FormParam In paramList


                Dim reqData As String = Nothing
                Dim msg As String = Nothing

                reqData = SYN & _
                          "XSPV" & FS & _
                          formParam.ControlID & FS & _
                          formParam.PropName & FS & _
                          formParam.PropType & FS & _
                          formParam.PropValue & _
                          ETX

                msg = AddLRC(reqData)

                ' attempts is shared by the whole list, so after one failed send anywhere, the
                ' next failure, in the same or a later entry, ends the loop with a failed Result.
                ' With three entries where the first needs a retry, the third entry gets only one
                ' try.
                While attempts > 0
                    objLog.LogText("Mx800Series.SetFormParams", 2, 2, "Attempts Remaining:" & attempts.ToString)
                    result = _SendMessageWithReply.Invoke(msg, 5, True)
                    objLog.LogText("Mx800Series.SetFormParams", 2, 2, "Attempt result: " & result.Result.ToString)
                    If result.Result Then
                        Exit While
                    End If
                    attempts -= 1
                End While

                If result.Result = False Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            objLog.LogText("Mx800Series.SetFormParams", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try


        objLog.LogText("Mx800Series.SetFormParams", 2, 2, "Exit")

        Return result

    End Function

#End Region
#Region "->MxFORM/JXML Interface"

    ''' <summary>
    ''' Pass-through for a frame the caller has already built: it goes through AddLRC, then waits
    ''' TimeOut for an ACK, and "1" is returned on OK or "-1" otherwise. An exception returns
    ''' Nothing.
    ''' </summary>
    Public Function POSSend(ByVal data As String) As String

        objLog.LogText("Mx800Series.POSSend", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim msg As String = Nothing
        Dim resp As String = Nothing

        Try
            msg = AddLRC(data)

            objLog.LogText("Mx800Series.POSSend", 2, 2, "Sending request...")
            result = _SendSimpleMessage.Invoke(msg, TimeOut, True)
            objLog.LogText("Mx800Series.POSSend", 2, 2, "Response status: " & CInt(result.ResultStatus))

            If result.ResultStatus = Result.RStatus.OK Then
                resp = "1"
            Else
                resp = "-1"

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.POSSend", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series.POSSend", 2, 2, "Exit")
        End Try

        Return resp

    End Function

    ''' <summary>
    ''' Sends the frame, waits TimeOut for its reply, then waits TimeOut again for a follow-up event
    ''' frame. Reply and event text are joined by character code 29; an event read that timed out or
    ''' got a NAK appends "-1" after the separator and sets g_ErrorDesc, and a missing reply returns
    ''' "-1" alone.
    ''' </summary>
    Public Function POSSendWithEvent(ByVal data As String) As String

        objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim msg As String = Nothing
        Dim resp As String = Nothing

        Try
            msg = AddLRC(data)

            objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Sending request...")
            result = _SendMessageWithReply.Invoke(msg, TimeOut, True)
            objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Response status: " & CInt(result.ResultStatus))

            If result.Result Then
                resp = result.ResultText


                result = _ReadEventData.Invoke(TimeOut)

                If result.ResultStatus = Result.RStatus.OK Or result.ResultStatus = Result.RStatus.RECIEVED_EOT Or _
                    result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED Then
                    ' A RECIEVED_EOT or TRANSACTION_CANCELED read still counts as an answer, so
                    ' its text rather than "-1" follows the separator.
                    resp &= ChrW(29) & result.ResultText
                    objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Event request OK. Status: " & result.ResultStatus.ToString)

                Else
                    resp &= ChrW(29) & "-1"
                    g_ErrorDesc = "No response was received from the Mx within the timeout alloted"
                    objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Event request failed. Status: " & result.ResultStatus.ToString)
                End If

            Else
                resp = "-1"
                objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Request failed. Status: " & result.ResultStatus.ToString)

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.POSSendWithEvent", 0, 0, ex.Message)

            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series.POSSendWithEvent", 2, 2, "Exit")
        End Try

        Return resp

    End Function

    ''' <summary>
    ''' Returns the framed reply text, or "-1" when no reply was received; an exception returns
    ''' Nothing.
    ''' </summary>
    Public Function POSSendAndReceive(ByVal data As String) As String

        objLog.LogText("Mx800Series.POSSendAndReceive", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim msg As String = Nothing
        Dim resp As String = Nothing

        Try
            msg = AddLRC(data)
            objLog.LogText("Mx800Series.POSSendAndReceive", 2, 2, "Sending request...")
            result = _SendMessageWithReply.Invoke(msg, TimeOut, True)
            objLog.LogText("Mx800Series.POSSendAndReceive", 2, 2, "Response status: " & CInt(result.ResultStatus))

            If result.Result Then
                resp = result.ResultText
            Else
                resp = "-1"

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.POSSendAndReceive", 0, 0, ex.Message)
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        Finally
            objLog.LogText("Mx800Series.POSSendAndReceive", 2, 2, "Exit")
        End Try

        Return resp

    End Function

    ''' <summary>
    ''' Reads one S02 packet through the link's GetSigData routine directly, bypassing the
    ''' delegates, and then sends a further ACK whether or not a packet arrived. The packet's bytes
    ''' are returned, or Nothing when none was accepted within timeout seconds.
    ''' </summary>
    Public Function POSReceive(ByVal timeout As Integer) As Byte()

        objLog.LogText("Mx800Series.POSReceive", 2, 2, "Enter")

        Dim resp As Byte() = Nothing

        Dim result As New Result(False)

        If CommType = PinPad.MxCommType.Serial Then
            result = GetSigDataSerial(timeout)
        Else
            result = GetSigDataIP(timeout)
        End If

        ' This ACK follows the one GetSigData already sent on acceptance.
        _SendMessage.Invoke(ACK, True)
        If result.Result Then
            resp = CType(result.ReturnValues("SIGDATA"), Byte())
        End If

        objLog.LogText("Mx800Series.POSReceive", 2, 2, "Exit")

        Return resp

    End Function

    Public Sub CloseMXIPConnection()

        MXIP.CloseMXIPConnection()

    End Sub

    ''' <summary>
    ''' After Shutdown the serial port is disposed, and this instance cannot open it again.
    ''' </summary>
    Public Sub Shutdown()

        If CommType = PinPad.MxCommType.Serial Then
            SP.Close()
            SP.Dispose()
        Else
            MXIP.Shutdown()
        End If

    End Sub

#End Region

#Region "Communication Methods"
    ''' <summary>
    ''' Polls MXIP for one S02 signature packet until it is complete, the timeout passes, or
    ''' _cancelMsgLoop is set. A packet is accepted once more characters than its four-digit count
    ''' have arrived: with count 0120 and 121 characters after the header, the first 120 become
    ''' SIGDATA, the packet is ACKed, and MOREDATA tells the caller whether to ask again. Like the
    ''' other transport routines it is Synchronized, so only one thread at a time runs any of them
    ''' on this instance.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function GetSigDataIP(ByVal timeout As Integer) As Result
        objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Enter")
        objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "TimeOut: " & timeout.ToString)

        Dim respData As String = String.Empty
        Dim result As New Result(False)
        Try

            With MXIP

                If .IsConnected = False Then
                    objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Not connected. Attempting reconnect...")
                    Dim connected As Boolean = MXIP.IPConnect(IPAddress, IPPort)
                    If connected Then
                        objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Reconnected...")
                    Else
                        objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Unable to reconnect...")
                        Return New Result(False, Result.RStatus.GENERAL_ERROR)
                    End If
                End If

                Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                Do

                    If timerEnd < Now Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If

                    If _cancelMsgLoop Then
                        result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                        Exit Do
                    End If

                    Try
                        ' Reads are appended, so a packet split across several reads is matched
                        ' once it is complete.
                        respData &= .ReadExisting

                        Dim match As Match = Nothing
                        ' S02, a more-data flag, a four-digit byte count, then the data;
                        ' Singleline lets the data include newline characters.
                        match = Regex.Match(respData, _
                                            "\x02S02(?<moredata>[Y|N|C])(?<byteCount>[\d]{4})(?<sigdata>.+)", _
                                            RegexOptions.Singleline)

                        If match.Success Then
                            objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Validation OK...")
                            Dim byteCount As Integer = Val(match.Groups.Item("byteCount").Value)
                            Dim data As String = match.Groups.Item("sigdata").Value
                            Dim moredata As String = match.Groups.Item("moredata").Value.ToUpper

                            ' Strictly greater: at least one character beyond the counted bytes
                            ' must have arrived before the packet is taken.
                            If byteCount < data.Length Then

                                .Write(ACK, IPAddress, IPPort, timeout)

                                ' Encoding.Default turns the characters back into bytes; the
                                ' serial routine switches the port's encoding to match while it
                                ' reads.
                                Dim sigData As Byte() = Encoding.Default.GetBytes(data.Substring(0, byteCount))

                                result.ResultText = respData
                                result.Result = True
                                result.ResultStatus = Result.RStatus.OK
                                result.ReturnValues = New Hashtable
                                result.ReturnValues.Add("SIGDATA", sigData)
                                result.ReturnValues.Add("MOREDATA", moredata)
                                result.ReturnValues.Add("BYTECOUNT", byteCount.ToString)
                                Exit Do
                            Else
                                objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, _
                                "Incomplete response. Expected: " & byteCount.ToString & "  Received: " & data.Length.ToString)
                                ' Continue Do skips the sleep below, so an incomplete packet is
                                ' read again at once.
                                Continue Do
                            End If

                        End If


                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.GetSigDataIP", 0, 0, ex.Message)
                    End Try

                    'wait a little and try again
                    Thread.Sleep(1)

                Loop

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetSigDataIP", 0, 0, ex.Message)

        Finally
            ' Clearing here means a cancel is consumed even when the loop ended for another
            ' reason.
            _cancelMsgLoop = False

        End Try
        objLog.LogText("Mx800Series.GetSigDataIP", 2, 2, "Exit")
        Return result

    End Function
    ''' <summary>
    ''' Serial counterpart of GetSigDataIP with the same packet rule. It opens the port when closed
    ''' and switches SP.Encoding to Encoding.Default for the read so characters outside ASCII are
    ''' not replaced, restoring ASCII in Finally.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function GetSigDataSerial(ByVal timeout As Integer) As Result

        objLog.LogText("Mx800Series.GetSigDataSerial", 2, 2, "Enter")
        objLog.LogText("Mx800Series.GetSigDataSerial", 2, 2, "TimeOut: " & timeout.ToString)

        Dim respData As String = String.Empty
        Dim result As New Result(False)

        Try

            With SP

                If .IsOpen = False Then
                    .Open()
                End If

                Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                Do

                    If timerEnd < Now Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If

                    'monitor for cancel signal
                    If _cancelMsgLoop Then
                        result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                        Exit Do
                    End If

                    Try
                        ' Set on every pass; Finally restores ASCII for the other serial routines.
                        SP.Encoding = Encoding.Default
                        respData &= .ReadExisting

                        Dim match As Match = Nothing
                        match = Regex.Match(respData, _
                                            "\x02S02(?<moredata>[Y|N|C])(?<byteCount>[\d]{4})(?<sigdata>.+)", _
                                            RegexOptions.Singleline)

                        If match.Success Then
                            objLog.LogText("Mx800Series.GetSigDataSerial", 2, 2, "Validation OK...")
                            Dim byteCount As Integer = Val(match.Groups.Item("byteCount").Value)
                            Dim data As String = match.Groups.Item("sigdata").Value
                            Dim moredata As String = match.Groups.Item("moredata").Value.ToUpper

                            If byteCount < data.Length Then
                                .Write(ACK)
                                Dim sigData As Byte() = Encoding.Default.GetBytes(data.Substring(0, byteCount))

                                result.ResultText = respData
                                result.Result = True
                                result.ResultStatus = Result.RStatus.OK
                                result.ReturnValues = New Hashtable
                                result.ReturnValues.Add("SIGDATA", sigData)
                                result.ReturnValues.Add("MOREDATA", moredata)
                                result.ReturnValues.Add("BYTECOUNT", byteCount.ToString)
                                Exit Do
                            Else
                                objLog.LogText("Mx800Series.GetSigDataSerial", 2, 2, _
                               "Incomplete response. Expected: " & byteCount.ToString & "  Received: " & data.Length.ToString)
                                Continue Do
                            End If

                        End If


                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.GetSigDataSerial", 0, 0, ex.Message)
                    End Try

                    'wait a little and try again
                    Thread.Sleep(1)

                Loop

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.GetSigDataSerial", 0, 0, ex.Message)

        Finally
            _cancelMsgLoop = False
            SP.Encoding = Encoding.ASCII 'default setting

        End Try
        objLog.LogText("Mx800Series.GetSigDataSerial", 2, 2, "Exit")
        Return result
    End Function

    ''' <summary>
    ''' Collects input from MXIP until it holds a SYN to ETX frame, which is ACKed and returned, or
    ''' a NAK or an EOT, or until the timeout passes or a cancel arrives. The frame test comes
    ''' first, so a frame that also contains NAK or EOT counts as OK; the timeout and cancel are
    ''' checked after each read.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function ReadEventDataIP(ByVal timeout As Integer) As Result
        objLog.LogText("Mx800Series.ReadEventDataIP", 2, 2, "Enter")
        objLog.LogText("Mx800Series.ReadEventDataIP", 2, 2, "TimeOut: " & timeout.ToString)

        Dim respData As String = String.Empty
        Dim result As New Result(False)

        Try
            With MXIP

                Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                Do

                    Try
                        respData &= .ReadExisting(True)

                        If Regex.IsMatch(respData, SYN & ".+" & ETX) Then
                            result.ResultText = respData
                            result.Result = True
                            result.ResultStatus = Result.RStatus.OK
                            .Write(ACK, IPAddress, IPPort, timeout)
                            Exit Do
                        End If

                        'NAK
                        If respData.Contains(NAK) Then
                            result.ResultText = respData
                            result.Result = False
                            result.ResultStatus = Result.RStatus.RECIEVED_NAK
                            Exit Do
                        End If

                        'EOT cancel
                        If respData.Contains(EOT) Then
                            result.ResultText = respData
                            result.Result = False
                            result.ResultStatus = Result.RStatus.RECIEVED_EOT
                            Exit Do
                        End If

                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.ReadEventDataIP", 0, 0, ex.Message)
                    End Try

                    'check for timeout
                    If timerEnd < Now Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If


                    'monitor for cancel signal
                    If _cancelMsgLoop Then
                        result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                        Exit Do
                    End If

                    'wait a little and try again
                    Thread.Sleep(1)

                Loop

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.ReadEventDataIP", 0, 0, ex.Message)
        Finally
            _cancelMsgLoop = False

        End Try

        objLog.LogText("Mx800Series.ReadEventDataIP", 2, 2, "Exit")

        Return result

    End Function

    '* Works off of inbuff. Callers must clear inbuff
    '* of any stale data prior to calling this function
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function ReadEventDataSerial(ByVal timeout As Integer) As Result

        ' Serial counterpart of ReadEventDataIP with the same order of tests; the port is opened
        ' when it is found closed.
        objLog.LogText("Mx800Series.ReadEventDataSerial", 2, 2, "Enter")
        objLog.LogText("Mx800Series.ReadEventDataSerial", 2, 2, "TimeOut: " & timeout.ToString)

        Dim respData As String = String.Empty
        Dim result As New Result(False)

        Try
            With SP

                If .IsOpen = False Then
                    .Open()
                End If


                Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                Do

                    Try

                        respData &= .ReadExisting

                        If Regex.IsMatch(respData, SYN & ".+" & ETX) Then
                            result.ResultText = respData
                            result.Result = True
                            result.ResultStatus = Result.RStatus.OK
                            .Write(ACK)
                            Exit Do
                        End If

                        'NAK
                        If respData.Contains(NAK) Then
                            result.ResultText = respData
                            result.Result = False
                            result.ResultStatus = Result.RStatus.RECIEVED_NAK
                            Exit Do
                        End If

                        'EOT cancel
                        If respData.Contains(EOT) Then
                            result.ResultText = respData
                            result.Result = False
                            result.ResultStatus = Result.RStatus.RECIEVED_EOT
                            Exit Do
                        End If

                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.ReadEventDataSerial", 0, 0, ex.Message)
                    End Try

                    'check for timeout
                    If timerEnd < Now Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If


                    'monitor for cancel signal
                    If _cancelMsgLoop Then
                        result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                        Exit Do
                    End If

                    'wait a little and try again
                    Thread.Sleep(1)

                Loop
            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.ReadEventDataSerial", 0, 0, ex.Message)

        Finally
            _cancelMsgLoop = False

        End Try

        objLog.LogText("Mx800Series.ReadEventDataSerial", 2, 2, "Exit")
        Return result

    End Function

    ''' <summary>
    ''' Writes a frame without waiting for any answer, reconnecting first when the link has dropped;
    ''' in this class it carries the bare ACKs. Result is True once the write returns without an
    ''' exception.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendMessageIP(ByVal msg As String, _
                                    ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendMessageIP", 2, 2, "Enter")

        Dim result As New Result(False)

        Try

            With MXIP

                If .IsConnected = False Then
                    objLog.LogText("Mx800Series.SendMessageIP", 2, 2, "Not connected. Attempting reconnect...")
                    Dim connected As Boolean = MXIP.IPConnect(IPAddress, IPPort)
                    If connected Then
                        objLog.LogText("Mx800Series.SendMessageIP", 2, 2, "Reconnected...")
                    Else
                        objLog.LogText("Mx800Series.SendMessageIP", 2, 2, "Unable to reconnect...")
                        Return New Result(False, Result.RStatus.GENERAL_ERROR)
                    End If
                End If

                ' Discarding before writing drops anything unread, so a stale reply cannot be
                ' taken for the next answer.
                If discardBuffer Then .DiscardInBuffer()
                .Write(msg, IPAddress, IPPort, TimeOut)
                result.Result = True

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendMessageIP", 0, 0, ex.Message)

        Finally
            objLog.LogText("Mx800Series.SendMessageIP", 2, 2, "Exit")
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Serial counterpart of SendMessageIP. Setting _disableCommEvent here means each serial ACK,
    ''' including the one SP_DataReceived sends after a swipe, turns the swipe handler off until
    ''' ActivateMSR clears the flag again.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendMessageSerial(ByVal msg As String, _
                                       ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendMessageSerial", 2, 2, "Enter")
        'disable events
        _disableCommEvent = True

        Dim result As New Result(False)

        Try
            With SP
                If .IsOpen = False Then
                    .Open()
                End If
                If discardBuffer Then .DiscardInBuffer()
                .Write(msg)
                result.Result = True
            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendMessageSerial", 0, 0, ex.Message)

        End Try

        objLog.LogText("Mx800Series.SendMessageSerial", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' Writes a frame and reads single characters until an ACK, giving OK, or a NAK, giving
    ''' RECIEVED_NAK, arrives or the timeout passes; other characters are skipped. Each ReadChar can
    ''' block for the port's 5000 ms ReadTimeout, so with a 5-second timeout the wait can last about
    ''' 10 seconds.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendSimpleMessageSerial(ByVal msg As String, _
                                             ByVal timeout As Integer, _
                                             ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendSimpleMessageSerial", 2, 2, "Enter")
        objLog.LogText("Mx800Series.SendSimpleMessageSerial", 2, 2, "TimeOut: " & timeout.ToString)
        ' Turns SP_DataReceived off, so the reply read here is not also handled as swipe data.
        _disableCommEvent = True

        Dim result As New Result(False)
        Dim abortTime As Date
        Dim byt As Integer

        Try

            With SP

                If .IsOpen = False Then
                    .Open()
                End If


                If discardBuffer Then .DiscardInBuffer()
                .Write(msg)


                abortTime = DateTime.Now.AddSeconds(timeout)
                Do

                    Try
                        byt = .ReadChar()

                        Select Case ChrW(byt)

                            Case NAK
                                result.ResultStatus = Result.RStatus.RECIEVED_NAK
                                Exit Do
                            Case ACK
                                result.ResultStatus = Result.RStatus.OK
                                result.Result = True
                                Exit Do

                        End Select


                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.SendSimpleMessageSerial", 0, 0, _
                        "Read timed out: " & SP.ReadTimeout.ToString)
                    End Try

                    If DateTime.Now > abortTime Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If

                    Thread.Sleep(1)
                Loop

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendSimpleMessageSerial", 0, 0, ex.Message)
        End Try

        objLog.LogText("Mx800Series.SendSimpleMessageSerial", 2, 2, "Exit")

        Return result

    End Function

    ''' <summary>
    ''' IP counterpart of SendSimpleMessageSerial: it reconnects when needed, writes, then polls
    ''' MXIP.ReadChar every 10 ms for an ACK or a NAK until the timeout passes.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendSimpleMessageIP(ByVal msg As String, _
                                             ByVal timeout As Integer, _
                                             ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "Enter")
        objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "TimeOut: " & timeout.ToString)

        Dim result As New Result(False)

        Try

            With MXIP

                If .IsConnected = False Then
                    objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "Not connected. Attempting reconnect...")
                    Dim connected As Boolean = MXIP.IPConnect(IPAddress, IPPort)
                    If connected Then
                        objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "Reconnected...")
                    Else
                        objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "Unable to reconnect...")
                        Return New Result(False, Result.RStatus.GENERAL_ERROR)
                    End If
                End If


                If discardBuffer Then .DiscardInBuffer()
                .Write(msg, IPAddress, IPPort, timeout)

                Dim reply As String = Nothing
                Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                Do

                    Try

                        reply = .ReadChar

                        ' An empty read is skipped and the loop waits again.
                        If Not String.IsNullOrEmpty(reply) Then

                            Select Case reply.Chars(0)

                                Case NAK
                                    result.ResultStatus = Result.RStatus.RECIEVED_NAK
                                    Exit Do
                                Case ACK
                                    result.ResultStatus = Result.RStatus.OK
                                    result.Result = True
                                    Exit Do

                            End Select

                        End If

                    Catch ex As TimeoutException  'timeout
                        objLog.LogText("Mx800Series.SendSimpleMessageIP", 0, 0, _
                        "Read timed out: " & SP.ReadTimeout.ToString)
                    End Try

                    If Date.Now > timerEnd Then
                        result.ResultStatus = Result.RStatus.TIMEOUT
                        Exit Do
                    End If

                    Thread.Sleep(10)
                Loop

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendSimpleMessageIP", 0, 0, ex.Message)
        Finally
            objLog.LogText("Mx800Series.SendSimpleMessageIP", 2, 2, "Exit")

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Sends a frame through _SendSimpleMessage with a fixed 5-second ACK wait and, once ACKed,
    ''' polls for the reply frame for timeout seconds, ACKing it when it arrives. No ACK leaves the
    ''' initial failed Result; a NAK or EOT during the reply wait, a timeout, or a cancel raised
    ''' while waiting gives the matching status.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendMessageWithReplySerial(ByVal msg As String, _
                                                    ByVal timeout As Integer, _
                                                    ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendMessageWithReplySerial", 2, 2, "Enter")
        objLog.LogText("Mx800Series.SendMessageWithReplySerial", 2, 2, "TimeOut: " & timeout.ToString)
        _disableCommEvent = True
        ' Clearing on entry means a cancel raised before this call, such as Reset's just before
        ' XCLS, does not stop this wait.
        _cancelMsgLoop = False

        Dim respData As String = String.Empty
        Dim result As New Result(False)

        Try

            With SP

                ' The discard, when asked for, happens here and the inner send is told not to
                ' discard, so a reply arriving right after the ACK stays in the buffer for the
                ' loop below.
                If discardBuffer Then .DiscardInBuffer()

                If _SendSimpleMessage.Invoke(msg, 5, False).Result = True Then

                    Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                    Do

                        Try

                            respData &= .ReadExisting

                            If Regex.IsMatch(respData, SYN & ".+" & ETX) Then
                                result.ResultText = respData
                                result.Result = True
                                result.ResultStatus = Result.RStatus.OK
                                .Write(ACK)
                                Exit Do
                            End If

                            'NAK
                            If respData.Contains(NAK) Then
                                result.ResultText = respData
                                result.Result = False
                                result.ResultStatus = Result.RStatus.RECIEVED_NAK
                                Exit Do
                            End If

                            'EOT cancel
                            If respData.Contains(EOT) Then
                                result.ResultText = respData
                                result.Result = False
                                result.ResultStatus = Result.RStatus.RECIEVED_EOT
                                Exit Do
                            End If

                        Catch ex As TimeoutException  'timeout
                            objLog.LogText("Mx800Series.SendMessageWithReplySerial", 0, 0, ex.Message)
                        End Try

                        'check for timeout
                        If timerEnd < Now Then
                            result.ResultStatus = Result.RStatus.TIMEOUT
                            Exit Do
                        End If


                        'monitor for cancel signal
                        If _cancelMsgLoop Then
                            result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                            Exit Do
                        End If

                        'wait a little and try again
                        Thread.Sleep(1)

                    Loop
                End If

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendMessageWithReplySerial", 0, 0, ex.Message)
        Finally
            _cancelMsgLoop = False

        End Try

        objLog.LogText("Mx800Series.SendMessageWithReplySerial", 2, 2, "Exit")
        Return result

    End Function

    ''' <summary>
    ''' IP counterpart of SendMessageWithReplySerial with the same two-stage wait; it reads through
    ''' MXIP.ReadExisting(True) and ACKs the reply through MXIP.Write.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function SendMessageWithReplyIP(ByVal msg As String, _
                                                  ByVal timeout As Integer, _
                                                  ByVal discardBuffer As Boolean) As Result

        objLog.LogText("Mx800Series.SendMessageWithReplyIP", 2, 2, "Enter")
        objLog.LogText("Mx800Series.SendMessageWithReplyIP", 2, 2, "TimeOut: " & timeout.ToString)

        _cancelMsgLoop = False

        Dim respData As String = String.Empty
        Dim result As New Result(False)

        Try
            With MXIP

                If discardBuffer Then .DiscardInBuffer()

                If _SendSimpleMessage.Invoke(msg, 5, False).Result = True Then

                    Dim timerEnd As System.DateTime = Now.AddSeconds(timeout)

                    Do

                        Try

                            respData &= .ReadExisting(True)

                            If Regex.IsMatch(respData, SYN & ".+" & ETX) Then
                                result.ResultText = respData
                                result.Result = True
                                result.ResultStatus = Result.RStatus.OK
                                .Write(ACK, IPAddress, IPPort, timeout)
                                Exit Do
                            End If

                            'NAK
                            If respData.Contains(NAK) Then
                                result.ResultText = respData
                                result.Result = False
                                result.ResultStatus = Result.RStatus.RECIEVED_NAK
                                Exit Do
                            End If

                            'EOT cancel
                            If respData.Contains(EOT) Then
                                result.ResultText = respData
                                result.Result = False
                                result.ResultStatus = Result.RStatus.RECIEVED_EOT
                                Exit Do
                            End If

                        Catch ex As TimeoutException  'timeout
                            objLog.LogText("Mx800Series.SendMessageWithReplyIP", 0, 0, ex.Message)
                        End Try

                        'check for timeout
                        If timerEnd < Now Then
                            result.ResultStatus = Result.RStatus.TIMEOUT
                            Exit Do
                        End If

                        'monitor for cancel signal
                        If _cancelMsgLoop Then
                            result.ResultStatus = Result.RStatus.TRANSACTION_CANCELED
                            Exit Do
                        End If

                        'wait a little and try again
                        Thread.Sleep(1)

                    Loop
                End If

            End With

        Catch ex As Exception
            objLog.LogText("Mx800Series.SendMessageWithReplyIP", 0, 0, ex.Message)

        Finally
            _cancelMsgLoop = False

        End Try

        objLog.LogText("Mx800Series.SendMessageWithReplyIP", 2, 2, "Exit")

        Return result

    End Function

#End Region

#Region "IP Connections"

    'used to receive callback from mx_ip
    Private Sub IPReceiveTrigger(ByVal bytesWaiting As Integer) Handles MXIP.ReceiveTrigger
        ' Each trigger starts its own background thread, so the callback returns at once and the
        ' reading thread does not keep the process alive.
        Dim t As New Thread(New ParameterizedThreadStart(AddressOf IP_DataReceived))
        t.IsBackground = True
        t.Start(bytesWaiting)
    End Sub

    'handles incoming data
    Private Sub IP_DataReceived(ByVal bytesWaiting As Object)

        ' Gathers input every 50 ms until it holds a SYN to ETX frame or is exactly EOT, giving up
        ' after TimeOut seconds, then ACKs, parses with ParseSwipe and dispatches on RESULT. A
        ' read exception ends collection early and a timeout keeps whatever was gathered; both
        ' cases are still ACKed and parsed.
        Dim timerEnd As Date

        objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Event fired")
        objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Data waiting: " & CType(bytesWaiting, Integer).ToString)
        Dim inString As String
        Dim ht As Hashtable
        Dim sb As New StringBuilder
        timerEnd = Now.AddSeconds(Integer.Parse(TimeOut))

        Try

            Do

                Try
                    sb.Append(MXIP.ReadExisting(True))

                Catch ex As Exception
                    objLog.LogText("Mx800Series.IP_DataReceived", 0, 0, "Exception : " & ex.Message)
                    Exit Do
                End Try

                Threading.Thread.Sleep(50)

                If Now > timerEnd Then
                    Throw New TimeoutException("IP read timeout. Timeout:" & TimeOut)
                End If

            Loop Until Regex.IsMatch(sb.ToString, SYN & ".+" & ETX) Or sb.ToString.Equals(EOT)

            objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Full data packet recieved")

        Catch ex As TimeoutException
            objLog.LogText("Mx800Series.IP_DataReceived", 0, 0, "Exception: " & ex.Message)
            sb.Append("")
        End Try

        ' The buffer is emptied after collecting, dropping anything that arrived beyond the frame.
        MXIP.DiscardInBuffer()

        inString = sb.ToString


        ht = New Hashtable

        ' The ACK is sent before parsing, and _SendMessage discards input once more before writing
        ' it.
        _SendMessage.Invoke(ACK, True)

        objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Parse swipe data")
        ht = ParseSwipe(inString)

        If ht IsNot Nothing AndAlso ht.Contains("RESULT") Then

            objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "ht(result): " & ht("RESULT"))

            'When we record bad reads, or when we enable manual rollover, we have to turn
            'the MSR back on to accept more swipes.
            DeactivateMSR(Nothing)

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If


            ' CANCEL raises SwipeCancel; MISSING_TRACKII queues another DeactivateMSR and raises
            ' SwipeError; BAD_READ re-activates, rolls over to manual entry or raises SwipeError;
            ' an OK swipe resets the pad, shows "Thank You" and raises CardSwipe with the parsed
            ' table.
            If ht("RESULT") = "CANCEL" Then

                objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Raise cancel event")
                RaiseEvent SwipeCancel()

            ElseIf ht("RESULT") = "MISSING_TRACKII" Then
                objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Missing trackII. Raise error event")
                _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)
                RaiseEvent SwipeError()

            ElseIf ht("RESULT") = "BAD_READ" Then

                ' Re-activation passes Nothing, so _SwipeAttempts keeps counting toward the limit.
                If _SwipeAttempts < _MaxSwipeAttempts Then
                    ActivateMSR(Nothing)

                ElseIf EnableManualRollOver Then
                    ' A keyed entry that succeeds is delivered through CardSwipe with ACCOUNT and
                    ' EXPDATE, like a swipe but without TRACKII.
                    Dim ret As Result = GetManualAccount(Nothing)

                    If ret.ResultStatus = Result.RStatus.OK Then
                        Reset()
                        SetDisplay("Thank You")
                        RaiseEvent CardSwipe(ret.ReturnValues)

                    ElseIf ret.ResultStatus = Result.RStatus.RECIEVED_EOT Then
                        objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Raise cancel event")
                        RaiseEvent SwipeCancel()

                    Else
                        RaiseEvent SwipeError()
                    End If

                Else
                    _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)
                    RaiseEvent SwipeError()
                End If
            Else
                objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Raise swipe event")
                Reset()
                SetDisplay("Thank You")
                RaiseEvent CardSwipe(ht)
            End If
        End If

    End Sub


#End Region
#Region "Serial"


    ''' <summary>
    ''' Serial counterpart of IP_DataReceived, running on the SerialPort event thread and skipped
    ''' entirely while _disableCommEvent is set. Unlike the IP path it starts DeactivateMSR
    ''' asynchronously and, before re-activating the reader or resetting after a good swipe, waits
    ''' for that cancel with EndInvoke so the new requests follow it.
    ''' </summary>
    Private Sub SP_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SP.DataReceived

        ' Every serial send sets this flag, so replies read by the send routines do not land here;
        ' only ActivateMSR clears it.
        If _disableCommEvent Then Return

        Dim inString As String
        Dim ht As Hashtable
        Dim sb As New StringBuilder
        Dim timerEnd As Date
        Dim asyncDeact As IAsyncResult
        timerEnd = Now.AddSeconds(Integer.Parse(TimeOut))

        Try

            Do

                Try

                    sb.Append(SP.ReadExisting)
                Catch ex As Exception
                    objLog.LogText("Mx800Series.SP_DataReceived", 0, 0, _
                                   "Exception : " & ex.Message)
                    Exit Do
                End Try


                Threading.Thread.Sleep(50)

                If Now > timerEnd Then
                    Throw New TimeoutException("Serial read timeout. Timeout:" & TimeOut)
                End If

            Loop Until Regex.IsMatch(sb.ToString, SYN & ".+" & ETX) Or sb.ToString.Equals(EOT)

            objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "Full data packet recieved")

        Catch ex As TimeoutException
            objLog.LogText("Mx800Series.SP_DataReceived", 0, 0, _
                           "Exception: " & ex.Message)
            sb.Append("")
        End Try

        ' Both buffers are emptied only while the port is open, because Discard on a closed
        ' SerialPort throws.
        If SP.IsOpen Then
            SP.DiscardInBuffer()
            SP.DiscardOutBuffer()
        End If

        inString = sb.ToString


        ht = New Hashtable

        _SendMessage.Invoke(ACK, True)

        objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "Parse swipe data")
        ht = ParseSwipe(inString)

        If ht IsNot Nothing AndAlso ht.Contains("RESULT") Then

            objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "ht(result): " & ht("RESULT"))

            ' The queued DeactivateMSR runs on a thread-pool thread while this handler goes on;
            ' its transport calls are Synchronized, so they take turns with the calls made here.
            asyncDeact = _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)

            If bgTimer.IsBusy Then
                objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "CancelAsync")
                bgTimer.CancelAsync()
            End If

            If ht("RESULT") = "CANCEL" Then

                objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "Raise cancel event")
                RaiseEvent SwipeCancel()

            ElseIf ht("RESULT") = "MISSING_TRACKII" Then
                objLog.LogText("Mx800Series.IP_DataReceived", 2, 2, "Missing trackII. Raise error event")
                _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)
                RaiseEvent SwipeError()

            ElseIf ht("RESULT") = "BAD_READ" Then

                ' Waits for the cancel started above to finish before ActivateMSR sends the swipe
                ' form and Q13.
                _deactivateMSRDelegate.EndInvoke(asyncDeact)

                If _SwipeAttempts < _MaxSwipeAttempts Then
                    ActivateMSR(Nothing)

                ElseIf EnableManualRollOver Then
                    Dim ret As Result = GetManualAccount(Nothing)

                    If ret.ResultStatus = Result.RStatus.OK Then
                        Reset()
                        SetDisplay("Thank You")
                        RaiseEvent CardSwipe(ret.ReturnValues)

                    ElseIf ret.ResultStatus = Result.RStatus.RECIEVED_EOT Then
                        objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "Raise cancel event")
                        RaiseEvent SwipeCancel()

                    Else
                        RaiseEvent SwipeError()
                    End If

                Else
                    _deactivateMSRDelegate.BeginInvoke(Nothing, Nothing, Nothing)
                    RaiseEvent SwipeError()
                End If

            Else
                objLog.LogText("Mx800Series.SP_DataReceived", 2, 2, "Raise swipe event")

                _deactivateMSRDelegate.EndInvoke(asyncDeact)
                Reset()
                SetDisplay("Thank You")
                RaiseEvent CardSwipe(ht)

            End If
        End If

    End Sub

#End Region
#Region "Background Worker methods"

    ''' <summary>
    ''' Sleeps in 100 ms steps until the argument's number of seconds has passed, checking for
    ''' cancellation at each step. A cancel seen before the method returns marks the run as
    ''' cancelled, so the completion handler raises no SwipeTimout.
    ''' </summary>
    Private Sub bgTimer_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgTimer.DoWork

        objLog.LogText("Mx800Series.bgTimer_DoWork", 2, 2, "Enter")

        Try
            Dim timeout As Integer
            Dim timerEnd As System.DateTime
            If e.Argument Is Nothing OrElse CType(e.Argument, Integer) <= 0 Then
                objLog.LogText("Mx800Series.bgTimer_DoWork", 2, 2, "Invalid argument")
                bgTimer.CancelAsync()
                Exit Sub
            End If

            timeout = CType(e.Argument, Integer)
            timerEnd = Now.AddSeconds(timeout)
            objLog.LogText("Mx800Series.bgTimer_DoWork", 2, 2, "Timeout: " & timeout)


            Do Until Now >= timerEnd

                If bgTimer.CancellationPending Then
                    objLog.LogText("Mx800Series.bgTimer_DoWork", 2, 2, "Cancelled")
                    e.Cancel = True
                    Exit Do
                End If

                Thread.Sleep(100)
            Loop
            ' Catches a cancel that arrived during the last sleep, after the loop had already
            ' reached the deadline.
            If bgTimer.CancellationPending Then e.Cancel = True

        Catch ex As Exception
            objLog.LogText("Mx800Series.bgTimer_DoWork", 0, 0, ex.Message)
        Finally
            objLog.LogText("Mx800Series.bgTimer_DoWork", 2, 2, "Exit")
        End Try

    End Sub

    ''' <summary>
    ''' A run that ended without cancellation means the swipe timeout elapsed: the reader is
    ''' switched off synchronously, and then SwipeTimout is raised.
    ''' </summary>
    Private Sub bgTimer_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgTimer.RunWorkerCompleted
        objLog.LogText("Mx800Series.bgTimer_RunWorkerCompleted", 2, 2, "Enter")

        Try

            If e.Cancelled Then
                objLog.LogText("Mx800Series.bgTimer_RunWorkerCompleted", 2, 2, "Worker canceled")
                Exit Sub
            End If

            objLog.LogText("Mx800Series.bgTimer_RunWorkerCompleted", 2, 2, "Raise SwipeTimeout event")
            DeactivateMSR(Nothing)
            RaiseEvent SwipeTimout()

        Catch ex As Exception
            objLog.LogText("Mx800Series.bgTimer_RunWorkerCompleted", 0, 0, ex.Message)
        Finally
            objLog.LogText("Mx800Series.bgTimer_RunWorkerCompleted", 2, 2, "Exit")
        End Try

    End Sub

#End Region

#Region "UI device Invocation methods"

    ''' <summary>
    ''' Runs the three-step form sequence: XIFM with the form name, the XSPV properties through
    ''' SetFormParams, then XSFM, each reply checked for an FS and 1 after the command name. On a
    ''' reply without that status only Result is cleared while ResultStatus keeps the transport's
    ''' OK, so callers that test ResultStatus rather than Result, such as ActivateMSR and
    ''' RequestManualCard, still see OK.
    ''' </summary>
    Private Function ShowForm(ByVal formName As String, ByVal paramList As IList(Of FormParam)) As Result

        objLog.LogText("Mx800Series.ShowForm", 2, 2, "Enter")

        Dim result As New Result(False)
        Dim attempts As Integer = 2

        Try

            Dim reqData As String = Nothing
            Dim msg As String = Nothing

            reqData = SYN & "XIFM" & FS & formName & ETX
            msg = AddLRC(reqData)

            objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempting form init request (" & formName & ")...")
            ' The XIFM and XSFM loops share attempts: if XIFM needed a retry, XSFM gets a single
            ' try, and if XIFM failed twice, XSFM is never reached because result is False.
            While attempts > 0
                objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempts Remaining:" & attempts.ToString)
                result = _SendMessageWithReply.Invoke(msg, 5, True)
                objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempt result: " & result.Result)
                If result.Result Then
                    Exit While
                End If
                attempts -= 1
            End While

            'param 1 indicates screen already displaying or new screen received and displayed
            If result.Result Then

                Dim pattern As String
                pattern = "XIFM[\x1C]1"

                Dim resp As String = result.ResultText
                If Regex.IsMatch(resp, pattern) Then
                    objLog.LogText("Mx800Series.ShowForm", 2, 2, "Form Initialized...")

                    objLog.LogText("Mx800Series.ShowForm", 2, 2, "Setting form params...")
                    result = SetFormParams(paramList)
                    If result.Result Then

                        reqData = SYN + "XSFM" + ETX
                        msg = AddLRC(reqData)

                        objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempting form show request (" & formName & ")...")
                        While attempts > 0
                            objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempts Remaining:" & attempts.ToString)
                            result = _SendMessageWithReply.Invoke(msg, 5, True)
                            objLog.LogText("Mx800Series.ShowForm", 2, 2, "Attempt result: " & result.Result)
                            If result.Result Then
                                Exit While
                            End If
                            attempts -= 1
                        End While


                        If result.Result Then

                            resp = result.ResultText
                            pattern = "XSFM[\x1C]1"

                            If Regex.IsMatch(resp, pattern) Then
                                objLog.LogText("Mx800Series.ShowForm", 2, 2, "Form shown...")
                            Else
                                objLog.LogText("Mx800Series.ShowForm", 2, 2, "Unable to show form: " & result.ResultText)
                                result.Result = False
                            End If
                        End If


                    Else
                        objLog.LogText("Mx800Series.ShowForm", 2, 2, "Unable to set form params: " & result.ResultText)
                        result.Result = False
                    End If
                Else
                    objLog.LogText("Mx800Series.ShowForm", 2, 2, "Unable to init form: " & result.ResultText)
                    result.Result = False
                End If

            End If

        Catch ex As Exception
            objLog.LogText("Mx800Series.ShowForm", 0, 0, ex.Message)

            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = ex.Message
        End Try


        objLog.LogText("Mx800Series.ShowForm", 2, 2, "Exit")


        Return result


    End Function

#End Region


#Region "->Constructor"

    ''' <summary>
    ''' Fills _formNames with the same nine logical keys in every branch, mapping each to that
    ''' model's device form name; the last branch covers any model other than the two tested above.
    ''' </summary>
    Public Sub New(ByVal model As PinPad.DeviceType)

        _deviceModel = model
        'MX870
        If _deviceModel = PinPad.DeviceType.ppdVerifone_MX870 Then
            _formNames.Add("SWIPE", "SWIPE")
            _formNames.Add("MANUAL_CARD", "CARD_ENT")
            _formNames.Add("MANUAL_EXP", "EXP_ENT")
            _formNames.Add("YES_NO", "RETR_YN")
            _formNames.Add("TXT_DISPLAY", "DISPLAY")
            _formNames.Add("RET_DATA", "RETR_N")
            _formNames.Add("PAY_TYPE", "PMT_TYPE")
            _formNames.Add("PRE_CASHBACK", "CASH_870")
            _formNames.Add("SIGNATURE", "SIGCAP")

        ElseIf _deviceModel = PinPad.DeviceType.ppdVerifone_MX860 Then

            _formNames.Add("SWIPE", "SWIPE860")
            _formNames.Add("MANUAL_CARD", "CARD860")
            _formNames.Add("MANUAL_EXP", "EXP860")
            _formNames.Add("YES_NO", "RYN860")
            _formNames.Add("TXT_DISPLAY", "DISP860")
            _formNames.Add("RET_DATA", "RETN860")
            _formNames.Add("PAY_TYPE", "PTYPE860")
            _formNames.Add("PRE_CASHBACK", "CASH_870")
            _formNames.Add("SIGNATURE", "SIG860")

        Else
            _formNames.Add("SWIPE", "SWIPE")
            _formNames.Add("MANUAL_CARD", "CARD_830")
            _formNames.Add("MANUAL_EXP", "EXP_830")
            _formNames.Add("YES_NO", "RYN_830")
            _formNames.Add("TXT_DISPLAY", "DISPLAY")
            _formNames.Add("RET_DATA", "RETR830")
            _formNames.Add("PAY_TYPE", "PTYPE830")
            _formNames.Add("PRE_CASHBACK", "CASH_830")
            _formNames.Add("SIGNATURE", "SIGCAP")
        End If

    End Sub

#End Region

End Class
End Namespace
