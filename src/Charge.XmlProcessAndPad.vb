Imports System.IO
Imports System.Net
Imports System.Xml
Imports SIM.Security
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates

Namespace SIM
Partial Public Class Charge
    ''' <summary>
    '''     Public method to process payment commands.  Returns true if transaction sent and receives a response, false if failed.
    ''' </summary>
    ''' <param name="XMLStream"> XML Stream or Stream File Name </param>
    ''' <returns> Boolean. True if transaction sent and receives a response, false if failed. </returns>
    Public Function Process(ByVal XMLStream As String) As Boolean
        Dim retries As Integer
        Dim response As String = String.Empty
        Dim retVal As Boolean ' Return 
        m_XMLRequest = XMLStream
        ' Times the whole call, including retries and dial backup; the total is logged in Finally.
        Dim start As DateTime = Now
        objLog.LogText("Process", 1, 1, "******************************Transaction Started******************************")

        Try
#Region "Validate Comm Properties"
            ' For IP, dial settings are copied into Comm only when dial backup is on; DIAL always
            ' copies them. RetryURL and SecondaryURL are set only on the URL path with retry on
            ' and dial backup off.
            Select Case m_CommType
                Case CommType.IP
                    Comm.Port = m_Port
                    Comm.IPAddress = m_IPAddress
                    Comm.SSL = m_SSL
                    Comm.SSLCertificate = m_SSLCertificate

                    If b_UseDialBackup Then
                        Comm.URL = m_URL
                        Comm.Modem = m_Modem
                        Comm.DialupPhoneNumber = m_DialupPhoneNumber
                        Comm.DialAttempts = m_DialAttempts
                        Comm.DialRedialPause = m_DialRedialPause
                    End If

                Case CommType.URL
                    '-- Validate ServerAUrl property.
                    Comm.URL = m_URL
                    '-- Validate conditions for RetryURL
                    If b_UseDialBackup Then
                        '-- If DialBackup, we don"t want to attempt sending to ServerBurl.
                        '-- ServerArl will be used in dial up.
                        Comm.URL = m_URL
                        Comm.Modem = m_Modem
                        Comm.DialupPhoneNumber = m_DialupPhoneNumber
                        Comm.DialAttempts = m_DialAttempts
                        Comm.DialRedialPause = m_DialRedialPause
                    ElseIf b_RetryURL Then
                        '-- RetryURL will be tried if ServerAUrl is down.
                        Comm.RetryURL = True
                        Comm.SecondaryURL = m_SecondaryURL
                        Comm.URLAttempts = m_URLAttempts
                        Comm.URL = m_URL
                        Comm.Modem = m_Modem
                        Comm.DialupPhoneNumber = m_DialupPhoneNumber
                        Comm.DialAttempts = m_DialAttempts
                        Comm.DialRedialPause = m_DialRedialPause
                    End If

                Case CommType.DIAL
                    Comm.URL = m_URL
                    Comm.Modem = m_Modem
                    Comm.DialupPhoneNumber = m_DialupPhoneNumber
                    Comm.DialAttempts = m_DialAttempts
                    Comm.DialRedialPause = m_DialRedialPause

            End Select
#End Region
            Comm.PaymentEngine = m_PaymentEngine
            Comm.CommMethod = m_CommType
            Comm.UserID = m_UserID
            Comm.Timeout = m_Timeout
            Comm.UseTIMPassthrough = b_UseTIMPassthrough
#Region "Sanity Checks and Initializations"
            ' The flag is checked once, before the first send, so a cancel that arrives during
            ' sending or retries does not stop them. Nothing in this method clears the flag.
            If b_cancelled Then
                'Charge has been cancelled.  Abort
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Payment_Status = Payment_State.Idle ' Reset to idle
                Return False
            End If
#End Region
#Region "Send"
            objLog.LogText("Process", 2, 2, "Going to send")

            Dim sendStart As DateTime = Now
            ' A result of "0" is treated as no reply by every check below.
            response = Comm.Send(XMLStream)
            objLog.LogText("Charge.Process()", 2, 2, "Engine Transaction Time: " & (Now - sendStart).ToString)

            ' DoRetryURL retries when b_RetryURL is on and the send failed ("0", g_ErrorCode 20).
            ' When retry is off it also sets status Idle and logs completion before dial backup or
            ' parsing run.
            If DoRetryURL(response) Then
                '-- UseRetryURL is true and error code is 20.
                '-- Will make additional xx attemps(specified already in the ComLib). 
                '-- URLAttempts is the total number of attempts which includes one primary, one secondary and xx retries.

                '-- Validate the maximum number of retries.
                If CDbl(m_URLAttempts) > 5 Then
                    '-- Maximum retries is 5.
                    m_URLAttempts = 5
                End If

                '-- The following statement evaluates to true if m_URLAttempts is 2 or greater.
                If CDbl(m_URLAttempts) >= 2 Then
                    ' The cap above is written back into m_URLAttempts, so the field reads 5
                    ' afterwards. Two attempts count as already spent. For example, 5 attempts
                    ' gives retries 3, and the loop from 0 to 3 makes four more sends. Below 2
                    ' attempts, retries keeps its default of 0.
                    retries = CInt(CDbl(m_URLAttempts) - 2)     '-- Determine how many retries to be attempted.
                End If

                If Comm.SecondaryURL = String.Empty Then
                    '-- In this case, the retry will always be to the Primary URL.  All attempts will be to URL.  There are xx retry attempts.
                    For i As Integer = 0 To retries
                        If CDbl(m_URLAttempts) <= 1 Then
                            '-- We have already have done one URL.  We don't want to do another URL.
                            Exit For
                        End If

                        '-- Do the Retry URL attempts.
                        Comm.CommMethod = CommType.URL
                        response = Comm.Send(XMLStream)

                        If response <> "0" Then
                            '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                            Exit For
                        End If
                    Next
                Else
                    '-- In this case, we will order the retries such that the last retry is to the Secondary URL.
                    For i As Integer = 0 To retries
                        If CDbl(m_URLAttempts) <= 1 Then
                            '-- We have already have done one URL.  We don't want to do another URL.
                            Exit For
                        End If

                        ' With a secondary URL, i of 0 and 2 send to the secondary and every other
                        ' i sends to the primary. At the cap of 5 attempts, retries is 3 and the
                        ' order is secondary, primary, secondary, primary.
                        If i = 0 Or i = 2 Then
                            '-- Do the Retry URL
                            Comm.CommMethod = CommType.RetryURL
                            response = Comm.Send(XMLStream)
                            If response <> "0" Then
                                '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                                Exit For
                            End If
                        Else
                            '-- Do the normal URL. 
                            Comm.CommMethod = CommType.URL
                            response = Comm.Send(XMLStream)
                            If response <> "0" Then      '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                                Exit For
                            End If
                        End If
                    Next

                End If


            End If

            If DoDialBackup(response) Then
                '-- UseDialBackup is true and error code is 20.
                '-- Make another attempt to send the transaction via telephone line.
                Comm.CommMethod = CommType.DIAL
                ' m_CommType stays DIAL after this, so every later Process or
                ' ProcessConnectRequest call on this object configures Comm for dial from the
                ' start.
                m_CommType = CommType.DIAL
                response = Comm.Send(XMLStream)
            End If

            ' A reply of "0" means nothing was received. Any other reply counts only if "RESPONSE"
            ' or "XML_REQUEST" appears after the first character, because IndexOf > 0 rejects a
            ' match at position 0. On this path m_XMLResponse keeps its previous value and no
            ' error code is set here.
            If response = "0" Or
               ((response.IndexOf("RESPONSE") > 0) = False And (response.IndexOf("XML_REQUEST") > 0 = False)) Then
                'problem sending to gateway, either attempted resend via dial and failed or no dial
                'attempted to resend, and invalid results returned
                objLog.LogText("Process", 0, 0, "Error Sending Transaction")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Payment_Status = Payment_State.Idle
                Return False
            Else
                'successful response, return True
                retVal = True
                ' Stored as received; the NUL stripping in the RiTA branch changes only the local
                ' copy.
                m_XMLResponse = response
            End If
#End Region
#Region "Parse Response"
            ' A parse failure sets retVal back to False. The PCCharge branch reports it through
            ' g_ErrorCode and g_ErrorDesc; ParseRitaXML sets them itself.
            If m_PaymentEngine = PaymentSoftware.PCCharge Then
                If PCC.ParsePCCXML(response) Then
                    objLog.LogText("Process", 1, 1, "Response is parsed.  Transaction Complete")
                Else
                    g_ErrorCode = PCC.ErrorCode
                    g_ErrorDesc = PCC.ErrorDescription
                    objLog.LogText("Process", 0, 0, "Error Parsing PCC Response")
                    retVal = False
                End If
            Else
                ' Set before parsing so ParseRitaXML sees the current passthrough setting.
                RiTA.UseTIMPassthrough = UseTIMPassthrough
                If RiTA.ParseRitaXML(response) Then
                    response = response.Replace(Chr(0), "")
                    objLog.LogText("Process", 1, 1, "Response is parsed.  Transaction Complete")
                Else
                    objLog.LogText("Process", 0, 0, "Error Parsing RiTA/IPC Response")
                    retVal = False
                End If
            End If
            objLog.LogText("Charge.Process()", 1, 1, "******************************Transaction Complete******************************")
#End Region
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on every exit, including the cancelled and send-failure returns and a rethrown
            ' exception, so status always ends Idle.
            Payment_Status = Payment_State.Idle
            objLog.LogText("Charge.Process()", 2, 2, "Total Transaction Time: " & (Now - start).ToString)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Sends a connect request for the IPCharge engine over URL or dial, with the same retry and
    ''' dial-backup rules as Process. The reply, NUL characters removed, goes to m_XMLResponse only
    ''' when it passes the validity check.
    ''' </summary>
    Public Function ProcessConnectRequest(ByVal request As String) As Boolean
        Dim response As String = Nothing
        Dim retries As Integer
        objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Enter")
        Dim toReturn As Boolean = False
        Dim start As DateTime = Now

        ' This check sits outside the Try, so the exception reaches the caller and Payment_Status
        ' is not changed.
        If m_PaymentEngine <> PaymentSoftware.IPCharge Then
            g_ErrorCode = 25
            g_ErrorDesc = ERR_INVALID_ACTION
            Throw New Exception("Invalid engine type for method. IPCharge required.")
        End If

        Try
            objLog.LogText("Charge.ProcessConnectRequest", 1, 1, "******************************Transaction Started******************************")
            Payment_Status = Payment_State.Processing
            m_XMLRequest = request

            Select Case m_CommType
                Case CommType.URL
                    Comm.URL = m_URL
                    If b_UseDialBackup Then
                        Comm.URL = m_URL
                        Comm.Modem = m_Modem
                        Comm.DialupPhoneNumber = m_DialupPhoneNumber
                        Comm.DialAttempts = m_DialAttempts
                        Comm.DialRedialPause = m_DialRedialPause
                    ElseIf b_RetryURL Then
                        Comm.RetryURL = True
                        Comm.SecondaryURL = m_SecondaryURL
                        Comm.URLAttempts = m_URLAttempts
                    End If
                Case CommType.DIAL
                    Comm.URL = m_URL
                    Comm.Modem = m_Modem
                    Comm.DialupPhoneNumber = m_DialupPhoneNumber
                    Comm.DialAttempts = m_DialAttempts
                    Comm.DialRedialPause = m_DialRedialPause
                ' IP and other comm types are rejected; the exception is caught below, so the
                ' method returns False with code 25.
                Case Else
                    g_ErrorCode = 25
                    g_ErrorDesc = "Invalid comm type for engine"
                    Throw New Exception("Invalid comm type for engine. Only URL and Dial supported.")
            End Select
            Comm.PaymentEngine = m_PaymentEngine
            Comm.CommMethod = m_CommType
            Comm.UserID = m_UserID
            Comm.Timeout = m_Timeout

            If b_cancelled Then
                'Charge has been cancelled.  Abort
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Transaction was cancelled")
                ' Exit Try skips the send but still runs Finally, and the method returns False.
                Exit Try
            End If
            objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Going to send")
            Dim sendStart As DateTime = Now

            response = Comm.Send(request)

            objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Engine Transaction Time: " & (Now - sendStart).ToString)

            If DoRetryURL(response) Then
                '-- UseRetryURL is true and error code is 20.
                '-- Will make additional xx attemps(specified already in the ComLib). 
                '-- URLAttempts is the total number of attempts which includes one primary, one secondary and xx retries.

                '-- Validate the maximum number of retries.
                If CDbl(m_URLAttempts) > 5 Then
                    '-- Maximum retries is 5.
                    m_URLAttempts = 5
                End If

                '-- The following statement evaluates to true if m_URLAttempts is 2 or greater.
                If CDbl(m_URLAttempts) >= 2 Then
                    retries = CInt(CDbl(m_URLAttempts) - 2)     '-- Determine how many retries to be attempted.
                End If

                If Comm.SecondaryURL = String.Empty Then
                    '-- In this case, the retry will always be to the Primary URL.  All attempts will be to URL.  There are xx retry attempts.
                    For i As Integer = 0 To retries
                        If CDbl(m_URLAttempts) <= 1 Then
                            '-- We have already have done one URL.  We don't want to do another URL.
                            Exit For
                        End If

                        '-- Do the Retry URL attempts.
                        Comm.CommMethod = CommType.URL
                        response = Comm.Send(request)

                        If response <> "0" Then
                            '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                            Exit For
                        End If
                    Next
                Else
                    '-- In this case, we will order the retries such that the last retry is to the Secondary URL.
                    For i As Integer = 0 To retries
                        If CDbl(m_URLAttempts) <= 1 Then
                            '-- We have already have done one URL.  We don't want to do another URL.
                            Exit For
                        End If

                        If i = 0 Or i = 2 Then
                            '-- Do the Retry URL
                            Comm.CommMethod = CommType.RetryURL
                            response = Comm.Send(request)
                            If response <> "0" Then
                                '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                                Exit For
                            End If
                        Else
                            '-- Do the normal URL. 
                            Comm.CommMethod = CommType.URL
                            response = Comm.Send(request)
                            If response <> "0" Then      '-- We have a response.  We don't need to do anymore retries.  Exit For loop.
                                Exit For
                            End If
                        End If
                    Next

                End If


            End If

            If DoDialBackup(response) Then
                '-- UseDialBackup is true and error code is 20.
                '-- Make another attempt to send the transaction via telephone line.
                Comm.CommMethod = CommType.DIAL
                m_CommType = CommType.DIAL
                response = Comm.Send(request)
            End If

            If response = "0" Or
               ((response.IndexOf("RESPONSE") > 0) = False And (response.IndexOf("XML_REQUEST") > 0 = False)) Then
                'problem sending to gateway, either attempted resend via dial and failed or no dial
                'attempted to resend, and invalid results returned
                objLog.LogText("Charge.ProcessConnectRequest", 0, 0, "Error Sending Transaction")
            Else
                ' Unlike Process, NUL characters are removed before the reply is stored.
                response = response.Replace(Chr(0), "")
                m_XMLResponse = response
                toReturn = True
            End If
        Catch ex As Exception
            response = Nothing
            toReturn = False
            objLog.LogText("Charge.ProcessConnectRequest", 0, 0, "Exception: " & ex.Message)
        Finally
            Payment_Status = Payment_State.Idle
            objLog.LogText("Charge.ProcessConnectRequest", 1, 1, "******************************Transaction Complete******************************")
        End Try
        objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Total Transaction Time: " & (Now - start).ToString)
        objLog.LogText("Charge.ProcessConnectRequest", 2, 2, "Exit")
        Return toReturn
    End Function

    ''' <summary>
    ''' Returns True when dial backup is on and either the send failed ("0" with g_ErrorCode 20)
    ''' or the reply carries RESULT_CODE 990099. Any exception returns False.
    ''' </summary>
    Private Function DoDialBackup(ByVal response As String) As Boolean
        Dim toReturn As Boolean = False
        Dim doc As XmlDocument
        Dim node As XmlNode
        Dim nodeRespText As XmlNode

        Dim lResult As Double
        objLog.LogText("Charge.DoDialBackup", 2, 2, "Entering Process")
        Try
            '-- Check to see if DialBackup property is set to True.
            If b_UseDialBackup Then
                If response = "0" And g_ErrorCode = 20 Then
                    toReturn = True
                Else
                    doc = New XmlDocument
                    ' A reply that is not XML, such as "0", makes LoadXml throw; the catch returns
                    ' False, so for such replies only error code 20 leads to dial.
                    doc.LoadXml(response)
                    node = doc.SelectSingleNode("//RESPONSE//RESULT_CODE")
                    nodeRespText = doc.SelectSingleNode("//RESPONSE//RESPONSE_TEXT")

                    If node IsNot Nothing Then
                        ' Val reads the leading number of the text; a non-numeric code gives 0 and
                        ' no dial.
                        lResult = Val(node.InnerText)
                        If lResult = 990099 Then
                            '-- Specific for PCCharge approved Offline transactions moved from ServerAUrl to ServerBUrl.
                            toReturn = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            toReturn = False
            objLog.LogText("Charge.DoDialBackup", 0, 0, "Exception: " & ex.Message)

        End Try
        objLog.LogText("Charge.DoDialBackup", 2, 2, "UseDialBackup= " & b_UseDialBackup.ToString & "; ErrorCode=" & g_ErrorCode.ToString & "; DoDialBackup=" & toReturn.ToString)

        objLog.LogText("Charge.DoDialBackup", 2, 2, "Exit Process")
        Return toReturn
    End Function

    Private Function DoRetryURL(ByVal response As String) As Boolean
        Dim toReturn As Boolean = False
        objLog.LogText("Charge.DoRetryURL", 2, 2, "Entering Process")
        Try
            '-- Check to see if RetryURL property is set to True.
            If b_RetryURL Then
                If response = "0" And g_ErrorCode = 20 Then
                    toReturn = True
                End If
            Else
                ' With retry off, every send path sets status Idle and logs completion here,
                ' before parsing has happened.
                Payment_Status = Payment_State.Idle
                objLog.LogText("Charge.DoRetryURL", 1, 1, "******************************Transaction Complete******************************")
            End If
        Catch ex As Exception
            toReturn = False
            objLog.LogText("Charge.DoRetryURL", 0, 0, "Exception: " & ex.Message)

        End Try
        objLog.LogText("Charge.DoRetryURL", 2, 2, "UseRetryURL= " & b_RetryURL.ToString & "; ErrorCode=" & g_ErrorCode.ToString & "; DoRetryURL=" & toReturn.ToString)

        objLog.LogText("Charge.DoRrtryURL", 2, 2, "Exit Process")
        Return toReturn
    End Function

    '''''''''''''''''''''''''''''''''''''''
    '  GetCommandType
    '----------------------------------------------------
    ' The TIM/IPC SDK requires the user to specify which specific card type the command
    ' belongs to. e.g. CREDIT or DEBIT, GIFT or EBT
    ' Historically, SIMControl requires no such information from the client
    ' So this MUST be added back in for backwards compatibility. 
    '''''''''''''''''''''''''''''''''''''''
    Private Function GetCommandType(ByVal command As Charge.Command) As String
        ' Commands not listed return an empty string, which is logged and returned as is.
        Dim cardType As String = String.Empty
        Select Case command
            Case Charge.Command.Credit_Sale, Charge.Command.Credit_Return, Charge.Command.Credit_Void, _
                    Charge.Command.Credit_Pre_Auth, Charge.Command.Credit_Post_Auth, Charge.Command.Credit_Void_Return, _
                    Charge.Command.Credit_Void_Post_Auth, Charge.Command.Credit_Commercial_Card_Sale, _
                    Charge.Command.Credit_Commercial_Card_Return, Charge.Command.Credit_Commercial_Card_Post_Auth, _
                    Charge.Command.Credit_Gratuity, Charge.Command.Credit_Sale_with_Gratuity, _
                    Charge.Command.Batch_Settle, Charge.Command.Batch_Credit_Settle, Charge.Command.Batch_Local_Settle, _
                    Charge.Command.Credit_Completion, Charge.Command.Credit_Voice_Auth, Charge.Command.Credit_Add_Tip, _
                    Charge.Command.Credit_Commercial, Charge.Command.Credit_Reset_Tip, Charge.Command.Credit_Store_Signature

                cardType = "CREDIT"
            Case Charge.Command.Batch_Debit_Settle, Charge.Command.Debit_Sale, Charge.Command.Debit_Return, _
                        Charge.Command.Debit_Void, Charge.Command.Debit_Void_Return, _
                        Charge.Command.Debit_Sale_Recovery, Charge.Command.Debit_Return_Recovery
                cardType = "DEBIT"
            Case Charge.Command.Gift_Balance_Inquiry, Charge.Command.Gift_Redemption, Charge.Command.Gift_Register, _
                        Charge.Command.Gift_Add_Value, Charge.Command.Gift_Activate, Charge.Command.Gift_Void, _
                        Charge.Command.Gift_Deactivate, Charge.Command.Gift_Refund, Charge.Command.Gift_Totals_Inquiry, _
                        Charge.Command.Gift_Previous_Day_Total, Charge.Command.Gift_Balance_with_Lock, _
                        Charge.Command.Gift_Post_Auth, Charge.Command.Gift_Redeem_Points, _
                        Charge.Command.Gift_Balance_Merge, Charge.Command.Gift_Balance_Adjustment, Charge.Command.Gift_Balance_Transfer, _
                        Charge.Command.Gift_Report_Lost_Stolen, Charge.Command.Gift_Cashout, Charge.Command.Gift_AddTip, _
                        Charge.Command.Gift_PreAuth, Charge.Command.Gift_Completion, Charge.Command.Gift_Decrement, _
                        Charge.Command.Gift_Close, Charge.Command.Gift_Block_Activate
                cardType = "GIFT"
            Case Charge.Command.EBT_Inquiry, Charge.Command.EBT_Cash_Withdrawal, Charge.Command.EBT_Food_Stamp_Purchase, _
                        Charge.Command.EBT_Food_Stamp_Return, Charge.Command.EBT_Cash_Post_Auth, _
                        Charge.Command.EBT_Food_Stamp_Post_Auth, Charge.Command.EBT_Food_Stamp_Credit_Post_Auth, _
                        Charge.Command.EBT_Cash_Void, Charge.Command.EBT_Food_Stamp_Void, Charge.Command.EBT_Food_Stamp_Credit_Void, Charge.Command.EBT_Purchase, _
                        Charge.Command.EBT_Food_Stamp_Purchase_Recovery, Charge.Command.EBT_Food_Stamp_Credit_Recovery, _
                        Charge.Command.EBT_Food_Stamp_Post_Auth_Recovery, Charge.Command.EBT_Cash_Withdrawal_Recovery, _
                        Charge.Command.EBT_Cash_Purchase_Recovery
                cardType = "EBT"
            Case Charge.Command.Check_MICR_Verify, Charge.Command.Check_COD_Phone_Verify, _
                Charge.Command.Check_Drivers_License, Charge.Command.Check_Double_ID_Verify, _
                Charge.Command.Check_Void_Check, Charge.Command.Check_Sale_MICR, _
                Charge.Command.Check_Void_MICR, Charge.Command.Check_Settle_MICR, _
                Charge.Command.Check_Credit, Charge.Command.Check_Status, _
                Charge.Command.Check_Inquiry
                cardType = "CHECK"
            Case Charge.Command.Admin_Setup_Request_V2
                cardType = "ADMIN"
            ' Loss-prevention token inquiries and batch inquiries are typed as CREDIT.
            Case Charge.Command.Loss_Prevention_Token_Inquiry, Charge.Command.Loss_Prevention_Token_Registration_Inquiry
                cardType = "CREDIT"
            Case Charge.Command.Batch_Inquiry
                cardType = "CREDIT"
        End Select
        objLog.LogText("Charge.GCT", 1, 1, "Command Type: " & cardType)
        Return cardType
    End Function

    ''' <summary>
    ''' Sets the flag that Process and ProcessConnectRequest test before sending, then raises Cancel
    ''' once status is Idle.
    ''' </summary>
    Private Sub PinPad_Cancel() Handles PinPad.Cancel
        b_cancelled = True
        objLog.LogText("PinPadCancel", 1, 1, "Cancel Event Fired")
        Payment_Status = Payment_State.Idle
        RaiseEvent Cancel()
    End Sub
    Private Sub PinPad_CardSwipe() Handles PinPad.CardSwipe
        ' The card fields are set before the flag, which Process may be polling on another thread,
        ' and both before CardSwipe is raised, so handlers can read them.
        objLog.LogText("PinPadSwipe", 1, 1, "Card Swipe Event Fired. Setting Card Properties")
        m_Card = PinPad.GetCard
        m_Expdate = PinPad.GetExpDate
        m_Track = PinPad.GetTrackData
        m_Member = PinPad.GetMember
        b_CardSwiped = True
        ' m_RFID is updated only on this path; USB and OPOS swipes leave its previous value.
        If PinPad.IsRFID = True Then m_RFID = "1" Else m_RFID = "0"
        RaiseEvent CardSwipe()
    End Sub
    Private Sub PinPad_CardSwipeError() Handles PinPad.CardSwipeError
        objLog.LogText("CardSwipeError", 0, 0, "CardSwipeError Event Fired.")
        ' The error code and the read-error flag are set before Err is raised, so handlers see
        ' them.
        g_ErrorCode = GEC_DEVICE_ERR
        g_ErrorDesc = ERR_CARD_READ_FAILED
        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, MxToneSet.TONESET_FAIL)
        b_SwipeReadError = True
        Payment_Status = Payment_State.Idle
        RaiseEvent Err()
    End Sub
    ''' <summary>
    ''' Also handles OPOSMsr.SwipeTimout. g_ErrorCode and g_ErrorDesc are not set here, so the log
    ''' shows whatever was last set, and the PIN pad is reset even when the event came from the OPOS
    ''' reader.
    ''' </summary>
    Private Sub PinPad_PinError() Handles PinPad.PinError, OPOSMsr.SwipeTimout
        objLog.LogText("PinPadError", 0, 0, "Error Event Fired.  Error: " & g_ErrorCode & ", ErrorDesc: " & g_ErrorDesc)
        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, MxToneSet.TONESET_FAIL)

        Payment_Status = Payment_State.Idle
        RaiseEvent Err()
    End Sub
    Private Sub USBHID_CardSwipe() Handles USBHID.CardSwipe
        b_CardSwiped = True
        objLog.LogText("USBSwipe", 1, 1, "Card Swipe Event Fired. Setting Card Properties")
        m_Card = USBHID.GetCard
        m_Expdate = USBHID.GetExpDate
        m_Track = USBHID.GetTrackData
        m_Member = USBHID.GetMember
        RaiseEvent CardSwipe()
    End Sub
    ''' <summary>
    ''' Also handles OPOSMsr.SwipeError. The reset below goes to the PIN pad, not to the USB or OPOS
    ''' reader, and only when IsInitialized.
    ''' </summary>
    Private Sub USBHID_USBError() Handles USBHID.USBError, OPOSMsr.SwipeError
        objLog.LogText("USBError", 0, 0, "Error Event Fired.  Error: " & g_ErrorCode & ", ErrorDesc: " & g_ErrorDesc)
        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, MxToneSet.TONESET_FAIL)
        ' Process stops waiting for a card and keeps the reader's error code.
        b_SwipeReadError = True
        Payment_Status = Payment_State.Idle
        RaiseEvent Err()
    End Sub
    ''' <summary>
    ''' The keys MEMBER, TRACKII, ACCOUNT and EXPDATE must match those the OPOS handler puts in the
    ''' table.
    ''' </summary>
    Private Sub OPOSMsr_CardSwipe(vals As Hashtable) Handles OPOSMsr.CardSwipe
        b_CardSwiped = True
        objLog.LogText("OPOSMsr_CardSwipe", 1, 1, "Card Swipe Event Fired. Setting Card Properties")
        m_Member = CStr(vals.Item("MEMBER"))
        m_Track = CStr(vals.Item("TRACKII"))
        m_Card = CStr(vals.Item("ACCOUNT"))
        m_Expdate = CStr(vals.Item("EXPDATE"))
        RaiseEvent CardSwipe()
    End Sub

    Public Function InitalizePinPad() As Boolean
        Dim toReturn As Boolean = False
        ' CType between enums converts by numeric value, so these casts hold only while both enums
        ' keep matching values.
        Me.PinPad.MxCommSetting = CType(m_MxComm, PinPad.MxCommType)
        Me.PinPad.MxIPAddress = m_MxIPAddress
        Me.PinPad.MxPort = m_MxPort
        Me.PinPad.MxSSL = m_MxSSL
        Me.PinPad.MxSSLCertificate = m_MxSSLCertificate
        Me.PinPad.Baud = Baud
        Me.PinPad.Parity = Parity
        Me.PinPad.DataBits = DataBits
        Me.PinPad.ComPort = ComPort
        Me.PinPad.Device = CType(Me.Device, PinPad.DeviceType)
        Me.PinPad.TimeOut = CStr(Timeout)

        toReturn = Me.PinPad.Initialize
        If toReturn = True Then
            ' The serial number is read only for these Verifone models and only after a successful
            ' Initialize; otherwise m_SerialNum keeps its previous value.
            If m_Device = DeviceType.ppdVerifone_Mx880 _
                Or m_Device = DeviceType.ppdVerifone_Mx830 Or m_Device = DeviceType.ppdVerifone_Mx850 _
                Or m_Device = DeviceType.ppdVerifone_Mx860 Or m_Device = DeviceType.ppdVerifone_Mx870 _
                Or m_Device = DeviceType.ppdVerifone_Vx810 Or m_Device = DeviceType.ppdVerifone_Mx760 _
                Or m_Device = DeviceType.ppdVerifone_Vx810_Duet Or m_Device = DeviceType.ppdVerifone_VSP200 _
                Or m_Device = DeviceType.ppdVerifone_Vx700 Then
                m_SerialNum = PinPad.RequestDeviceID
            End If
        End If



        objLog.LogText("Charge.Init", 1, 1, "Initialize =  " & toReturn)
        Return toReturn

    End Function


    ''' <summary>
    ''' Tries, in order, the OPOS reader (when enabled and named), the USB reader, then the PIN pad.
    ''' The OPOS path returns right after activation; its card data arrives later through
    ''' OPOSMsr_CardSwipe.
    ''' </summary>
    Public Function RequestCardSwipe() As Boolean
        objLog.LogText("Charge.RequestCardSwipe", 2, 2, "Client requested card swipe prompt")

        If b_UseOPOSMSR AndAlso Not String.IsNullOrEmpty(m_OPOSMSRName) Then
            If TypeOf OPOSMsr Is OPOSHandler.IOPOSHandler Then
                Dim msr = OPOSMsr

                ' A SwipeTimeout of 0 becomes 10 for the OPOS reader.
                If SwipeTimeout = 0 Then
                    msr.TimeOut = "10"
                Else
                    msr.TimeOut = m_SwipeTimeout.ToString
                End If

                msr.DeviceName = m_OPOSMSRName

                If Not msr.ActivateMSR(Nothing).Result Then
                    objLog.LogText("Charge.RequestCardSwipe", 2, 2, "Request card swipe failed")
                    g_ErrorCode = GEC_DEVICE_ERR
                    g_ErrorDesc = "Device Error"
                    Return False
                End If

                Return True
            End If

            ' A wrong handler type sets the device error but does not return, so the USB or PIN
            ' pad path below may still run and succeed with this error code left set.
            g_ErrorCode = GEC_DEVICE_ERR
            g_ErrorDesc = "Device Error"
            objLog.LogText("Charge.RequestCardSwipe", 0, 0, "Invalid device object type.")
        End If

        If b_UseUSBCardReader Then
            USBHID.USBDeviceListIndex = m_USBDeviceIndex
            ' The card properties are read right after this call, and this path returns True
            ' whatever they hold.
            USBHID.RequestCardSwipe(SwipeTimeout)
            Track = USBHID.GetTrackData
            Card = USBHID.GetCard
            ExpDate = USBHID.GetExpDate
            Member = USBHID.GetMember

            Return True
        End If

        With PinPad
            ' An uninitialized pad falls through to the end of the function, which returns False.
            If .IsInitialized Then
                ' This model list includes Interac and SC5000 models not in the InitalizePinPad
                ' list; any other device returns False.
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_Mx870, _
                        DeviceType.ppdVerifone_SC5000_Interac, _
                         DeviceType.ppdVerifone_Mx860, DeviceType.ppdVerifone_Vx810, _
                         DeviceType.ppdVerifone_Vx810_Duet, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_Vx810_Duet_Interac, _
                         DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_VSP200, DeviceType.ppdVerifone_Mx760, _
                         DeviceType.ppdVerifone_Vx700
                        If .RequestCardSwipe(SwipeTimeout) Then
                            Track = .GetTrackData
                            Card = .GetCard
                            ExpDate = .GetExpDate
                            Member = .GetMember
                            Return True
                        Else
                            objLog.LogText("Charge.RCS", 0, 0, "Request card swipe failed")
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            End If
        End With
    End Function

End Class

End Namespace
