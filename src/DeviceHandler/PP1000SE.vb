Imports System.IO.Ports
Imports System.Text.RegularExpressions

Namespace SIM.DeviceHandler
Friend Class PP1000SE
    Inherits DeviceHandlerBase
    Implements DeviceHandler.IPINSupport
    Implements DeviceHandler.IDisplaySupport
    Implements DeviceHandler.IDataInputSupport


#Region "Variables"
    ''' <summary>
    ''' Single serial port shared by every exchange in the class. It is configured by Initialize and
    ''' opened by SendSimpleMessage. Cancel, Reset, GetPin, SetDisplay and the manual-entry methods
    ''' check IsOpen first; on a closed port they only log "Port closed." and return a failed
    ''' result. WithEvents lets SP_DataReceived attach to its DataReceived event.
    ''' </summary>
    Dim WithEvents SP As New SerialPort
#End Region

#Region "Send Message overloads "

    ''' <summary>
    ''' Pulls the payload out of a data-entry reply frame: STX, a Z51 or Z43 code, one or more
    ''' characters up to the first ETX, then ETX, with surrounding spaces trimmed. For STX "Z51" "
    ''' 1234 " ETX the result is "1234". When nothing matches the result is Nothing. Callers treat a
    ''' payload of "?" as a timeout.
    ''' </summary>
    Private Function ParseDataRequest(ByVal msg As String) As String
        objLog.LogText("PP1000SE.ParseDataRequest", 2, 2, "Enter")
        Dim retVal As String = Nothing
        Try
            Dim re As String = "\x02(?:Z51|Z43)(?<data>[^\x03]+)\x03"
            If Regex.IsMatch(msg, re) Then
                retVal = Regex.Match(msg, re).Groups("data").Value.Trim
            End If

        Catch exc As Exception
            ' Failures here and in the other device methods are reported through the shared
            ' g_ErrorCode and g_ErrorDesc pair, set to code 20, as well as through the log.
            objLog.LogText("PP1000SE.ParseDataRequest", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.ParseDataRequest", 2, 2, "Exit")
        Return retVal
    End Function
#End Region

#Region "Data Input Modes"

    ''' <summary>
    ''' Shows the PROMPT text, then asks the device for a keyed entry and waits for the reply frame,
    ''' with the ECHO argument choosing the echo digit of the request. The request goes out only
    ''' after SetDisplay succeeds, so a closed port or an unacknowledged prompt returns that display
    ''' result unchanged. On success ResultText holds the trimmed entry; a "?" payload turns the
    ''' result into a failed TIMEOUT.
    ''' </summary>
    Private Function GetManualData(ByVal argList As Hashtable) As Result
        objLog.LogText("PP1000SE.GetManualData", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 1

        'get prompt
        Dim prompt As String = Nothing
        ' A missing PROMPT is replaced by a placeholder text rather than rejected, so the device
        ' still gets a prompt before the entry request.
        If argList.Item("PROMPT") Is Nothing Then
            prompt = "Missing Prompt"
        Else
            prompt = argList.Item("PROMPT")
        End If
        retVal = SetDisplay(prompt)
        If retVal.Result Then
            Try
                With SP
                    If .IsOpen Then
                        'send entry request
                        Dim msg As String = Nothing
                        Dim ltimeOut As String = "0"
                        Dim echo As String = String.Empty
                        ' Maps the ECHO argument to the single digit sent after Z50: "NONE" gives
                        ' 2, "MASK" gives 0, and any other value, including no ECHO entry at all,
                        ' gives 1.
                        Select Case argList.Item("ECHO")

                            Case "NONE"
                                echo = "2"
                            Case "MASK"
                                echo = "0"
                            Case Else
                                echo = "1"

                        End Select

                        'timeout
                        ltimeOut = CStr(Int32.Parse(TimeOut) \ 1000)

                        ' TimeOut holds milliseconds, while the request carries whole seconds in
                        ' three digits: "30000" becomes 30 and is sent as "030", so the frame is
                        ' STX "Z50" echo "030" ETX. Values under 1000 become "000", and 1000
                        ' seconds or more give four digits because PadLeft never truncates. A
                        ' non-numeric TimeOut makes Int32.Parse throw, which the catch below
                        ' records.
                        msg = String.Concat(STX, "Z50", echo, (ltimeOut).PadLeft(3, "0"), ETX)
                        ' AddLRC completes the outgoing frame after ETX, following the STX ... ETX
                        ' LRC layout noted in SetDisplay.
                        msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                        ' With attempts starting at 1 the body runs once: a failed send decrements
                        ' it to 0 and ends the loop, and a successful reply leaves through Exit
                        ' While.
                        While attempts > 0
                            objLog.LogText("PP1000SE.GetManualData", 2, 2, "Attempts Remaining:" & attempts.ToString)
                            ' The wait for the keyed reply uses the full TimeOut in milliseconds,
                            ' the same period the request gave the device in seconds.
                            retVal = SendMessageWithReply(msg, CInt(TimeOut), True)
                            objLog.LogText("PP1000SE.GetManualData", 2, 2, "Attempt result: " & retVal.Result)
                            If retVal.Result Then

                                'get response
                                Dim dataReq As String = ParseDataRequest(retVal.ResultText)
                                ' A "?" payload is reported as TIMEOUT with Result False, so
                                ' callers such as ConfirmAmount and GetCashBack send Cancel. Any
                                ' other payload replaces the raw frame in ResultText, including
                                ' Nothing when the frame did not match.
                                If dataReq = "?" Then
                                    retVal.ResultStatus = Result.RStatus.TIMEOUT
                                    retVal.Result = False
                                    Exit While
                                Else
                                    retVal.ResultText = dataReq
                                End If

                                Exit While
                            End If

                            'decrement
                            attempts -= 1
                        End While
                    Else
                        objLog.LogText("PP1000SE.GetManualData", 0, 0, "Port closed.")
                    End If
                End With
            Catch exc As Exception
                objLog.LogText("PP1000SE.GetManualData", 0, 0, exc.Message)
                g_ErrorCode = 20
                g_ErrorDesc = exc.Message
            End Try
        End If
        objLog.LogText("PP1000SE.GetManualData", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Follows the same flow as GetManualData but sends a Z42 request. That request carries only
    ''' the three-digit timeout and no echo digit, so the ECHO argument is not read here.
    ''' ConfirmAmount and GetCashBack use it for their first question and test the returned payload
    ''' for "#".
    ''' </summary>
    Private Function GetManualDataChar(ByVal argList As Hashtable) As Result
        objLog.LogText("PP1000SE.GetManualData", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 1

        'get prompt
        Dim prompt As String = Nothing
        If argList.Item("PROMPT") Is Nothing Then
            prompt = "Missing Prompt"
        Else
            prompt = argList.Item("PROMPT")
        End If
        retVal = SetDisplay(prompt)
        If retVal.Result Then
            Try
                With SP
                    If .IsOpen Then
                        'send entry request
                        Dim msg As String = Nothing
                        Dim ltimeOut As String = "0"

                        'timeout
                        ltimeOut = CStr(Int32.Parse(TimeOut) \ 1000)

                        ' The frame is STX "Z42", the seconds value derived from TimeOut (for
                        ' example "030" for 30000 ms), then ETX.
                        msg = String.Concat(STX, "Z42", (ltimeOut).PadLeft(3, "0"), ETX)
                        msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                        While attempts > 0
                            objLog.LogText("PP1000SE.GetManualData", 2, 2, "Attempts Remaining:" & attempts.ToString)
                            retVal = SendMessageWithReply(msg, CInt(TimeOut), True)
                            objLog.LogText("PP1000SE.GetManualData", 2, 2, "Attempt result: " & retVal.Result)
                            If retVal.Result Then

                                'get response
                                Dim dataReq As String = ParseDataRequest(retVal.ResultText)
                                ' As in GetManualData, a "?" payload becomes a failed TIMEOUT
                                ' result, which ConfirmAmount and GetCashBack answer with Cancel.
                                If dataReq = "?" Then
                                    retVal.ResultStatus = Result.RStatus.TIMEOUT
                                    retVal.Result = False
                                    Exit While
                                Else
                                    retVal.ResultText = dataReq
                                End If

                                Exit While
                            End If

                            'decrement
                            attempts -= 1
                        End While
                    Else
                        objLog.LogText("PP1000SE.GetManualData", 0, 0, "Port closed.")
                    End If
                End With
            Catch exc As Exception
                objLog.LogText("PP1000SE.GetManualData", 0, 0, exc.Message)
                g_ErrorCode = 20
                g_ErrorDesc = exc.Message
            End Try
        End If
        objLog.LogText("PP1000SE.GetManualData", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' These data-input members throw NotImplementedException instead of returning a failed Result,
    ''' so a caller reaching them through IDataInputSupport gets an exception. ConfirmAmount and
    ''' GetCashBack are the IDataInputSupport members that do work in this class.
    ''' </summary>
    Friend Function GetSignature(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetSignature
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    Friend Function GetAccountType(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetAccountType
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    Friend Function GetCVV(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetCVV
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    Friend Function GetZIP(ByVal Arglist As Hashtable) As Result Implements IDataInputSupport.GetZIP
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    Friend Function GetManualExpDate(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetManualExpDate
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    Friend Function GetManualAccount(ByVal argList As Hashtable) As Result Implements IDataInputSupport.GetManualAccount
        Throw New NotImplementedException("Method not supported by child class.")
    End Function
    ''' <summary>
    ''' Asks for confirmation of an amount and returns True only when the device payload is exactly
    ''' "#". Every other outcome, including timeout, NAK or a different key, yields a fresh
    ''' Result(False), so callers see neither the status nor the entry text.
    ''' </summary>
    Friend Function ConfirmAmount(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.ConfirmAmount
        objLog.LogText("PP1000SE.ConfirmAmount", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Try
            'init args
            If argList Is Nothing Then
                ' A null list is replaced locally so the defaults below can apply. A non-null list
                ' is changed in place, so the caller's PROMPT entry is rewritten.
                objLog.LogText("PP1000SE.ConfirmAmount", 2, 2, "Received null argument list, creating one")
                argList = New Hashtable
            End If

            If argList.Item("PROMPT") Is Nothing Then
                objLog.LogText("PP1000SE.ConfirmAmount", 2, 2, "Received null data request prompt, creating default")
                argList.Item("PROMPT") = "AMOUMT OK?"
            End If

            ' With AMOUNT present, the amount is appended after a space: PROMPT "TOTAL" and AMOUNT
            ' "12.50" display as "TOTAL 12.50". Calling again with the same list appends the
            ' amount a second time, because PROMPT was overwritten.
            If argList.Item("AMOUNT") IsNot Nothing Then
                objLog.LogText("PP1000SE.ConfirmAmount", 2, 2, "Confirmation amount present")
                argList.Item("PROMPT") = argList.Item("PROMPT") & " " & argList.Item("AMOUNT")
            End If

        Catch exc As Exception
            objLog.LogText("PP1000SE.ConfirmAmount", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        ' This call runs outside the Try, so an exception while preparing arguments is logged but
        ' the prompt is still sent with whatever the list holds.
        retVal = GetManualDataChar(argList)

        ' Clearing ResultText on any non-OK status keeps the "#" test below from accepting text
        ' from a failed reply. A timed-out entry also sends Cancel to the device.
        If retVal.ResultStatus <> Result.RStatus.OK Then
            retVal.ResultText = String.Empty
            If retVal.ResultStatus = Result.RStatus.TIMEOUT Then
                Cancel()
            End If
        End If
        If retVal.ResultText = "#" Then
            retVal = New Result(True)
        Else
            retVal = New Result(False)
        End If
        objLog.LogText("PP1000SE.ConfirmAmount", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Asks whether cash back is wanted. On a "#" answer it collects an amount, repeating while the
    ''' amount exceeds MAXCASHBACK. The entered amount stays in ResultText only when the final
    ''' status is OK; other paths empty it, and timeouts send Cancel.
    ''' </summary>
    Friend Function GetCashBack(ByVal argList As System.Collections.Hashtable) As Result Implements IDataInputSupport.GetCashBack
        objLog.LogText("PP1000SE.GetCashBack", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Try
            'init args
            If argList Is Nothing Then
                objLog.LogText("PP1000SE.GetCashBack", 2, 2, "Received null argument list, creating one")
                argList = New Hashtable
            End If

            If argList.Item("PROMPT") Is Nothing Then
                objLog.LogText("PP1000SE.GetCashBack", 2, 2, "Received null data request prompt, creating default")
                argList.Item("PROMPT") = "REQUEST CASH BACK?"
            End If

            argList.Item("ECHO") = "NONE"

        Catch exc As Exception
            objLog.LogText("PP1000SE.GetCashBack", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        ' The question goes out through GetManualDataChar, and its status and payload decide the
        ' branch below. "#" is the only answer that leads to the amount prompt.
        retVal = GetManualDataChar(argList)

        ' An EOT reply and any status other than TIMEOUT or OK only empty the text. TIMEOUT also
        ' cancels the device entry.
        If retVal.ResultStatus = Result.RStatus.RECIEVED_EOT Then
            retVal.ResultText = String.Empty
        ElseIf retVal.ResultStatus = Result.RStatus.TIMEOUT Then
            Cancel()
            retVal.ResultText = String.Empty
        ElseIf retVal.ResultStatus = Result.RStatus.OK Then
            If retVal.ResultText = "#" Then
                ' Repeats the amount entry until a value no larger than MAXCASHBACK is keyed. Both
                ' sides go through Val: "2500" against a limit of "2000" compares 2500 > 2000,
                ' shows OVER ALLOWED AMT for 3000 ms and prompts again, while "1500" ends the loop
                ' with that result.
                While (True)
                    Try
                        argList.Item("PROMPT") = "ENTER AMOUNT"
                        ' Clearing ECHO sends GetManualData into its default case, so it uses echo
                        ' digit 1.
                        argList.Item("ECHO") = Nothing
                    Catch exc As Exception
                        objLog.LogText("PP1000SE.GetCashBack", 0, 0, exc.Message)
                        g_ErrorCode = 20
                        g_ErrorDesc = exc.Message
                    End Try
                    retVal = GetManualData(argList)
                    If Val(retVal.ResultText) > Val(argList("MAXCASHBACK")) Then
                        retVal = New Result(False)
                        SetDisplay("OVER ALLOWED AMT")
                        Threading.Thread.Sleep(3000)
                    Else
                        Exit While
                    End If
                End While
            Else
                retVal.ResultText = String.Empty
            End If
        Else
            retVal.ResultText = String.Empty

        End If
        ' Final pass: a non-OK status from the last step empties ResultText, and a TIMEOUT from
        ' the amount entry sends Cancel here.
        If retVal.ResultStatus <> Result.RStatus.OK Then
            retVal.ResultText = String.Empty
            If retVal.ResultStatus = Result.RStatus.TIMEOUT Then
                Cancel()
            End If
        End If

        objLog.LogText("PP1000SE.GetCashBack", 2, 2, "Exit")
        Return retVal
    End Function
#End Region

#Region " Base Class Methods "
    ''' <summary>
    ''' Closes the port and applies SerialBaud, SerialPort, SerialDataBits and SerialParity with one
    ''' stop bit, then sends STX "11" ETX. SendSimpleMessage opens the port on the first attempt, so
    ''' this call has to come before the methods that check IsOpen. Up to two attempts are made,
    ''' each waiting up to 5 seconds for ACK or NAK.
    ''' </summary>
    Friend Overrides Function Initialize() As Result
        objLog.LogText("PP1000SE.Initialize", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 2
        Try
            With SP
                ' Closing first is needed because SerialPort rejects a PortName change while the
                ' port is open.
                If .IsOpen Then .Close()
                .BaudRate = SerialBaud
                .PortName = SerialPort
                .DataBits = SerialDataBits
                ' ReadTimeout bounds each blocking ReadChar in SendSimpleMessage to 5000 ms. The
                ' deadline there is checked only after a read returns or times out.
                .ReadTimeout = 5000
                .StopBits = StopBits.One
                ' Only "E", "O" and "N" are handled; any other value keeps the port's current
                ' Parity setting.
                Select Case SerialParity
                    Case "E"
                        .Parity = Parity.Even
                    Case "O"
                        .Parity = Parity.Odd
                    Case "N"
                        .Parity = Parity.None
                End Select
                'send entry reques
                Dim msg As String = Nothing
                msg = String.Concat(STX, "11", ETX)
                msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                While attempts > 0
                    objLog.LogText("PP1000SE.Initialize", 2, 2, "Attempts Remaining:" & attempts.ToString)
                    retVal = SendSimpleMessage(msg, 5, True)
                    objLog.LogText("PP1000SE.Initialize", 2, 2, "Attempt result: " & retVal.Result)
                    If retVal.Result Then
                        Exit While

                    End If

                    'decrement
                    attempts -= 1
                End While
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.Initialize", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.Initialize", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Sends STX "72" ETX up to twice, stopping at the first ACK. ConfirmAmount and GetCashBack
    ''' call it after a timed-out entry.
    ''' </summary>
    Private Function Cancel() As Result
        objLog.LogText("PP1000SE.Cancel", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 2
        Try
            With SP
                If .IsOpen Then
                    'send entry request
                    Dim msg As String = Nothing
                    msg = String.Concat(STX, "72", ETX)
                    msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                    While attempts > 0
                        objLog.LogText("PP1000SE.Cancel", 2, 2, "Attempts Remaining:" & attempts.ToString)
                        retVal = SendSimpleMessage(msg, 5, True)
                        objLog.LogText("PP1000SE.Cancel", 2, 2, "Attempt result: " & retVal.Result)
                        If retVal.Result Then
                            Exit While

                        End If

                        'decrement
                        attempts -= 1
                    End While
                Else
                    objLog.LogText("PP1000SE.Cancel", 0, 0, "Port closed.")
                End If
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.Cancel", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.Cancel", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Sends STX "Q2" ETX with the same two-attempt ACK loop as Cancel. Unlike Initialize it
    ''' neither reconfigures nor opens the port, so on a closed port it only logs and returns
    ''' failure.
    ''' </summary>
    Friend Overrides Function Reset() As Result
        objLog.LogText("PP1000SE.Reset", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 2
        Try
            With SP
                If .IsOpen Then
                    'send entry reques
                    Dim msg As String = Nothing
                    msg = String.Concat(STX, "Q2", ETX)
                    msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                    While attempts > 0
                        objLog.LogText("PP1000SE.Reset", 2, 2, "Attempts Remaining:" & attempts.ToString)
                        retVal = SendSimpleMessage(msg, 5, True)
                        objLog.LogText("PP1000SE.Reset", 2, 2, "Attempt result: " & retVal.Result)
                        If retVal.Result Then
                            Exit While
                        End If

                        'decrement
                        attempts -= 1
                    End While
                Else
                    objLog.LogText("PP1000SE.Reset", 0, 0, "Port closed.")
                End If
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.Reset", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.Reset", 2, 2, "Exit")
        Return retVal
    End Function
#End Region


#Region "IPin Functions"
    ''' <summary>
    ''' Requests PIN entry by sending STX "70", the ACCOUNT value, FS, "D", the AMOUNT value and
    ''' ETX, then waits up to TimeOut milliseconds for the reply frame. The raw frame is returned in
    ''' ResultText. ParsePin is the member that extracts KSN and PIN from a reply beginning with
    ''' "710".
    ''' </summary>
    Friend Function GetPin(ByVal argList As System.Collections.Hashtable) As Result Implements IPINSupport.GetPin
        objLog.LogText("PP1000SE.GetPin", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 1
        'get pin

        Try
            With SP
                If .IsOpen Then
                    Dim account As String = Nothing
                    Dim amount As String = Nothing
                    If argList.ContainsKey("ACCOUNT") Then account = argList.Item("ACCOUNT")
                    If argList.ContainsKey("AMOUNT") Then amount = argList.Item("AMOUNT")

                    ' A missing account or amount raises an exception that the catch in this same
                    ' method turns into error 20 and a failed result, and nothing is sent. A null
                    ' argList ends the same way through the ContainsKey call.
                    If String.IsNullOrEmpty(account) Or String.IsNullOrEmpty(amount) Then
                        Dim failMsg As String = "Account or amount data missing."
                        objLog.LogText("PP1000SE.GetPin", 0, 0, failMsg)
                        Throw New Exception(failMsg)
                    End If

                    'send entry reques
                    Dim msg As String = Nothing

                    ' Example: ACCOUNT "12345" and AMOUNT "10.00" give STX "7012345" FS "D10.00"
                    ' ETX before AddLRC.
                    msg = String.Concat(STX, "70", account, FS, "D", amount, ETX)
                    msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                    ' Only one attempt is made, as in GetManualData, so a NAK, EOT or timeout is
                    ' returned as the final result.
                    While attempts > 0
                        objLog.LogText("PP1000SE.GetPin", 2, 2, "Attempts Remaining:" & attempts.ToString)
                        retVal = SendMessageWithReply(msg, CInt(TimeOut), True)
                        objLog.LogText("PP1000SE.GetPin", 2, 2, "Attempt result: " & retVal.Result)
                        If retVal.Result Then
                            Exit While
                        End If

                        'decrement
                        attempts -= 1
                    End While
                Else
                    objLog.LogText("PP1000SE.GetPin", 0, 0, "Port closed.")
                End If
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.GetPin", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.GetPin", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Matches STX "710", a KSN group of 10 to 20 word characters, a 16-character PIN group and
    ''' ETX, and returns the two groups as KSN and PIN in ReturnValues. The KSN group is greedy and
    ''' the PIN group is fixed at 16, so a 30-character body splits into 14 and 16 and a
    ''' 36-character body into 20 and 16. Bodies shorter than 26 or longer than 36 characters do not
    ''' match and leave Result False.
    ''' </summary>
    Friend Function ParsePin(ByVal msg As String) As Result Implements IPINSupport.ParsePin
        objLog.LogText("PP1000SE.ParsePin", 2, 2, "Enter")
        Dim retArgs As New Hashtable
        Dim retVal As New Result(False)

        Try
            Dim re As String = "\x02710(?<pindata>(?<ksn>[\w\d]{10,20})(?<pin>[\w\d]{16}))\x03"
            Dim matches As Match = Regex.Match(msg, re)
            ' Groups.Count includes the whole match plus the pindata, ksn and pin groups, so a
            ' successful match passes this check.
            If Not matches Is Nothing AndAlso matches.Success AndAlso matches.Groups.Count >= 3 Then
                retArgs.Add("KSN", matches.Groups("ksn").Value)
                retArgs.Add("PIN", matches.Groups("pin").Value)
                retVal.Result = True
                retVal.ReturnValues = retArgs
            End If

        Catch exc As Exception
            objLog.LogText("PP1000SE.ParsePin", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.ParsePin", 2, 2, "Exit")
        Return retVal
    End Function

#End Region

#Region "IDisplay Methods"
    ''' <summary>
    ''' Shows displayString on the device with the Z2 command, sending the text as given. Up to two
    ''' attempts are made, each waiting 5 seconds for ACK. GetManualData, GetManualDataChar and the
    ''' cash-back limit message all go through it.
    ''' </summary>
    Friend Function SetDisplay(ByVal displayString As String) As Result Implements IDisplaySupport.SetDisplay
        objLog.LogText("PP1000SE.SetDisplay", 2, 2, "Enter")
        Dim retVal As New Result(False)
        Dim attempts As Integer = 2
        Try
            With SP
                If .IsOpen Then
                    'send entry request
                    Dim msg As String = Nothing

                    'to set a prompt at the pp1000se then: STX Z2 SUB prompt text(1-60 ASCII characters) ETX LRC
                    'to clear prompts at the pp1000se then: STX Z2 SUB ETX LRC
                    msg = STX & "Z2" & [SUB] & displayString & ETX
                    msg = BELTERIX.Utils.StringUtils.AddLRC(msg)

                    ' Stops at the first ACK. A NAK or timeout on both attempts returns the last
                    ' failed result.
                    While attempts > 0
                        objLog.LogText("PP1000SE.SetDisplay", 2, 2, "Attempts Remaining:" & attempts.ToString)
                        retVal = SendSimpleMessage(msg, 5, True)
                        objLog.LogText("PP1000SE.SetDisplay", 2, 2, "Attempt result: " & retVal.Result.ToString)
                        If retVal.Result Then
                            Exit While
                        End If
                        'decrement
                        attempts -= 1
                    End While
                Else
                    objLog.LogText("PP1000SE.SetDisplay", 0, 0, "Port closed.")
                End If
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.SetDisplay", 0, 0, exc.Message)
            g_ErrorCode = 20
            g_ErrorDesc = exc.Message
        End Try
        objLog.LogText("PP1000SE.SetDisplay", 2, 2, "Exit")
        Return retVal
    End Function
#End Region

#Region "Communications Functions"
    ''' <summary>
    ''' Writes a frame, then reads one character at a time until an ACK or NAK arrives or timeout
    ''' seconds pass; other bytes are skipped. It opens the port if needed and sets
    ''' _disableCommEvent before the exchange. Exceptions are only logged: the caller gets a failed
    ''' result, and g_ErrorCode is left unchanged.
    ''' </summary>
    Private Function SendSimpleMessage(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result
        objLog.LogText("PP1000SE.SendSimpleMessage", 2, 2, "Enter")
        objLog.LogText("PP1000SE.SendSimpleMessage", 2, 2, "TimeOut: " & timeout.ToString)
        _disableCommEvent = True
        Dim retVal As New Result(False)
        Try
            With SP
                If Not .IsOpen Then .Open()
                ' Discarding first keeps a stale ACK or NAK from an earlier exchange from being
                ' taken as the answer to this frame.
                If discardBuffer Then
                    .DiscardInBuffer()
                End If

                .Write(msg)

                ' timeout is in seconds here, unlike SendMessageWithReply, where it is in
                ' milliseconds; the callers in this class pass 5.
                Dim endTime As Date = Now.AddSeconds(timeout)
                While (True)
                    Try
                        ' A TimeoutException from ReadChar is logged and the loop moves on to the
                        ' deadline check, so a silent device ends in TIMEOUT rather than an
                        ' exception.
                        Dim val As Integer = .ReadChar()
                        Select Case ChrW(val)

                            Case NAK
                                retVal.ResultStatus = Result.RStatus.RECIEVED_NAK
                                Exit While
                            Case ACK
                                retVal.ResultStatus = Result.RStatus.OK
                                retVal.Result = True
                                Exit While
                        End Select

                    Catch exc As TimeoutException
                        objLog.LogText("PP1000SE.SendSimpleMessage", 0, 0, exc.Message)
                    End Try
                    If endTime < Now Then
                        'timeout
                        retVal.ResultStatus = Result.RStatus.TIMEOUT
                        Exit While
                    End If
                    Threading.Thread.Sleep(1)
                End While
            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.SendSimpleMessage", 0, 0, exc.Message)
        End Try
        objLog.LogText("PP1000SE.SendSimpleMessage", 2, 2, "Exit")
        Return retVal
    End Function

    ''' <summary>
    ''' Sends a frame and requires an ACK within 5 seconds. It then gathers text until a full reply
    ''' frame, a NAK or an EOT arrives, or until timeout milliseconds pass. A complete frame is
    ''' acknowledged with ACK and returned with status OK in ResultText. Without the initial ACK it
    ''' returns its starting failed result and reads nothing.
    ''' </summary>
    Private Function SendMessageWithReply(ByVal msg As String, ByVal timeout As Integer, ByVal discardBuffer As Boolean) As Result
        objLog.LogText("PP1000SE.SendMessageWithReply", 2, 2, "Enter")
        objLog.LogText("PP1000SE.SendMessageWithReply", 2, 2, "TimeOut: " & timeout.ToString)
        _disableCommEvent = True
        Dim resultData As String = String.Empty
        Dim retVal As New Result(False)


        Try
            With SP
                ' The buffer is cleared once here, and SendSimpleMessage is told not to clear it
                ' again, so reply bytes arriving right after the ACK stay available to
                ' ReadExisting.
                If discardBuffer Then
                    .DiscardInBuffer()
                End If
                If SendSimpleMessage(msg, 5, False).Result Then
                    ' A timeout of 30000 gives 30 seconds. The clock starts only after the device
                    ' has ACKed the request.
                    Dim endTime As Date = Now.AddSeconds(timeout / 1000)
                    While (True)
                        Try
                            resultData &= .ReadExisting()


                            ' A reply counts as complete once the text holds STX, at least one
                            ' character, ETX and one more character after it, so the byte
                            ' following ETX must have arrived. This test runs before the NAK and
                            ' EOT tests, so a complete frame wins even if those bytes also appear
                            ' in the gathered text.
                            If Regex.IsMatch(resultData, STX & ".+" & ETX & ".{1}") Then
                                retVal.ResultText = resultData
                                retVal.Result = True
                                retVal.ResultStatus = Result.RStatus.OK
                                .Write(ACK)
                                Exit While
                            ElseIf resultData.Contains(NAK) Then
                                retVal.ResultText = resultData
                                retVal.Result = False
                                retVal.ResultStatus = Result.RStatus.RECIEVED_NAK
                                Exit While
                            ElseIf resultData.Contains(EOT) Then
                                retVal.ResultText = resultData
                                retVal.Result = False
                                retVal.ResultStatus = Result.RStatus.RECIEVED_EOT
                                Exit While
                            End If

                        Catch exc As TimeoutException
                            objLog.LogText("PP1000SE.SendMessageWithReply", 0, 0, exc.Message)
                        End Try
                        If endTime < Now Then
                            'timeout
                            retVal.ResultStatus = Result.RStatus.TIMEOUT
                            Exit While
                        End If
                        Threading.Thread.Sleep(1)
                    End While

                End If


            End With
        Catch exc As Exception
            objLog.LogText("PP1000SE.SendMessageWithReply", 0, 0, exc.Message)
        End Try
        objLog.LogText("PP1000SE.SendMessageWithReply", 2, 2, "Exit")
        Return retVal
    End Function
#End Region

#Region " COM Port Events "

    ''' <summary>
    ''' Returns True when the port ends up closed, including when it was not open, and False with a
    ''' log entry when Close throws. Afterwards the IsOpen checks in the device methods fail until
    ''' Initialize runs again.
    ''' </summary>
    Friend Overrides Function ClosePort() As Result
        objLog.LogText("PP1000SE.ClosePort", 2, 2, "Enter")

        Dim portClosed As Boolean = False
        Try
            If SP.IsOpen Then SP.Close()
            objLog.LogText("PP1000SE.ClosePort", 2, 2, "Port Closed")
            portClosed = True
        Catch exc As Exception
            objLog.LogText("PP1000SE.ClosePort", 0, 0, exc.Message)
        End Try
        objLog.LogText("PP1000SE.ClosePort", 2, 2, "Exit")
        Return New Result(portClosed)

    End Function

    ''' <summary>
    ''' Handles the port's DataReceived event. It returns at once while _disableCommEvent is set,
    ''' and SendSimpleMessage and SendMessageWithReply set that flag before each exchange.
    ''' </summary>
    Private Sub SP_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SP.DataReceived
        If _disableCommEvent Then Return
    End Sub


#End Region

End Class
End Namespace
