' Runs the customer-facing steps of a Charge transaction on the pin pad. These are manual card
' entry, the pre-authorization prompts (payment type, ZIP, CVV, cashback, amount confirmation),
' the tip/surcharge/cashback confirmation, and the signature capture that follows an approved
' result. The methods share the class fields, above all m_Command. ChangeCommand can rewrite it
' partway through PerformCustomerInterogation, so the ZIP, CVV, cashback and amount checks that
' follow test the command the customer picked, not the one that was loaded. A failed step reports
' through Globals.g_ErrorCode and Globals.g_ErrorDesc, usually resets the pad display, and returns
' False. PromptForSignature must run after a result exists because it reads GetResult and
' GetTroutD, and a missed signature can void the transaction again through IssueReversal and
' Process.
Option Strict Off
Option Explicit On

Imports SIM.Receipt
Imports SIM.BELTERIX.Configuration
Imports SaxComm

Namespace SIM
Partial Public Class Charge
#Region "Properties Region"
    '<summary>
    'Feature: Charge
    'Gets/Sets whether we are to prompt for tip on this transaction
    '</summary>
    '<summary>
    'Feature: Charge
    'Gets/Sets whether we are to prompt for cashback on this transaction
    '</summary>
    '<summary>
    'Feature: Charge
    'Gets/Sets whether we are to prompt for surcharge on this transaction
    '</summary>
    '<summary>
    'Boolean value that determines whether or not PCI will perform a reversal if the customer does not sign for the transaction
    '</summary>

    '<summary>
    'PCI Extension
    'Occurs when an error in PCI needs to be processed
    '</summary>

#End Region


    ''' <summary>
    ''' Only the Verifone models listed below are attempted; any other device sets error 20. If the
    ''' pad is not initialized, control leaves the With block and the function returns its default
    ''' False without setting any error globals.
    ''' </summary>
    Function RequestManualCardEntry() As Boolean
        objLog.LogText("Charge.RMCE", LogLevels.Informational, DebugLevels.Detailed, "Client requested manual card entry")
        With PinPad
            If .IsInitialized = True Then
                Select Case Device
                    Case DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Mx830, _
                                DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_Mx870, _
                                DeviceType.ppdVerifone_SC5000_Interac, DeviceType.ppdVerifone_Mx860, _
                                DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet, _
                                DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_Vx810_Duet_Interac, _
                                DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_VSP200, _
                                DeviceType.ppdVerifone_Mx760, DeviceType.ppdVerifone_Vx700
                        ' The pad's timeout is set from m_SwipeTimeout before the request, and the
                        ' request itself is given SwipeTimeout as its wait.
                        .TimeOut = m_SwipeTimeout
                        If .RequestManualCardEntry(SwipeTimeout) Then
                            ' On success the card number and expiry are read back from the pad and
                            ' b_CardSwiped is set, as if the card had been swiped.
                            Card = .GetCard
                            ExpDate = .GetExpDate
                            objLog.LogText("Charge.RMCE", LogLevels.Informational, DebugLevels.Detailed, "Manual card entry successful")
                            b_CardSwiped = True
                            PinPad.ResetPinPad("Thank You", DisplayOptions.CenterDisplay)
                            Return True
                        Else
                            'Process was cancelled or timed-out
                            objLog.LogText("Charge.RMCE", LogLevels.Error, DebugLevels.Major, "Manual card entry failed")
                            ' A cancel and a timeout end the same way: error logged and "Error"
                            ' shown, but the error globals are left unchanged.
                            PinPad.ResetPinPad("Error", DisplayOptions.CenterDisplay)
                            Return False
                        End If
                    Case Else
                        ' Error 20 marks a device model that has no manual-entry path in this
                        ' method.
                        Globals.g_ErrorCode = 20
                        Globals.g_ErrorDesc = "Device does not support manual card entry"
                        objLog.LogText("Charge.RMCE", LogLevels.Error, DebugLevels.Major, "Device does not support manual card entry")
                        PinPad.ResetPinPad("Error", DisplayOptions.CenterDisplay)
                        Return False
                End Select
            End If
        End With
    End Function

    '<summary>
    'Feature: Charge
    'Prompts the customer for additional input if needed. For example Cashback, Tip, etc
    'Returns boolean value.  True=Prompting was successful.  False=Prompting was unsuccesful
    '</summary>
    Private Function PerformCustomerInterogation() As Boolean
        ' Declared as Object but only ever holds True or False; it decides whether the
        ' payment-type prompt runs.
        Dim bCard As Object
        Dim blnSkipSwipeTimeoutCheck As Boolean = False
        Dim ReturnValue As String = String.Empty

        bCard = True

        ' Only the commands listed here are interrogated, and any other command returns True at
        ' once with no prompts. The first Case has no body, so credit, debit and EBT commands fall
        ' through to the prompts just as the gift commands do.
        Select Case m_Command
            'Credit Commands that need to prompt for PMT type (if option passed in to load), cashback (if option passed in to load) (except for SVCS cards), Amount confirmation
            Case Command.Credit_Sale, Command.Credit_Return, Command.Credit_Pre_Auth, _
                    Command.Credit_Commercial_Card_Return, Command.Credit_Sale_with_Gratuity, _
                    Command.Debit_Sale, Command.Debit_Return, Command.EBT_Inquiry, _
                    Command.EBT_Cash_Withdrawal, Command.EBT_Food_Stamp_Purchase, _
                    Command.EBT_Food_Stamp_Return, Command.EBT_Purchase, _
                    Command.Credit_Voice_Auth
                'Gift commands that need to prompt for PMT type (if option passed in to load) and Amount confirmation
            Case Command.Gift_Redemption, Command.Gift_Refund, Command.Gift_PreAuth
                blnSkipSwipeTimeoutCheck = True
            Case Else
                Return True
        End Select

        'Call Pin Pad to set up for intrac
        objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Interogating customer")


        ' With the bin manager on, a card already typed as "DEBIT" skips the payment-type prompt.
        ' For example, m_CardType "DEBIT" with b_EnableBinManager True leaves m_Command as loaded.
        ' Without the bin manager the prompt always runs when the option is on.
        If m_PromptForPaymentType = True Then
            If b_EnableBinManager Then
                If m_CardType = "DEBIT" Then
                    bCard = False
                Else
                    bCard = True
                End If
            Else
                bCard = True
            End If

            If bCard = True Then

                ' The track data is handed to the pad before the payment-type request.
                PinPad.Track = m_Track

                objLog.LogText("Charge.PCI", LogLevels.Debug, DebugLevels.Minor, "Going to request payment type.")
                ' The reply is a string: empty, CANCELED or UNKNOWN fail, TIMEOUT fails with error
                ' 36, and anything else is taken as the chosen payment type and passed to
                ' ChangeCommand.
                ReturnValue = PinPad.RequestPaymentType(m_EnableCredit, m_EnableDebit, m_EnableEBT, m_EnableGift)
                If String.IsNullOrEmpty(ReturnValue) _
                        OrElse ReturnValue.Equals("CANCELED", StringComparison.OrdinalIgnoreCase) _
                        OrElse ReturnValue.Equals("UNKNOWN", StringComparison.OrdinalIgnoreCase) Then
                    ' The cancel error is set only when b_cancelled is True. Otherwise the method
                    ' returns False and leaves whatever error code and description were already
                    ' there.
                    If b_cancelled Then
                        Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                        Globals.g_ErrorDesc = INFO_CUST_CANC
                        If IsInitialized = True Then
                            PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                        End If
                        objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Transaction was cancelled")
                        Return False
                    End If
                    Return False
                ElseIf ReturnValue.Equals("TIMEOUT", StringComparison.OrdinalIgnoreCase) Then
                    'Device timed out
                    Globals.g_ErrorCode = 36
                    ' Error 36 pairs with ERR_DEVICE_INPUT_TIMEOUT for each prompt in this method
                    ' that reports a timeout.
                    Globals.g_ErrorDesc = ERR_DEVICE_INPUT_TIMEOUT
                    If IsInitialized = True Then
                        PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                    End If
                    objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Timeout waiting for device input.")
                    Return False
                Else
                    'got the payment type.. update the command
                    objLog.LogText("Charge.PCI", LogLevels.Debug, DebugLevels.Minor, _
                                   "Payment type has been received.  Going to change command if necessary.")
                    ' This must run before the ZIP, CVV and cashback checks. For example,
                    ' Credit_Sale with the reply "DEBIT" becomes Debit_Sale, whose name no longer
                    ' starts with CREDIT, so ZIP and CVV are skipped.
                    ChangeCommand(ReturnValue, m_Command)
                End If
            End If
        End If

        'Prompt for zip on manually entered CREDIT transactions
        If (m_Command.ToString.StartsWith("CREDIT", StringComparison.CurrentCultureIgnoreCase)) AndAlso _
            String.IsNullOrEmpty(m_Track) AndAlso (m_PromptForZip = True And String.IsNullOrEmpty(Zip)) Then
            ' ZIP is requested only for commands whose enum name starts with CREDIT
            ' (case-insensitive), with no track data, the ZIP option on and Zip still empty. A Zip
            ' already set, for example by an earlier pass, skips the prompt.
            ReturnValue = PinPad.RequestZIP
            ' An empty reply is neither a cancel nor a timeout here, so it reaches the Else branch
            ' and is stored as the ZIP.
            If (Not String.IsNullOrEmpty(ReturnValue)) AndAlso ReturnValue.Equals("CANCELED", StringComparison.OrdinalIgnoreCase) Then
                'Customer cancelled the transaction
                Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                Globals.g_ErrorDesc = INFO_CUST_CANC
                If IsInitialized = True Then
                    PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                End If
                objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Transaction was cancelled")
                Return False
            ElseIf ReturnValue.Equals("TIMEOUT", StringComparison.OrdinalIgnoreCase) Then
                'Device timed out
                Globals.g_ErrorCode = 36
                Globals.g_ErrorDesc = ERR_DEVICE_INPUT_TIMEOUT
                If IsInitialized = True Then
                    PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                End If
                objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Timeout waiting for device input.")
                Return False
            Else
                objLog.LogText("Charge.PCI", LogLevels.Debug, DebugLevels.Minor, _
                               "Zip has been received.  Going to change command if necessary.")
                ' Storing the reply in Zip also makes the String.IsNullOrEmpty(Zip) test above
                ' fail on any later call.
                Zip = ReturnValue
            End If
        End If

        'Prompt cvd for manually entered CREDIT transactions
        If (m_Command.ToString.StartsWith("CREDIT", StringComparison.CurrentCultureIgnoreCase)) AndAlso _
            String.IsNullOrEmpty(m_Track) AndAlso (m_PromptForCVV = True And String.IsNullOrEmpty(CVV2)) Then
            ' Gated the same way as the ZIP prompt, using m_PromptForCVV and an empty CVV2.
            ReturnValue = PinPad.RequestCVV
            If (Not String.IsNullOrEmpty(ReturnValue)) AndAlso ReturnValue.Equals("CANCELED", StringComparison.OrdinalIgnoreCase) Then
                'Customer cancelled the transaction
                Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                Globals.g_ErrorDesc = INFO_CUST_CANC
                If IsInitialized = True Then
                    PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                End If
                objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Transaction was cancelled")
                Return False
            ElseIf ReturnValue.Equals("TIMEOUT", StringComparison.OrdinalIgnoreCase) Then
                'Device timed out
                Globals.g_ErrorCode = 36
                Globals.g_ErrorDesc = ERR_DEVICE_INPUT_TIMEOUT
                If IsInitialized = True Then
                    PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                End If
                objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Timeout waiting for device input.")
                Return False
            Else
                objLog.LogText("Charge.PCI", LogLevels.Debug, DebugLevels.Minor, _
                               "CVV has been received.  Going to change command if necessary.")
                ' Storing the reply in CVV2 also stops a later call from prompting again.
                CVV2 = ReturnValue
            End If
        End If

        'Prompt for Cashback
        If m_Command <> Command.Debit_Return And m_Command <> Command.EBT_Food_Stamp_Return _
            And m_Command <> Command.EBT_Inquiry Then
            ' Cashback needs both the option and b_PinRequired, and it is never asked for debit
            ' returns, food stamp returns or EBT inquiries. Credit and gift commands can still
            ' reach it when a PIN is required.
            If m_PromptForCashback = True AndAlso b_PinRequired Then
                m_CustomerCashBack = PinPad.RequestCashBack(m_CashbackLimit, m_PredefinedCB)
                ' Only CANCELED is treated as a failure here. A TIMEOUT reply falls to the Else
                ' branch, where Val of a non-numeric string is 0, so it counts as no cashback.
                If (Not String.IsNullOrEmpty(m_CustomerCashBack)) AndAlso m_CustomerCashBack.Equals("CANCELED", StringComparison.OrdinalIgnoreCase) Then
                    'Customer cancelled the transaction
                    Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                    Globals.g_ErrorDesc = INFO_CUST_CANC
                    If IsInitialized = True Then
                        PinPad.ResetPinPad(m_DisplayString, DisplayOptions.CenterDisplay)
                    End If
                    objLog.LogText("Charge.PCI", LogLevels.Informational, DebugLevels.Detailed, "Transaction was cancelled")
                    Return False
                Else
                    ' A reply of "20.00" gives Val 20, so m_EnteredCashback becomes 20.0. A reply
                    ' of "0" clears m_Cashback and leaves m_EnteredCashback at its earlier value.
                    If Val(m_CustomerCashBack) <= 0 Then
                        m_Cashback = String.Empty
                    Else
                        m_EnteredCashback = Convert.ToDouble(m_CustomerCashBack)
                    End If
                    objLog.LogText("Process", LogLevels.Debug, DebugLevels.Minor, "Entered CashBack: " & m_EnteredCashback)
                    ' Called on both the zero and non-zero paths, after the cashback fields are
                    ' updated.
                    CalculateAmounts()
                End If
            End If
        End If
        'Prompt for Amount Confirmation


        Dim Amounttoshow As String = String.Empty
        ' A non-empty DeviceDisplayAmount overrides m_Amount as the figure the customer is asked
        ' to confirm.
        If DeviceDisplayAmount = String.Empty Then
            Amounttoshow = m_Amount
        Else
            Amounttoshow = DeviceDisplayAmount
        End If

        ' EBT inquiries carry no amount to confirm. A rejected amount is reported as a user cancel
        ' and the pad is reset with the Warning option.
        If m_Command <> Command.EBT_Inquiry Then
            If m_PromptForAmountConfirmation = True Then
                If PinPad.RequestAmountConfirmation(Amounttoshow) = False Then
                    'Customer rejected the amount
                    Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                    Globals.g_ErrorDesc = "Customer rejected the transaction amount"
                    objLog.LogText("Charge.PCI", LogLevels.Error, DebugLevels.Major, _
                    "Error Event Fired.  Error: " & Globals.g_ErrorCode & ", ErrorDesc: " & Globals.g_ErrorDesc)
                    If IsInitialized = True Then
                        PinPad.ResetPinPad(m_DisplayString, DisplayOptions.Warning)
                    End If
                    Return False
                End If
            End If
        End If
        ' Reached when every enabled prompt either succeeded or was skipped.
        Return True
    End Function

    ''' <summary>
    ''' Maps the customer's payment-type reply (compared case-insensitively through ToUpper) and the
    ''' command in effect onto a new m_Command. Replies other than CREDIT, DEBIT, EBT or GIFT, and
    ''' command pairs not listed, leave m_Command unchanged. SetRequirements still runs in every
    ''' case.
    ''' </summary>
    Private Sub ChangeCommand(ByVal NewCommand As String, ByVal OldCommand As Command)
        '<summary>
        'Feature: Charge
        'Changes the primary command
        'Called when a customer has been depressed the CRDT or DEBIT buttons
        '</summary>
        Select Case NewCommand.ToUpper
            Case "CREDIT"
                Select Case OldCommand
                    ' Sale-type commands of other tenders go back to Credit_Sale, return-type ones
                    ' to Credit_Return, and Gift_PreAuth to Credit_Pre_Auth.
                    Case Command.Debit_Sale, Command.EBT_Purchase, _
                         Command.Gift_Redemption, Command.EBT_Food_Stamp_Purchase
                        'Since the credit command has already been changed to debit, then we need to change it back
                        m_Command = Command.Credit_Sale
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Command.Debit_Return, Command.Gift_Refund, Command.EBT_Food_Stamp_Return
                        'Since the credit command has already been changed to return, then we need to change it back
                        m_Command = Command.Credit_Return
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Command.Gift_PreAuth
                        m_Command = Command.Credit_Pre_Auth
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Else
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command did not change")

                End Select
            Case "DEBIT"
                Select Case OldCommand
                    ' Sale-type credit, EBT and gift commands, including pre-auth and voice auth,
                    ' all collapse to Debit_Sale, and return types collapse to Debit_Return.
                    Case Command.Credit_Sale, Command.EBT_Purchase, Command.Gift_Redemption, _
                            Command.EBT_Food_Stamp_Purchase, Command.Credit_Sale_with_Gratuity, Command.Credit_Pre_Auth, _
                            Command.Credit_Voice_Auth, Command.Credit_Commercial_Card_Sale
                        m_Command = Command.Debit_Sale
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Command.Credit_Return, Command.Gift_Refund, Command.EBT_Food_Stamp_Return, Command.Credit_Commercial_Card_Return
                        m_Command = Command.Debit_Return
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Else
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command did not change")

                End Select
            Case "EBT"
                Select Case OldCommand
                    Case Command.Credit_Sale, Command.Debit_Sale, Command.Gift_Redemption, Command.Credit_Sale_with_Gratuity, _
                            Command.Credit_Pre_Auth, Command.Credit_Voice_Auth, Command.Credit_Commercial_Card_Sale
                        ' The EBT sale command depends on the payment engine: PCCharge gets
                        ' EBT_Food_Stamp_Purchase, and every other engine gets EBT_Purchase.
                        If m_PaymentEngine = PaymentSoftware.PCCharge Then
                            m_Command = Command.EBT_Food_Stamp_Purchase
                        Else
                            m_Command = Command.EBT_Purchase
                        End If
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    ' Every listed return type maps to EBT_Food_Stamp_Return, whatever the engine.
                    Case Command.Credit_Return, Command.Gift_Refund, Command.Debit_Return
                        m_Command = Command.EBT_Food_Stamp_Return
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Else
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command did not change")

                End Select
            Case "GIFT"
                Select Case OldCommand
                    Case Command.Credit_Sale, Command.Debit_Sale, Command.EBT_Purchase, _
                         Command.Credit_Sale_with_Gratuity, _
                            Command.Credit_Voice_Auth, Command.Credit_Commercial_Card_Sale
                        m_Command = Command.Gift_Redemption
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    ' Pre-auth keeps its pre-auth meaning by mapping to Gift_PreAuth instead of
                    ' Gift_Redemption.
                    Case Command.Credit_Pre_Auth
                        m_Command = Command.Gift_PreAuth
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Command.Credit_Return, Command.Gift_Refund, Command.Debit_Return, _
                            Command.Credit_Commercial_Card_Return, Command.EBT_Food_Stamp_Return
                        ' For gift returns, Config.isVFBrands picks Gift_Add_Value; otherwise
                        ' Gift_Refund is used.
                        If Config.isVFBrands() Then
                            m_Command = Command.Gift_Add_Value
                        Else
                            m_Command = Command.Gift_Refund
                        End If
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command changed to " & m_Command.ToString)
                    Case Else
                        objLog.LogText("Charge.ChComm", LogLevels.Informational, DebugLevels.Detailed, "Command did not change")
                End Select
        End Select
        ' Runs after every mapping, including the unchanged cases, so the requirements always
        ' follow the final m_Command.
        SetRequirements()
    End Sub

    ''' <summary>
    ''' Acts only on the Mx830, Mx880, Mx850, Mx870 and Mx860, only when b_SignatureRequired is set,
    ''' and only for an APPROVED, CAPTURED or STORED result. Any other device or result leaves the
    ''' method without prompting.
    ''' </summary>
    Private Sub PromptForSignature()
        Try
            If m_Device <> DeviceType.ppdVerifone_Mx830 And m_Device <> DeviceType.ppdVerifone_Mx880 And _
                        m_Device <> DeviceType.ppdVerifone_Mx850 And Device <> DeviceType.ppdVerifone_Mx870 And Device <> DeviceType.ppdVerifone_Mx860 Then Exit Sub
            If Not b_SignatureRequired Then Exit Sub
            If GetResult.ToUpper = "APPROVED" Or GetResult.ToUpper = "CAPTURED" Or GetResult.ToUpper = "STORED" Then
                ' The transaction's TroutD goes with the signature request. A False return covers
                ' both the customer pressing clear and the timeout.
                If Not PinPad.RequestCustomerSignature(m_SwipeTimeout, GetTroutD) Then
                    If m_PerformFailedSigReversal Then
                        ' When failed-signature reversals are on, the approved transaction is
                        ' voided through IssueReversal. With reversals off, the approval stands
                        ' and the miss is only logged.
                        IssueReversal(GetTroutD)
                    Else
                        objLog.LogText("Charge.PmtSig", LogLevels.Informational, DebugLevels.Detailed, _
                        "Customer hit clear or signature timedout.  Reversals were turned off so transaction was succesful")
                    End If
                    If IsInitialized = True Then
                        PinPad.ResetPinPad("Thank you", DisplayOptions.Warning)
                    End If

                Else
                    objLog.LogText("Charge.PmtSig", LogLevels.Informational, DebugLevels.Detailed, _
                                    "Signature received")
                    If IsInitialized = True Then
                        PinPad.ResetPinPad("Thank you", DisplayOptions.Warning)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception becomes error 20 with the exception message, and the pad is reset so
            ' it does not stay on the signature screen.
            Globals.g_ErrorCode = 20
            Globals.g_ErrorDesc = ex.Message
            If IsInitialized = True Then
                PinPad.ResetPinPad("Thank you", DisplayOptions.CenterDisplay)
            End If
            objLog.LogText("Process", LogLevels.Error, DebugLevels.Major, Globals.g_ErrorDesc)
        End Try
    End Sub

    ''' <summary>
    ''' A standalone signature prompt with no TroutD and no reversal. It returns True only when the
    ''' pad reports a signature.
    ''' </summary>
    Function PromptForCustomerSignature() As Boolean
        Dim Timeout As Integer
        ' A comparison with Nothing on a numeric field means zero, so a zero or unset swipe
        ' timeout falls back to 120.
        If m_SwipeTimeout <> Nothing Then
            Timeout = m_SwipeTimeout
        Else
            Timeout = 120
        End If
        If Not PinPad.RequestCustomerSignature(Timeout, String.Empty) Then
            'Customer hit clear or signature timedout
            objLog.LogText("Charge.PFCS", LogLevels.Informational, DebugLevels.Detailed, _
                    "Customer hit clear or signature timedout.  Reversals were turned off so transaction was succesful")
            If IsInitialized = True Then
                PinPad.ResetPinPad("Thank you", DisplayOptions.Warning)
            End If
            ' A cancel code already set is kept. Otherwise the failure is recorded as
            ' Customer_Interogation_Error.
            If Globals.g_ErrorCode = Errors.Process_Cancelled_by_User Then
                Return False
            Else
                Globals.g_ErrorCode = Errors.Customer_Interogation_Error
                Globals.g_ErrorDesc = "Customer hit clear or signature timedout"
                Return False
            End If
        Else
            objLog.LogText("Charge.PFCS", LogLevels.Informational, DebugLevels.Detailed, _
                            "Signature received")
            If IsInitialized = True Then
                PinPad.ResetPinPad("Thank you", DisplayOptions.Warning)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Voids the given TroutD by reusing Process. ClearProps runs first so fields left from the
    ''' approved sale are not sent with the void. The parameter is untyped and is used both as
    ''' m_TroutD and in the message text.
    ''' </summary>
    Private Sub IssueReversal(ByVal troutd)
        ClearProps()
        m_TroutD = troutd
        m_Command = Command.Credit_Void
        ' The cancel code is set before Process runs, and the description is chosen after it from
        ' whether Process returned True.
        Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
        If Not Process() Then
            Globals.g_ErrorDesc = "The customer hit the cancel button on the device or the device timeout occured waiting for a signature.  " & _
                    "An void was issued for TroutD " & troutd & " but the reversal failed.  Please issue a reversal or void on this transaction"
        Else
            Globals.g_ErrorDesc = "The customer hit the cancel button on the device or the device timeout occured waiting for a signature.  " & _
                    "A reversal was sent to the server and was sucessful.  Please retry the transaction"
        End If
        objLog.LogText("Charge.IR", LogLevels.Error, DebugLevels.Major, Globals.g_ErrorDesc)
        ' The Err event is raised whether or not the void succeeded, so the client hears about the
        ' missed signature in both cases.
        RaiseEvent Err()
    End Sub

    Private Sub StoreSignatureAtServer()

    End Sub

    ''' <summary>
    ''' Runs the combined tip, surcharge and cashback confirmation on the pad. It then copies what
    ''' the customer entered back into the gratuity and cashback fields and re-sums the amounts.
    ''' </summary>
    Private Function ProcessConfirmation() As Boolean
        '<summary>
        'Feature: Charge
        'Prompts the customer to confirm the transaction data before we send it to the server this includes tip, surcharge, & cashback
        '</summary>

        Dim returnValue As Boolean = False
        ' Debit voids and returns skip the confirmation and return True.
        If m_Command = Command.Debit_Void Or m_Command = Command.Debit_Return Then
            'Void does not require customer intrac
            Return True
        End If

        With PinPad
            ' A debit sale with no tip, no surcharge confirmation and no cashback prompt has
            ' nothing to confirm, so it returns True without calling the pad.
            If m_Command = Command.Debit_Sale Then
                If Not m_PromptForTip Then
                    If Not m_PromptForSurchargeConfirmation Then
                        If Not PromptForCashback Then
                            'Debit Sale is just a credit card swipe so we don't need the customers confirmation
                            Return True
                        End If
                    End If
                End If
            End If

            ' With no surcharge amount there is nothing to confirm, so the surcharge prompt is
            ' turned off before the pad call.
            If m_Surcharge = String.Empty Then
                m_PromptForSurchargeConfirmation = False
            End If
            'If the Confirmation fails we will exit and return false.  False will notify PCI that the confirmation
            'was unsuccesful.  Most likely due to the user hitting the cancel button or a timeout.  PCI will then handle 
            'the event
            returnValue = .ConfirmTransData(m_Amount, m_LanguageCode, m_PromptForTip, m_PromptForSurchargeConfirmation, PromptForCashback, m_Surcharge, m_SwipeTimeout)

            ' A surcharge flag of "0" while surcharge confirmation is on overrides a True result
            ' from ConfirmTransData. The transaction then fails as a user cancel.
            If .GetSurchargeFlag = "0" And PromptForSurchargeConfirmation Then
                'Customer rejected the surcharge
                Globals.g_ErrorCode = Errors.Process_Cancelled_by_User
                Globals.g_ErrorDesc = "Customer rejected the surcharge amount"
                objLog.LogText("Charge.ProCC", LogLevels.Error, DebugLevels.Major, _
                "Error Event Fired.  Error: " & Globals.g_ErrorCode & ", ErrorDesc: " & Globals.g_ErrorDesc)
                If IsInitialized = True Then
                    PinPad.ResetPinPad(m_DisplayString, DisplayOptions.Warning)
                End If
                returnValue = False
            End If

            'We want to capture what the customer actually hit
            If .GetTipAmount <> String.Empty AndAlso .GetTipAmount.Length > 1 Then
                ' The pad returns the tip as digits with an implied two decimals, so a point is
                ' inserted two places from the end: "1250" becomes "12.50" and "50" becomes ".50".
                ' A single digit such as "5" is ignored by the length check.
                m_GratuityAmount = .GetTipAmount.Insert(.GetTipAmount.Length - 2, ".")
                m_EnteredTipAmount = m_GratuityAmount
            End If
            'We want to capture what the customer actually hit
            If .GetCashBackAmount <> String.Empty AndAlso .GetCashBackAmount.Length > 1 Then
                ' Cashback uses the same rule: "2000" becomes "20.00". An empty or one-digit reply
                ' leaves m_Cashback as it was.
                m_Cashback = .GetCashBackAmount.Insert(.GetCashBackAmount.Length - 2, ".")
                m_EnteredCashback = m_Cashback
            End If
            ' The amounts are re-summed even when confirmation failed, so the fields reflect
            ' whatever the pad returned.
            SumAmounts()
        End With

        Return returnValue
    End Function

End Class
End Namespace
