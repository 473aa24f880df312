' Runs one payment transaction from start to finish and returns whether a reply came back and was
' parsed. First it copies the class's settings into the engine object: PCC for PCCharge, or RiTA
' for RiTA_PAYware and IPCharge. It then validates amounts, merchant data and communication data.
' Card data comes either from values the caller already set or from a swipe, which it waits for
' from an OPOS reader, a USB reader or the pin pad. Depending on the device it next runs customer
' prompts, the Interac debit path or pin entry, maps m_Command to an engine action, builds the XML
' request and sends it through Comm, with passthrough retries, secondary URL retries and dial
' backup. The reply is parsed by the same engine object. The flags b_cancelled and b_CardSwiped
' are checked at several points, and the Finally block returns Payment_Status to Idle on every
' exit.
Option Explicit On

Imports System.Threading
Imports SIM.Hid.Net
Imports SIM.Hid.Net.USB

Imports SIM.OPOSHandler
Imports System.IO.Ports

Namespace SIM
Partial Public Class Charge

#Region "Public Methods"
    ''' <summary>
    ''' Returns True only when a reply passes the check after sending and the engine object then
    ''' parses it; every earlier exit returns False. Most of those exits first set g_ErrorCode and
    ''' g_ErrorDesc and reset the pin pad when it is initialized. The raw reply is kept in
    ''' m_XMLResponse for later reads. An exception is rethrown to the caller once the Finally block
    ''' has run.
    ''' </summary>
    Public Function Process() As Boolean
        objLog.LogText("Charge.Process", 2, 2, "Enter")

        ' cardRDYTimer holds the swipe deadline. z and k bound and count the send retry loops. z
        ' is shared by the passthrough loop and the URL retry loop, so a value left by the first
        ' loop can still be in z when the second starts.
        Dim cardRDYTimer As Date
        Dim response As String = String.Empty
        Dim xml As String = String.Empty
        Dim i As Integer
        Dim k As Integer
        Dim z As Integer
        Dim timestart As Date
        Dim sendStart As Date

        ' Assigning the function name sets the value returned when execution reaches End Function.
        ' It stays False until the reply check near the end sets it to True. Explicit Return
        ' statements bypass it.
        Process = False

        ' Both flags are cleared so that a cancel or a read error left over from a previous
        ' transaction cannot end this one. b_CardSwiped is not cleared here, so a swipe recorded
        ' before this call can still be used through the jump to CardReady further down.
        b_cancelled = False
        b_SwipeReadError = False

        ' Payment_Status stays Processing for the whole call. The Finally block sets it back to
        ' Idle on every exit, including each early Return and a rethrown exception, because VB
        ' runs Finally whenever Return leaves a Try block.
        Me.Payment_Status = Payment_State.Processing
        ' timestart is read only in the Finally block, to log the total elapsed time of the call.
        timestart = Now

        objLog.LogText("Process", 1, 1, "******************************Transaction Started******************************")


        Try

            'Need to set all properties after declaring object w/o Set statement.
            'This will make transition easier next time
            Select Case Me.PaymentEngine

                ' Every PCCharge setting is copied into PCC before any validation, so PCC holds
                ' these values even when the call later fails a check. Amounts, card data and the
                ' action code are not set here. They are copied only after card acquisition and
                ' pin entry, just before the XML is built.
                Case PaymentSoftware.PCCharge
                    'PCCharge
                    With PCC

                        .MerchantNumber = m_MerchantNumber
                        .Processor = m_Processor
                        .Ticket = m_Ticket
                        .TroutD = m_TroutD
                        .User = m_UserID
                        .UserPW = m_UserPW

                        .AmxChargeDescription = m_AmxChargeDescription
                        .AmxDescription1 = m_AmxDescription1
                        .AmxDescription2 = m_AmxDescription2
                        .AmxDescription3 = m_AmxDescription3
                        .AmxDescription4 = m_AmxDescription4
                        .AuthCode = m_AuthCode
                        .Billpay = m_Billpay
                        .CommercialCardFlag = m_CommercialCardFlag
                        .CustCode = m_CustCode
                        .DestZipCode = m_DestZipCode
                        .DriverID = m_DriverID
                        .DriverPin = m_DriverPin
                        .EstGratuityAmount = m_EstimatedGratuity
                        .IDNumber = m_IDNumber
                        .ItemID = m_ItemID
                        .MCSC = m_MCSC
                        .MCSN = m_MCSN
                        .Multi = m_Multi
                        .Odometer = m_Odometer
                        .Offline = m_Offline
                        .OrigPurchData = m_OrigPurchData
                        .PeriodicPayment = m_PeriodicPayment
                        .PrintReceipts = m_PrintReceipts
                        .ProductDetailAmountXX = m_ProductDetailAmountXX
                        .ProductDetailCode = m_ProductDetailCode
                        .ProductDetailCount = m_ProductDetailCount
                        .ProductDetailQuantityXX = m_ProductDetailQuantityXX
                        .Reference = m_Reference
                        .RestrictionCode = m_RestrictionCode
                        .Store = m_Store
                        .Street = m_Street
                        .TaxAmt = m_TaxAmt
                        .TaxExempt = m_TaxExempt
                        .TransID = m_TransID
                        .Vehicle = m_Vehicle
                        .CardPresent = m_PresentFlag

                        .ServerID = m_ServerID

                        .PromoCode = m_PromoCode
                        .IndType = m_IndType
                        .GiftPin = m_GiftPin
                        .GiftUnits = m_GiftUnits
                        .GiftSeqNum = m_GiftSeqNum
                        .SourceAcctNum = m_SourceAcctNum
                        .PartialRedemptionFlag = m_PartialRedemptionFlag
                        .LoyaltyFlag = m_LoyaltyFlag
                        .RefundFlag = m_RefundFlag
                        .VirtualGiftCardFlag = m_VirtualGiftCardFlag
                        .TotalNumCards = m_TotalNumCards
                        .EBTVoucherNum = m_EBTVoucherNum
                        .FSA = m_FSA
                        .AMOUNTHEALTHCARE = m_HealthCareAmount
                        .AMOUNTPRESCRIPTION = m_PrescriptionAmount
                        .AMOUNTVISION = m_VisionAmount
                        .AMOUNTCLINIC = m_ClinicAmount
                        .AMOUNTDENTAL = m_DentalAmount
                        .AMOUNTTRANSIT = m_TransitAmount
                        .AMOUNTCOPAY = m_CoPayAmount
                        .CheckType = m_CheckType
                        .CustomerName = m_CustomerName
                        .CustomerCity = m_CustomerCity
                        .CustomerStreet = m_CustomerStreet

                        .CheckReaderCode = m_CheckReaderCode
                        .MICR = m_MICR
                        .MICRReaderStatus = m_MICRReaderStatus

                        .State = m_State
                        .License = m_License
                        .DLTrack2 = m_DLTrack2
                        .ABANumber = m_ABANumber
                        .PhoneNumber = m_PhoneNumber
                        .DOB = m_DOB
                        .CheckNUmber = m_CheckNUmber
                        .ManagerNumber = m_ManagerNumber
                        .CashierNUmber = m_CashierNUmber
                        .Force = m_ForceFlag

                        ' PCC takes the EBT type as a single letter: Cash_Benefits gives "C" and
                        ' Food_Stamp gives "F". Any other m_EBTType value leaves .EBTType as it
                        ' already was.
                        If m_EBTType = EBT_Type.Cash_Benefits Then
                            .EBTType = "C"
                        ElseIf m_EBTType = EBT_Type.Food_Stamp Then
                            .EBTType = "F"
                        End If

                    End With
                ' RiTA serves both RiTA_PAYware and IPCharge, so both engines receive the same
                ' properties. The one exception is VSPTrans, which is copied only for
                ' RiTA_PAYware.
                Case PaymentSoftware.RiTA_PAYware, PaymentSoftware.IPCharge
                    'RiTA
                    With RiTA

                        .CTroutD = m_CTroutD
                        .ClientID = m_ClientID
                        .MerchantKey = m_MerchantKey
                        .PinBlock = m_PinBlock
                        .Ticket = m_Ticket
                        .TroutD = m_TroutD
                        .UserID = m_UserID
                        .UserPW = m_UserPW

                        .OfflineManagerID = m_OfflineManagerID
                        .OfflineManagerPW = m_OfflineManagerPW

                        .AmxChargeDescription = m_AmxChargeDescription
                        .AmxDescription1 = m_AmxDescription1
                        .AmxDescription2 = m_AmxDescription2
                        .AmxDescription3 = m_AmxDescription3
                        .AmxDescription4 = m_AmxDescription4
                        .AuthCode = m_AuthCode
                        .CustCode = m_CustCode
                        .DestZipCode = m_DestZipCode
                        .ItemID = m_ItemID
                        .MCSC = m_MCSC
                        .MCSN = m_MCSN
                        .Multi = m_Multi

                        .Street = m_Street
                        .TaxAmt = m_TaxAmt
                        .CustomerIPAddress = m_CustomerIP
                        .CustomerPhone = m_CustomerPhone
                        .IssueNumber = m_IssueNumber
                        .StartDate = m_StartDate

                        .PurchaseID = m_PurchaseID
                        .CashierNum = m_CashierNum
                        .Force = m_ForceFlag

                        .EstGratuityAmount = m_EstimatedGratuity
                        .Quasicash = m_Quasicash
                        .BusinessDate = m_BusinessDate
                        .CardIDCode = m_CardIDCode
                        .COL1 = m_Col1
                        .COL2 = m_Col2
                        .COL3 = m_Col3
                        .BatchTraceID = m_BatchTraceID
                        .CVV2RespType = m_CVV2RespType
                        .CustomerCity = m_CustomerCity
                        .CustomerState = m_CustomerState
                        .CustomerLastName = m_CustomerLastName
                        .CustomerFirstName = m_CustomerFirstName
                        .StatementDescription = m_StatementDesc
                        .StatementInfo = m_StatementInfo
                        .StatmentName = m_StatementName
                        .PhoneType = m_PhoneType
                        .POSAuthSrc = m_POSAuthSrc
                        .POSCapability = m_POSCapability
                        .POSCardID = m_POSCardID
                        .POSEntryMode = m_POSEntryMode
                        .PostType = m_PostType
                        .ReturnACI = m_ReturnACI
                        .ValidCode = m_ValidCode
                        .Installment = m_Installment
                        .Recurring = m_Recurring
                        .ECommGoodsInd = m_EcommGoodsInd
                        .BeverageAmount = m_BeverageAmount
                        .ShiftID = m_ShiftID
                        .BankNetDate = m_BankNetDate
                        .MCC = m_MCC

                        .ServerID = m_ServerID
                        .RefTroutD = m_RefTroutD

                        ' The same b_UseTIMPassthrough flag is copied into Comm further down. It
                        ' also decides whether the send is repeated in the passthrough retry loop.
                        .UseTIMPassthrough = b_UseTIMPassthrough

                        .RBAccount = m_RBAccount
                        .RBContractID = m_RBContractID
                        .RBCustomerID = m_RBCustomerID
                        .RBEmail = m_RBEmail

                        .OrigPurchData = m_OrigPurchData
                        .Billpay = m_Billpay
                        .Offline = m_Offline

                        If Me.PaymentEngine = PaymentSoftware.RiTA_PAYware Then
                            .VSPTrans = m_VSPTrans
                        End If
                        .EmpNum = m_EmpNum
                        .TranSeqFlag = m_TranSeqFlag
                        .TotalNumCards = m_TotalNumberCards
                        .GiftSeqNum = m_GiftSeqNum

                        .GiftTranID = m_GiftTranID
                        .CDD = m_CDD
                        .GiftSecurityCode = m_GiftSecurityCode

                        .LaneNum = m_LaneNum
                        .ClerkNum = m_ClerkNum
                        .TransactionCode = m_TransactionCode
                        .OrigSeqNum = m_OrigSeqNum
                        .TotalNumCards = m_TotalNumCards
                        .Surcharge = m_Surcharge
                        .FirstName = m_FirstName
                        .LastName = m_LastName
                        .Payee = m_Payee

                        .CustomerAddress = m_CustomerAddress
                        .CustomerAddress2 = m_CustomerAddress2
                        .CustomerAcctType = m_CustomerAcctType
                        .ACHType = m_ACHType
                        .CustomerStreet = m_CustomerStreet
                        .CustomerStreet2 = m_CustomerStreet2
                        .Suffix = m_Suffix
                        .PhoneNumberType = m_PhoneNumberType
                        .CustomerIDType = m_CustomerIDType
                        .CustomerIDNum = m_CustomerIDNum
                        .CustomerIDDay = m_CustomerIDDay
                        .CustomerIDMonth = m_CustomerIDMonth
                        .CustomerIDYear = m_CustomerIDYear
                        .CheckNum = m_CheckNUmber
                        .ABANum = m_ABANumber

                        .DCCIndicator = m_DCCIndicator
                        .DCCCustomerCurrency = m_DCCCustomerCurrency
                        .DCCExponent = m_DCCExponent
                        .DCCRate = m_DCCRate
                        .DCCCustomerAmount = m_DCCCustomerAmount
                        .Modifier = m_Modifier
                        .SaleType = m_SaleType
                        .OtherName = m_OtherName
                        .CustomerCountry = m_CustomerCountry

                        .DeviceKey = m_DeviceKey

                        .PartialRedemptionFlag = m_PartialRedemptionFlag

                        .ClerkID = m_ClerkID
                        .CardCost = m_CardCost
                        .User2 = m_User2
                        .User1 = m_User1
                        .ProductCode1 = m_ProductCode1
                        .ProductCode2 = m_ProductCode2
                        .ProductCode3 = m_ProductCode3
                        .ProductCode4 = m_ProductCode4
                        .ProductCode5 = m_ProductCode5
                        .TargetEMBNum = m_TargetEMBNum
                        .Escheatable = m_Escheatable
                        .LocalLockID = m_LocalLockID

                        .EchoBack = m_EchoBack

                        .LoyaltyTokenID = m_LOY_TokenID

                        .StoreID = m_StoreID

                        .LPBusinessDate = m_LP_BusinessDate
                        .LossPreventionMasterKey = m_LP_MasterKey
                        .LossPreventionMasterResellerID = m_LP_MasterResellerID
                        .LossPreventionTokenGroupID = m_LP_TokenGroupID
                        .LossPreventionMaxRecords = m_LP_MaxRec
                        .LossPreventionCutOffDate = m_LP_CODT
                        .LossPreventionSFMinTKCount = m_LP_SF_MinTKCount
                        .LossPreventionSFThruDate = m_LP_SF_ThruDate
                        .LossPreventionSFFromDate = m_LP_SF_FromDate
                        .LossPreventionSFReseller = m_LP_SF_Reseller
                        .LossPreventionSFClientID = m_LP_SF_ClientID
                        .LossPreventionSFDateType = m_LP_SF_DateType

                        .AmountHealthCare = m_HealthCareAmount
                        .AmountPrescription = m_PrescriptionAmount
                        .AmountVision = m_VisionAmount
                        .AmountClinic = m_ClinicAmount
                        .AmountDental = m_DentalAmount
                        .PartialAuth = m_PartialAuth

                        ' SerialNum and DeviceType are sent only when m_SerialNum is set. An
                        ' explicit m_DeviceType string is used as given; otherwise the model name
                        ' comes from m_Device. For example, ppdVerifone_Vx810_Duet maps to
                        ' "VX810", just as ppdVerifone_Vx810 does. A device not listed in the
                        ' Select leaves .DeviceType unchanged.
                        If String.IsNullOrEmpty(m_SerialNum) = False Then
                            .SerialNum = m_SerialNum
                            If String.IsNullOrEmpty(m_DeviceType) = False Then
                                .DeviceType = m_DeviceType
                            Else
                                Select Case m_Device
                                    Case DeviceType.ppdVerifone_Mx830
                                        .DeviceType = "MX830"
                                    Case DeviceType.ppdVerifone_Mx850
                                        .DeviceType = "MX850"
                                    Case DeviceType.ppdVerifone_Mx870
                                        .DeviceType = "MX870"
                                    Case DeviceType.ppdVerifone_Mx860
                                        .DeviceType = "MX860"
                                    Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                                        .DeviceType = "VX810"
                                    Case DeviceType.ppdVerifone_Mx880
                                        .DeviceType = "MX880"
                                    Case DeviceType.ppdVerifone_VSP200
                                        .DeviceType = "VSP200"
                                    Case DeviceType.ppdVerifone_Mx760
                                        .DeviceType = "MX760"
                                    Case DeviceType.ppdVerifone_Vx700
                                        .DeviceType = "VX700"
                                    Case DeviceType.ppdVerifone_POSAPP
                                        .DeviceType = "POSAPP"
                                End Select
                            End If
                        End If

                        ' Signature data goes out only when m_SignatureData is non-empty. The MIME
                        ' string then comes from m_MimeType: bmp, tiff and png map to their own
                        ' image types, and any other value falls to "image/jpg".
                        If m_SignatureData <> String.Empty Then
                            .SignatureData = m_SignatureData
                            Select Case m_MimeType
                                Case Mime_Type.bmp
                                    .MimeType = "image/bmp"
                                Case Mime_Type.tiff
                                    .MimeType = "image/tiff"
                                Case Mime_Type.png
                                    .MimeType = "image/png"
                                Case Else
                                    .MimeType = "image/jpg"
                            End Select
                        End If

                        .EBTVoucherNum = m_EBTVoucherNum
                        ' RiTA takes the full EBT type names, unlike the one-letter codes used for
                        ' PCC above. Any other m_EBTType leaves .EBTType unchanged.
                        If m_EBTType = EBT_Type.Cash_Benefits Then
                            .EBTType = "CASH_BENEFITS"
                        ElseIf m_EBTType = EBT_Type.Food_Stamp Then
                            .EBTType = "FOOD_STAMP"
                        End If

                    End With
            End Select

            ' SetRequirements runs after both engine objects are filled and before any validation.
            ' The log level and the size limit are applied only after it, so the entry and start
            ' lines already written in this call used the earlier log settings.
            SetRequirements()

            objLog.LoggingLevel = m_LoggingLevel
            objLog.MaxLogSize = m_MaxLogSize

            'Validate Amount
            If m_Amount <> String.Empty Then
                ' Each amount is checked only when non-empty, so an empty amount passes. Amount,
                ' cashback and gratuity failures all share error 19 and ERR_INVALID_AMOUNT, so
                ' only the log text tells them apart. A failing check resets the pin pad to
                ' m_DisplayString only when IsInitialized is True.
                If VerifyAmountFormat(m_Amount) = False Then
                    g_ErrorCode = 19
                    g_ErrorDesc = ERR_INVALID_AMOUNT
                    objLog.LogText("Process", 0, 0, "ERROR 19: Invalid Amount")
                    If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Me.Payment_Status = Payment_State.Idle
                    Return False
                End If
            End If

            'Validate Cashback
            If m_Cashback <> String.Empty Then
                If VerifyAmountFormat(m_Cashback) = False Then
                    g_ErrorCode = 19
                    g_ErrorDesc = ERR_INVALID_AMOUNT
                    objLog.LogText("Process", 0, 0, "ERROR 19: Invalid Cashback Amount")
                    If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Me.Payment_Status = Payment_State.Idle
                    Return False
                End If
            End If

            'Validate Gratuity Amount
            If m_GratuityAmount <> String.Empty Then
                If VerifyAmountFormat(m_GratuityAmount) = False Then
                    g_ErrorCode = 19
                    g_ErrorDesc = ERR_INVALID_AMOUNT
                    objLog.LogText("Process", 0, 0, "ERROR 19: Invalid Gratuity Amount")
                    If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Me.Payment_Status = Payment_State.Idle
                    Return False
                End If
            End If

            ' The merchant check runs after the amount checks and before the communication check.
            ' Their failures are reported as codes 22 and 24 respectively, with the same pin pad
            ' reset and return as the amount errors.
            If VerifyProcessorData() = False Then
                g_ErrorCode = 22
                g_ErrorDesc = ERR_MERCHANT_ACCOUNT
                objLog.LogText("Process", 0, 0, "ERROR 22: Invalid Merchant Information")
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            If ValidateCommuncationData() = False Then
                g_ErrorCode = 24
                g_ErrorDesc = ERR_COMM_DATA
                objLog.LogText("Process", 0, 0, "ERROR 24: Invalid Communication Information")
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            objLog.LogText("Process", 2, 2, "Finished validation")

            ' b_cancelled was cleared at the start of this call and is never set inside this
            ' method. It can be True here only if it changed while the calls above ran. The same
            ' check is repeated inside the swipe wait, after card handling, before pin entry and
            ' just before sending. After that last check, a cancel no longer stops the
            ' transaction.
            If b_cancelled Then
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            objLog.LogText("Process", 1, 1, "Transaction Type: " & m_Command.ToString)

            ' Only the commands listed here go through card acquisition. Every other command, such
            ' as Credit_Void, the post auths, batch and check commands, goes straight to the
            ' device-specific steps with whatever card data is already set.
            Select Case m_Command

                Case Command.Credit_Sale, Command.Credit_Return, Command.Credit_Pre_Auth, Command.Credit_Commercial_Card_Sale, Command.Credit_Commercial_Card_Return, _
                    Command.Credit_Sale_with_Gratuity, Command.Gift_Balance_Inquiry, Command.Gift_Redemption, Command.Gift_Register, Command.Gift_Add_Value, _
                    Command.Gift_Activate, Command.Debit_Sale, Command.Debit_Return, Command.Debit_Void, Command.Debit_Sale_Recovery, Command.EBT_Inquiry, _
                    Command.EBT_Cash_Withdrawal, Command.EBT_Food_Stamp_Purchase, Command.EBT_Food_Stamp_Return, Command.EBT_Purchase, Command.Gift_Deactivate, _
                    Command.Gift_Refund, Command.Gift_Balance_Adjustment, Command.Credit_Voice_Auth, Command.Gift_PreAuth, Command.Loss_Prevention_Token_Inquiry, Command.Loss_Prevention_Token_Registration_Inquiry, _
                    Command.Loss_Prevention_Token_Registration

                    ' These branches are tried in order and the first match wins. The first three
                    ' are empty, so no card data is gathered for three cases: a Debit_Void on a
                    ' device other than the three Interac models, any command with m_RefTroutD
                    ' set, and an IPCharge Credit_Return that already has m_TroutD. For IPCharge
                    ' with m_IDT_TD set, the card number and track are blanked so only IDT_TD
                    ' reaches the request.
                    If m_Command = Command.Debit_Void And Not m_Device = DeviceType.ppdVerifone_SC5000_Interac _
                        And Not m_Device = DeviceType.ppdVerifone_Vx810_Interac And Not m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Then

                    ElseIf String.IsNullOrEmpty(m_RefTroutD) = False Then
                        'Only used with PAYware Connect transactions on a void, else.

                    ElseIf PaymentEngine = PaymentSoftware.IPCharge And m_Command = Command.Credit_Return And Not String.IsNullOrEmpty(m_TroutD) Then

                    ElseIf PaymentEngine = PaymentSoftware.IPCharge And Not String.IsNullOrEmpty(m_IDT_TD) Then
                        m_Card = String.Empty
                        m_Track = String.Empty

                    ElseIf m_Card <> String.Empty Or m_Track <> String.Empty Then

                        ' On this path the caller supplied the card number, the track or both.
                        ' When only the track is present, GetParseData receives it before m_Card
                        ' is handed to the pin pad. When both are set, the track is not parsed
                        ' here.
                        If m_Card = String.Empty Then GetParseData(m_Track)

                        PinPad.Card = m_Card

                        objLog.LogText("Process", 1, 1, "Card was present at onset of transaction")

                        ' A failed VerifyCreditCard returns False without setting g_ErrorCode in
                        ' this method and without resetting the pin pad.
                        If b_CheckCard = True Then
                            If VerifyCreditCard(m_Card) = False Then
                                Payment_Status = Payment_State.Idle
                                Return False
                            End If
                        End If

                        ' The BIN lookup runs only when it is enabled and the address, port and
                        ' track are all non-empty; a card number alone does not trigger it. A
                        ' non-empty card type is passed to ChangeCommand together with m_Command.
                        ' Any change it makes to m_Command carries into the action code chosen
                        ' below.
                        If b_EnableBinManager = True Then
                            If String.IsNullOrEmpty(m_BinManagerIPAddress) = False And String.IsNullOrEmpty(m_BinManagerPort) = False And String.IsNullOrEmpty(m_Track) = False Then
                                With Bin
                                    .Card = m_Card
                                    .IPAddress = m_BinManagerIPAddress
                                    .Port = m_BinManagerPort
                                    .SSL = m_BinManagerSSL
                                    .SSLCertificate = m_BinManagerSSLCertificate

                                    m_CardType = .GetCardType

                                    If String.IsNullOrEmpty(m_CardType) = False Then ChangeCommand(m_CardType, m_Command)

                                End With
                            End If
                        End If

                    Else
                        'do not have track 2 nor card.  Must now wait for a swipe
                        ' unless we already have a request in place from a previous swipe,
                        ' then, it's pointless to request another swipe.
                        objLog.LogText("Process", 1, 1, "Do not have track data or card.  Waiting on swipe from device")
                        ' The deadline is m_SwipeTimeout seconds from now; for example, 30 gives
                        ' Now plus 30000 ms. With 0 the deadline is already reached, so the wait
                        ' loop makes one pass and ends unless a swipe is flagged during that pass.
                        cardRDYTimer = Now.AddMilliseconds(m_SwipeTimeout * 1000)

                        ' If a swipe was already flagged, no new swipe is requested. The jump
                        ' lands on the wait loop, which ends at once because b_CardSwiped is True,
                        ' and the stored swipe data is then used.
                        If b_CardSwiped = True Then GoTo CardReady

                        ' If we are using an OPOS reader then we need to call the OPOS object to raise the NumLock.  The object will also handle the data events
                        If b_UseOPOSMSR = True AndAlso String.IsNullOrEmpty(m_OPOSMSRName) = False Then
                            If TypeOf OPOSMsr Is OPOSHandler.IOPOSHandler Then

                                With OPOSMsr
                                    If SwipeTimeout = 0 Then
                                        .TimeOut = "10"
                                    Else
                                        .TimeOut = m_SwipeTimeout.ToString
                                    End If
                                    .DeviceName = m_OPOSMSRName
                                    ' The swipe data comes back through the OPOS object's
                                    ' events, which the wait below watches for.
                                    If Not .ActivateMSR(Nothing).Result Then
                                        objLog.LogText("Charge.RequestCardSwipe", 2, 2, "Request card swipe failed")
                                        g_ErrorCode = 20
                                        g_ErrorDesc = "Device Error"
                                        ' This return skips the pin pad reset, but the Finally
                                        ' block still sets Payment_Status to Idle.
                                        Return False
                                    End If
                                End With

                            Else
                                ' No Return follows this error, so control continues into the wait
                                ' loop below without any reader having been activated.
                                g_ErrorCode = 20
                                g_ErrorDesc = "Device Error"
                                objLog.LogText("Charge.RequestCardSwipe", 0, 0, "Invalid device object type.")
                            End If
                        ElseIf b_UseUSBCardReader = True Then
                            ' The USB reader is used only when the OPOS branch did not apply. The
                            ' list index is set first, then the request receives SwipeTimeout.
                            USBHID.USBDeviceListIndex = m_USBDeviceIndex
                            USBHID.RequestCardSwipe(SwipeTimeout)
                        Else
                            ' Every listed MX model, the Vx700 and the VSP200 get the same
                            ' RequestCardSwipe call. Devices not listed only have their display
                            ' changed to "Slide card" and receive no swipe request. The wait below
                            ' then ends only when a flag changes or the deadline passes.
                            Select Case Me.Device
                                Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_Mx870, DeviceType.ppdVerifone_Mx860, _
                                    DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                                    PinPad.RequestCardSwipe(SwipeTimeout)
                                Case DeviceType.ppdVerifone_Vx700
                                    PinPad.RequestCardSwipe(SwipeTimeout)
                                Case DeviceType.ppdVerifone_VSP200
                                    PinPad.RequestCardSwipe(SwipeTimeout)
                                Case DeviceType.ppdVerifone_SC5000_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_Vx810_Duet_Interac
                                    ' For Interac debit commands the KSN is fetched before the
                                    ' swipe when none is set yet, and a failed RequestKSN ends the
                                    ' call with error 29. A KSN that is already present, or any
                                    ' non-debit command, goes straight to the swipe request.
                                    ' Interac devices never take the pin-entry path, so this KSN
                                    ' is not overwritten there.
                                    If (m_Command = Command.Debit_Sale Or m_Command = Command.Debit_Return Or m_Command = Command.Debit_Void) Then
                                        If String.IsNullOrEmpty(m_KSN) Then
                                            If PinPad.RequestKSN() Then
                                                m_KSN = PinPad.GetKSN()
                                            Else
                                                g_ErrorCode = 29
                                                g_ErrorDesc = "Error extracting the CSN"
                                                objLog.LogText("Charge.Interac", 0, 0, g_ErrorDesc)
                                                Return False
                                            End If
                                        End If
                                    End If
                                    PinPad.RequestCardSwipe(SwipeTimeout)
                                Case Else
                                    ' Many devices don't prompt 'Slide card' after a return or void and keep
                                    ' the previous prompt while in read card mode, so change the prompt to 'Slide Card'.
                                    Me.PinPad.RefreshDisplay("Slide card")
                            End Select

                        End If

CardReady:

                        ' The four flags are only read inside this loop, so they must change
                        ' outside it. The order of the checks means a cancel wins over a read
                        ' error, and both win over the deadline. A terminate request returns False
                        ' without logging and without resetting the pin pad.
                        Do While Not b_CardSwiped

                            If b_cancelled Then
                                ' A cancel during the wait resets the pin pad when it is
                                ' initialized and ends the call with the user-cancel error.
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                                objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Me.Payment_Status = Payment_State.Idle
                                Return False
                            End If

                            ' A read error ends the call without setting g_ErrorCode and without
                            ' resetting the pin pad.
                            If b_SwipeReadError = True Then
                                objLog.LogText("Process", 1, 1, "Swipe read error, unable to obtain account data")
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Me.Payment_Status = Payment_State.Idle
                                Return False
                            End If

                            If b_terminate Then Return False

                            ' DoEvents processes pending window messages and Sleep(0) gives up the
                            ' rest of the time slice. Without DoEvents, handlers dispatched
                            ' through this thread's message queue could not run until the loop
                            ' ended, so the flags would never change and the loop would spin until
                            ' the deadline.
                            Application.DoEvents()
                            Thread.Sleep(0)

                            ' The deadline is checked after the flags. If the swipe was flagged
                            ' during the last DoEvents, the loop still exits here, but
                            ' b_CardSwiped is True and the block below treats it as a successful
                            ' swipe.
                            If Now > cardRDYTimer Then
                                Exit Do
                            End If

                        Loop

                        If Not m_Command = Command.Debit_Sale Or Not m_Command = Command.Debit_Return Or Not m_Command = Command.Debit_Void _
                            And Not m_Device = DeviceType.ppdVerifone_SC5000_Interac And Not m_Device = DeviceType.ppdVerifone_Vx810_Interac _
                            And Not m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Then

                            ' After the loop, b_CardSwiped alone decides between using the swipe
                            ' and reporting a timeout.
                            If b_CardSwiped Then

                                objLog.LogText("Process", 1, 1, "Card has been swiped")

                                ' Each field is taken from the swipe only when it is still blank,
                                ' so values the caller set beforehand win over swiped data.
                                If m_Track = String.Empty Then m_Track = GetTrackData()
                                If m_Member = String.Empty Then m_Member = GetMember()
                                If m_Expdate = String.Empty Then m_Expdate = GetExpDate()

                                If m_Device = DeviceType.ppdVerifone_SC5000_Interac _
                                    Or m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Or m_Device = DeviceType.ppdVerifone_Vx810_Interac Then

                                    ' For the three Interac devices, the pin pad's language answer
                                    ' is copied into m_LanguageCode. Any answer other than
                                    ' "English" or "French" leaves it unchanged.
                                    Select Case PinPad.GetLanguageCode
                                        Case "English"
                                            Me.m_LanguageCode = LanguageCode.English
                                        Case "French"
                                            Me.m_LanguageCode = LanguageCode.French
                                    End Select

                                End If

                                ' Clearing the flag here makes the next Process call request a new
                                ' swipe instead of reusing this one through the CardReady jump.
                                b_CardSwiped = False

                                ' The same card check as on the supplied-card path, applied now
                                ' that the card data came from the swipe.
                                If b_CheckCard = True Then
                                    If VerifyCreditCard(m_Card) = False Then
                                        Payment_Status = Payment_State.Idle
                                        Return False
                                    End If
                                End If

                                ' The same BIN lookup as for supplied cards, using the swiped card
                                ' and track. A command changed by ChangeCommand here also affects
                                ' the action chosen below.
                                If b_EnableBinManager = True Then
                                    If String.IsNullOrEmpty(m_BinManagerIPAddress) = False And String.IsNullOrEmpty(m_BinManagerPort) = False And String.IsNullOrEmpty(m_Track) = False Then
                                        With Bin
                                            .Card = m_Card
                                            .IPAddress = m_BinManagerIPAddress
                                            .Port = m_BinManagerPort
                                            .SSL = m_BinManagerSSL

                                            m_CardType = .GetCardType

                                            If String.IsNullOrEmpty(m_CardType) = False Then ChangeCommand(m_CardType, m_Command)

                                        End With
                                    End If
                                End If
                            Else

                                ' A swipe that never arrived ends the call with error 36. The flag
                                ' is cleared here just as it is on the success path.
                                g_ErrorCode = 36
                                g_ErrorDesc = ERR_SWIPE_TIMEOUT
                                objLog.LogText("Process", 0, 0, "Timeout waiting for card swipe")
                                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                                b_CardSwiped = False
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Me.Payment_Status = Payment_State.Idle
                                Return False
                            End If
                        End If

                    End If

            End Select

            ' A cancel that arrived during card handling is caught here, before any device prompts
            ' run.
            If b_cancelled Then
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            ' Customer prompts run only for the listed MX models, the Vx810 and the 1000, and only
            ' when the pin pad is initialized and m_IDT_TD is empty. For any other device, the
            ' PCCharge engine gets SumAmounts instead. A listed device that is not initialized
            ' runs neither.
            If m_Device = DeviceType.ppdVerifone_Mx880 Or m_Device = DeviceType.ppdVerifone_Mx830 Or m_Device = DeviceType.ppdVerifone_Mx850 _
                Or m_Device = DeviceType.ppdVerifone_Mx870 Or m_Device = DeviceType.ppdVerifone_Mx860 Or m_Device = DeviceType.ppdVerifone_Mx760 _
                Or m_Device = DeviceType.ppdVerifone_Vx810 Or m_Device = DeviceType.ppdVerifone_1000 Then

                If IsInitialized = True And String.IsNullOrEmpty(m_IDT_TD) Then
                    If PerformCustomerInterogation() = False Then    'Perform request for CashBack / Gratuity / Surcharge confirmation
                        objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                        Me.Payment_Status = Payment_State.Idle
                        Return False
                    End If
                End If
            Else
                If m_PaymentEngine = PaymentSoftware.PCCharge Then
                    SumAmounts()
                End If
            End If

            ' Interac devices branch off here and never reach the pin-entry block. Credit commands
            ' go through ProcessConfirmation and then continue to the XML build. Debit commands
            ' return whatever ProcessCanadianDebit returns, so the XML build and send below are
            ' skipped for them. Any other command on an Interac device falls through to the XML
            ' build with no confirmation step.
            If m_Device = DeviceType.ppdVerifone_SC5000_Interac Or m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac _
               Or m_Device = DeviceType.ppdVerifone_Vx810_Interac Then

                objLog.LogText("Charge", 1, 1, "Canadian Interac transaction. Transaction Type : " & m_Command.ToString())

                Select Case m_Command

                    Case Command.Credit_Commercial_Card_Sale, Command.Credit_Pre_Auth, Command.Credit_Voice_Auth, _
                         Command.Credit_Sale, Command.Credit_Sale_with_Gratuity, Command.Credit_Commercial_Card_Return, Command.Credit_Return

                        If ProcessConfirmation() = False Then
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Me.Payment_Status = Payment_State.Idle
                            Return False
                        End If

                    Case Command.Debit_Sale, Command.Debit_Return, Command.Debit_Void
                        ' Because of AndAlso, ProcessConfirmation runs only when cashback,
                        ' surcharge or tip prompting is enabled. If it runs and returns False, the
                        ' call ends. Otherwise, including when no prompt is enabled,
                        ' ProcessCanadianDebit decides the result.
                        If (PromptForCashback Or PromptForSurchargeConfirmation Or PromptForTip) AndAlso ProcessConfirmation() = False Then
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Me.Payment_Status = Payment_State.Idle
                            Return False
                        Else
                            Return ProcessCanadianDebit()
                        End If

                End Select

            ElseIf b_PinRequired Then

                ' Pin entry runs only for non-Interac devices when b_PinRequired is set. The pin
                ' pad is given the amount, port, display text, device and card before
                ' PinPad.Process is called.
                objLog.LogText("Process", 1, 1, "Transaction is pin-entry candidate")

                'Set pinpad properties


                If m_PaymentEngine = PaymentSoftware.PCCharge Then
                    ' For PCCharge the pin pad shows DeviceDisplayAmount when it is set, and
                    ' m_Amount otherwise. The other engines always show m_Amount. Only the
                    ' displayed amount differs; the request still carries m_Amount.
                    If String.IsNullOrEmpty(DeviceDisplayAmount) Then
                        PinPad.Amount = m_Amount
                    Else
                        PinPad.Amount = DeviceDisplayAmount
                    End If
                Else
                    PinPad.Amount = m_Amount
                End If

                PinPad.ComPort = m_ComPort
                PinPad.DisplayString = m_DisplayString
                ' CType converts one enum to the other by underlying value. This relies on each
                ' DeviceType member having the same number as its PinPad.DeviceType counterpart.
                PinPad.Device = CType(m_Device, PinPad.DeviceType)
                PinPad.Card = m_Card 'Set this for onguard checking
                ' Serial settings are passed only for the listed models. Other devices keep
                ' whatever serial settings the pin pad already holds.
                Select Case m_Device
                    Case DeviceType.ppdVerifone_1000, DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, _
                        DeviceType.ppdVerifone_Vx810_Duet, DeviceType.ppdVerifone_VSP200, DeviceType.ppdVerifone_Vx700
                        PinPad.Baud = m_Baud
                        PinPad.DataBits = m_DataBits
                        PinPad.Parity = m_Parity
                End Select

                If b_cancelled Then
                    g_ErrorCode = Errors.Process_Cancelled_by_User
                    g_ErrorDesc = INFO_CUST_CANC
                    If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                    objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Me.Payment_Status = Payment_State.Idle
                    Return False
                End If

                'Begin pin entry
                If PinPad.Process() = False Then
                    objLog.LogText("Process", 0, 0, "Pin Entry Failed")
                    If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Me.Payment_Status = Payment_State.Idle
                    Return False
                End If

                objLog.LogText("Charge", 1, 1, "Pin data was entered")

                'Now gather processing information back into this class.
                m_PinBlock = PinPad.GetPinBlock
                ' The pin block and KSN are read back from the pin pad after entry, and they
                ' replace any values set earlier. Both are copied into the engine request fields
                ' below.
                m_KSN = PinPad.GetKSN

                ' The no-pin path shows the same "Processing....." message, so both paths leave it
                ' on screen while the request is built and sent.
                If IsInitialized = True Then PinPad.ResetPinPad("Processing.....", 3)
            Else
                objLog.LogText("Process", 1, 1, "No pin entry necessary")
                If IsInitialized = True Then PinPad.ResetPinPad("Processing.....", 3)
            End If

            'Build Transaction XML
            Select Case m_PaymentEngine

                ' PCCharge actions are fixed code strings chosen by m_Command. For example,
                ' Credit_Sale sends "1" and Debit_Sale sends "41", and some codes are
                ' alphanumeric, such as "0A" for Gift_Deactivate. A command with no entry here,
                ' such as Credit_Completion or Gift_Close, fails with error 25 before anything is
                ' sent.
                Case PaymentSoftware.PCCharge
                    'PCCharge
                    With PCC
                        Select Case m_Command
                            Case Command.Credit_Sale
                                .Action = "1"

                            Case Command.Credit_Return
                                .Action = "2"

                            Case Command.Credit_Void
                                .Action = "3"

                            Case Command.Credit_Pre_Auth
                                .Action = "4"

                            Case Command.Credit_Post_Auth
                                .Action = "5"

                            Case Command.Credit_Void_Return
                                .Action = "6"

                            Case Command.Credit_Void_Post_Auth
                                .Action = "7"

                            Case (Command.Credit_Commercial_Card_Sale)
                                .Action = "8"

                            Case (Command.Credit_Commercial_Card_Return)
                                .Action = "9"

                            Case (Command.Credit_Commercial_Card_Post_Auth)
                                .Action = "10"

                            Case Command.Credit_Gratuity
                                .Action = "13"

                            Case Command.Credit_Sale_with_Gratuity
                                .Action = "14"

                            Case Command.Debit_Sale
                                .Action = "41"

                            Case Command.Debit_Return
                                .Action = "42"

                            Case Command.Debit_Void
                                .Action = "43"

                            Case Command.Debit_Void_Return
                                .Action = "46"

                            Case Command.Debit_Sale_Recovery
                                .Action = "48"

                            Case Command.Debit_Return_Recovery
                                .Action = "49"

                            Case Command.Batch_Inquiry
                                .Action = "30"

                            Case Command.Batch_Settle
                                .Action = "31"

                            Case Command.Gift_Balance_Inquiry
                                .Action = "18"

                            Case Command.Gift_Redemption
                                .Action = "25"

                            Case Command.Gift_Register
                                .Action = "26"

                            Case Command.Gift_Add_Value
                                .Action = "27"

                            Case Command.Gift_Activate
                                .Action = "28"

                            Case Command.Gift_Void
                                .Action = "29"

                            Case Command.Gift_Deactivate
                                .Action = "0A"

                            Case Command.Gift_Refund
                                .Action = "0B"

                            Case Command.Gift_Totals_Inquiry
                                .Action = "0C"

                            Case Command.Gift_Previous_Day_Total
                                .Action = "0D"

                            Case Command.Gift_Balance_with_Lock
                                .Action = "0H"

                            Case Command.Gift_Post_Auth
                                .Action = "0I"

                            Case Command.Gift_Redeem_Points
                                .Action = "0N"

                            Case Command.Gift_Balance_Merge
                                .Action = "0P"

                            Case Command.Gift_Balance_Adjustment
                                .Action = "0Q"

                            Case Command.Gift_Balance_Transfer
                                .Action = "0R"

                            Case Command.Gift_Report_Lost_Stolen
                                .Action = "0S"

                            Case Command.Gift_Cashout
                                .Action = "0T"

                            Case Command.Gift_AddTip
                                .Action = "0U"

                            Case Command.Gift_PreAuth
                                .Action = "0V"

                            Case Command.EBT_Inquiry
                                .Action = "60"

                            Case Command.EBT_Cash_Withdrawal
                                .Action = "61"

                            Case Command.EBT_Food_Stamp_Purchase
                                .Action = "62"

                            Case Command.EBT_Food_Stamp_Return
                                .Action = "63"

                            Case Command.EBT_Cash_Post_Auth
                                .Action = "64"

                            Case Command.EBT_Food_Stamp_Post_Auth
                                .Action = "65"

                            Case Command.EBT_Food_Stamp_Credit_Post_Auth
                                .Action = "66"

                            Case Command.EBT_Cash_Void
                                .Action = "67"

                            Case Command.EBT_Food_Stamp_Void
                                .Action = "68"

                            Case Command.EBT_Food_Stamp_Credit_Void
                                .Action = "69"

                            Case Command.EBT_Purchase
                                .Action = "70"

                            Case Command.EBT_Food_Stamp_Purchase_Recovery
                                .Action = "71"

                            Case Command.EBT_Food_Stamp_Credit_Recovery
                                .Action = "72"

                            Case Command.EBT_Food_Stamp_Post_Auth_Recovery
                                .Action = "73"

                            Case Command.EBT_Cash_Withdrawal_Recovery
                                .Action = "74"

                            Case Command.EBT_Cash_Purchase_Recovery
                                .Action = "75"

                            Case Command.Check_MICR_Verify
                                .Action = "20"

                            Case Command.Check_COD_Phone_Verify
                                .Action = "21"

                            Case Command.Check_Drivers_License
                                .Action = "22"

                            Case Command.Check_Double_ID_Verify
                                .Action = "23"

                            Case Command.Check_MICR_Truncation
                                .Action = "50"

                            Case Command.Check_Manager_Override
                                .Action = "54"

                            Case Command.Check_Void_Check
                                .Action = "24"

                            Case Command.Check_Sale_MICR
                                .Action = "51"

                            Case Command.Check_Void_MICR
                                .Action = "52"

                            Case Command.Check_Force_MICR
                                .Action = "53"

                            Case Command.Check_Settle_MICR
                                .Action = "59"

                            Case Command.Check_ECA_Adjustment
                                .Action = "56"

                            Case Command.Check_ECA_Authroization
                                .Action = "C4"

                            Case Command.Check_ECA_Completion_Accepted
                                .Action = "C5"

                            Case Command.Check_ECA_Completetion_Refused
                                .Action = "C6"

                            Case Command.All_Reversal
                                .Action = "P2"

                            Case Command.PCC_OUX_Query
                                .Action = "X1"

                            Case Command.PCC_OUX_Delete
                                .Action = "X2"

                            Case Else
                                g_ErrorCode = 25
                                g_ErrorDesc = ERR_INVALID_ACTION
                                objLog.LogText("Process", 0, 0, "Invalid Action " & .Action & ".  Action not supported by this payment engine: " & Me.m_PaymentEngine)
                                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Me.Payment_Status = Payment_State.Idle
                                Return False
                        End Select

                        ' Amounts and card data are copied into PCC only now, after card
                        ' acquisition and pin entry have filled them in.
                        .Amount = m_Amount
                        If m_Cashback <> String.Empty Then
                            ' Cashback is sent with two decimals; for example "5" becomes "5.00".
                            ' An empty cashback leaves .Cashback unchanged.
                            .Cashback = FormatNumber(m_Cashback, 2)
                        End If
                        .GratuityAmount = m_GratuityAmount

                        .Track = m_Track
                        .Member = m_Member
                        .Card = m_Card
                        .ExpDate = m_Expdate
                        .PinBlock = m_PinBlock
                        .KSN = m_KSN
                        .CVV2 = m_CVV2
                        .Zip = m_Zip
                        .RFID = m_RFID

                        ' Manual is set from the track alone: "1" when track data is present and
                        ' "0" when it is not.
                        If .Track <> String.Empty Then
                            .Manual = "1"
                        Else
                            .Manual = "0"
                        End If

                        ' BuildPCCXML returns "0" on failure. PCC's own error code and description
                        ' are then copied into the globals.
                        xml = .BuildPCCXML
                        If xml = "0" Then
                            g_ErrorCode = PCC.ErrorCode
                            g_ErrorDesc = PCC.ErrorDescription
                            If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                            objLog.LogText("Process", 0, 0, "Build PCC XML Failure")
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Me.Payment_Status = Payment_State.Idle
                            Return False
                        End If
                    End With
                Case PaymentSoftware.RiTA_PAYware, PaymentSoftware.IPCharge
                    'RiTA
                    With RiTA
                        ' RiTA uses action words, and several commands share one. For example,
                        ' Credit_Sale, Credit_Sale_with_Gratuity, Debit_Sale, Gift_Redemption,
                        ' EBT_Purchase and Check_Sale_MICR all send "SALE". Commands with no entry
                        ' here fail with error 25.
                        Select Case m_Command

                            Case Command.Credit_Sale
                                .Action = "SALE"

                            Case Command.Credit_Sale_with_Gratuity
                                .Action = "SALE"

                            Case Command.Credit_Void, Command.Credit_Void_Return, Command.Credit_Void_Post_Auth
                                .Action = "VOID"

                            Case Command.Credit_Pre_Auth
                                .Action = "PRE_AUTH"

                            Case Command.Credit_Completion
                                .Action = "COMPLETION"

                            Case Command.Credit_Post_Auth
                                .Action = "POST_AUTH"

                            Case Command.Credit_Return
                                .Action = "CREDIT"

                            Case Command.Credit_Voice_Auth
                                .Action = "VOICE_AUTH"

                            Case Command.Credit_Add_Tip
                                .Action = "ADD_TIP"

                            Case Command.Credit_Reset_Tip
                                .Action = "RESET_TIP"

                            Case Command.Credit_Commercial
                                .Action = "COMMERCIAL"

                            Case Command.Credit_Store_Signature
                                .Action = "SIGNATURE"

                            Case Command.Batch_Credit_Settle
                                .Action = "SETTLE"

                            Case Command.Batch_Debit_Settle
                                .Action = "SETTLE"

                            Case Command.Batch_Settle
                                .Action = "SETTLE"

                            Case Command.Batch_Inquiry
                                .Action = "INQUIRY"

                            Case Command.Batch_Local_Settle
                                .Action = "LOCAL_SETTLE"

                            Case Command.Debit_Sale
                                .Action = "SALE"

                            Case Command.Debit_Return
                                .Action = "CREDIT"

                            Case Command.Debit_Void
                                .Action = "VOID"

                            Case Command.Gift_Activate
                                .Action = "ACTIVATE"

                            Case Command.Gift_Block_Activate
                                .Action = "BLOCK_ACTIVATE"

                            Case Command.Gift_Register
                                .Action = "REGISTER"

                            Case Command.Gift_Add_Value
                                .Action = "ADD_VALUE"

                            Case Command.Gift_Redemption
                                .Action = "SALE"

                            Case Command.Gift_Void
                                .Action = "VOID"

                            Case Command.Gift_Balance_Inquiry
                                .Action = "BALANCE"

                            Case Command.Gift_Refund
                                .Action = "CREDIT"

                            Case Command.Gift_Close
                                .Action = "GIFT_CLOSE"

                            Case Command.Gift_PreAuth
                                .Action = "PRE_AUTH"

                            Case Command.Gift_Completion
                                .Action = "COMPLETION"

                            Case Command.Gift_Deactivate
                                .Action = "DEACTIVATE"

                            Case Command.Gift_Decrement
                                .Action = "REMOVE_VALUE"

                            Case Command.Gift_Post_Auth
                                .Action = "POST_AUTH"

                            Case Command.Gift_AddTip
                                .Action = "ADD_TIP"

                            Case Command.Gift_Cashout
                                .Action = "GIFT_CLOSE"

                            Case Command.EBT_Purchase
                                .Action = "SALE"

                            Case Command.EBT_Food_Stamp_Return
                                .Action = "CREDIT"

                            Case Command.EBT_Cash_Post_Auth, Command.EBT_Food_Stamp_Post_Auth
                                .Action = "POST_AUTH"

                            Case Command.EBT_Inquiry
                                .Action = "BALANCE"

                            Case Command.Check_MICR_Verify, Command.Check_COD_Phone_Verify, Command.Check_Drivers_License
                                .Action = "VERIFY"

                            Case Command.Check_Sale_MICR
                                .Action = "SALE"

                            Case Command.Check_Credit
                                .Action = "CREDIT"

                            Case Command.Check_Void_Check, Command.Check_Void_MICR
                                .Action = "VOID"

                            Case Command.Check_Status
                                .Action = "STATUS"

                            Case Command.Check_Inquiry
                                .Action = "INQUIRY"

                            Case Command.Last_Tran
                                .Action = "LAST_TRAN"

                            Case Command.Admin_Setup_Request_V2
                                .Action = "SETUP_REQUEST_V2"

                            Case Command.Loss_Prevention_Token_Inquiry
                                .Action = "TKENQ"

                            Case Command.Loss_Prevention_Token_Registration_Inquiry
                                .Action = "TKREGENQ"

                            Case Command.Loss_Prevention_Token_Registration
                                .Action = "TKREG"

                            Case Command.Loss_Prevention_Token_Export
                                .Action = "TKEXP"

                            Case Command.Loss_Prevention_Token_Summary
                                .Action = "LPTKSEARCH"

                            Case Else
                                g_ErrorCode = 25
                                g_ErrorDesc = ERR_INVALID_ACTION
                                objLog.LogText("Process", 0, 0, "Invalid Action " & m_Command.ToString & ".  Action not supported by this payment engine: " & Me.m_PaymentEngine)
                                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Me.Payment_Status = Payment_State.Idle
                                Return False
                        End Select


                        ' Unlike PCC, RiTA also receives a CommandType derived from the same
                        ' m_Command. It is the other value that varies between commands sharing
                        ' one action word.
                        .CommandType = GetCommandType(m_Command)
                        .Amount = m_Amount
                        If m_Cashback <> String.Empty Then
                            .Cashback = FormatNumber(m_Cashback, 2)
                        End If
                        .GratuityAmount = m_GratuityAmount


                        .Track = m_Track
                        .IDT_TD = m_IDT_TD
                        .Member = m_Member
                        .Card = m_Card
                        .ExpDate = m_Expdate
                        .PinBlock = m_PinBlock
                        .KSN = m_KSN
                        .CVV2 = m_CVV2
                        .Zip = m_Zip

                        ' With track data or IDT_TD present, CardPresent becomes "4" when
                        ' Val(m_RFID) is 1 and "3" otherwise; an empty m_RFID gives Val 0, so "3".
                        ' The card number and expiry are then blanked so only the track or IDT_TD
                        ' is sent. Without either, an empty m_PresentFlag defaults to "1", and any
                        ' other value is passed through as given.
                        If Not (String.IsNullOrEmpty(.Track)) Or Not (String.IsNullOrEmpty(.IDT_TD)) Then
                            .CardPresent = IIf(Val(m_RFID) = 1, "4", "3")
                            .Card = String.Empty
                            .ExpDate = String.Empty
                        ElseIf String.IsNullOrEmpty(m_PresentFlag) = True Then
                            .CardPresent = "1"
                        Else
                            .CardPresent = m_PresentFlag
                        End If


                        xml = .BuildRitaXML

                        ' A "0" from BuildRitaXML means failure. No g_ErrorCode or g_ErrorDesc is
                        ' assigned on this path.
                        If xml = "0" Then
                            If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                            objLog.LogText("Process", 0, 0, "Error Building RiTA/IPC XML")
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Me.Payment_Status = Payment_State.Idle
                            Return False
                        End If
                    End With
            End Select

            ' The request is stored in m_XMLRequest before sending, so it stays available even
            ' when the send fails.
            m_XMLRequest = xml
            With Comm

                ' Comm is configured by m_CommType. In the URL case dial backup takes priority:
                ' when b_UseDialBackup and b_RetryURL are both set, only the dial backup branch
                ' runs and RetryURL is not switched on.
                Select Case Me.m_CommType

                    ' IP sends to m_IPAddress on m_Port. The URL and dial settings are filled only
                    ' when dial backup is enabled.
                    Case CommType.IP
                        .Port = m_Port
                        .IPAddress = m_IPAddress
                        .SSL = m_SSL
                        .SSLCertificate = m_SSLCertificate
                        If Me.b_UseDialBackup Then
                            .URL = m_URL
                            .Modem = m_Modem
                            .DialupPhoneNumber = m_DialupPhoneNumber
                            .DialAttempts = m_DialAttempts
                            .DialRedialPause = m_DialRedialPause
                        End If
                    Case CommType.URL
                        .URL = m_URL
                        If Me.b_UseDialBackup Then
                            .URL = m_URL
                            .Modem = m_Modem
                            .DialupPhoneNumber = m_DialupPhoneNumber
                            .DialAttempts = m_DialAttempts
                            .DialRedialPause = m_DialRedialPause
                        ElseIf Me.b_RetryURL Then
                            .RetryURL = True
                            .SecondaryURL = m_SecondaryURL
                            .URLAttempts = m_URLAttempts
                            .URL = m_URL
                            .Modem = m_Modem
                            .DialupPhoneNumber = m_DialupPhoneNumber
                            .DialAttempts = m_DialAttempts
                            .DialRedialPause = m_DialRedialPause
                        End If

                    Case CommType.DIAL
                        .URL = m_URL
                        .Modem = m_Modem
                        .DialupPhoneNumber = m_DialupPhoneNumber
                        .DialAttempts = m_DialAttempts
                        .DialRedialPause = m_DialRedialPause

                End Select
                ' These CType calls also convert enums by underlying value, so the Charge and
                ' Communications enums must number their members the same way.
                .PaymentEngine = CType(m_PaymentEngine, Communications.PaymentSoftware)
                .CommMethod = CType(m_CommType, Communications.CommType)
                .UserID = m_UserID
                .Timeout = m_Timeout
                .TIMAttempts = m_TIMAttempts
                .UseTIMPassthrough = b_UseTIMPassthrough
            End With

            ' This is the last cancel check. Once the send below starts, a cancel no longer
            ' affects this call.
            If b_cancelled Then
                g_ErrorCode = Errors.Process_Cancelled_by_User
                g_ErrorDesc = INFO_CUST_CANC
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 1, 1, "Transaction was cancelled")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            objLog.LogText("Process", 2, 2, "Going to send")

            ' sendStart is read only for the engine time log on the non-passthrough path.
            sendStart = Now

            If b_UseTIMPassthrough Then
                ' The clamp writes back into m_TIMAttempts itself, so the cap of 5 stays in effect
                ' for later calls.
                If m_TIMAttempts > 5 Then
                    m_TIMAttempts = 5
                End If
                ' Send is tried up to m_TIMAttempts times until it returns something other than
                ' "0". For example, 3 gives z = 2 and i runs 0 to 2, three sends. Unset or below 1
                ' still sends once.
                z = Math.Max(Val(m_TIMAttempts), 1) - 1
                For i = 0 To z
                    response = Comm.Send(xml)
                    If response <> "0" Then
                        Exit For
                    End If
                Next
            Else
                response = Comm.Send(xml)
                ' Engine time is logged only on this single-send path; the passthrough loop logs
                ' none.
                objLog.LogText("Charge.Process()", 2, 2, "Engine Transaction Time: " & (Now - sendStart).ToString)
            End If

            'Checks if Inet has failure or timed out, if URL Complete time out is eneabled.
            If DoRetryURL(response) Then
                ' The URL retries run only when DoRetryURL accepts the response. m_URLAttempts is
                ' capped at 5, and z becomes m_URLAttempts minus 2; for example, 4 attempts give k
                ' from 0 to 2, so up to three more sends. With 1 or fewer attempts z keeps its
                ' earlier value, but the first pass exits at once, so no extra send happens. Each
                ' loop stops at the first reply other than "0".
                If m_URLAttempts > 5 Then
                    m_URLAttempts = 5
                End If
                If m_URLAttempts >= 2 Then
                    z = m_URLAttempts - 2
                End If
                If Comm.SecondaryURL = String.Empty Then
                    ' Without a secondary URL, every retry goes to the primary URL again.
                    For k = 0 To z

                        If m_URLAttempts <= 1 Then Exit For

                        Comm.CommMethod = Communications.CommType.URL 'use primary URL once more

                        response = Comm.Send(xml)
                        If response = "0" Then
                            Continue For
                        Else
                            Exit For
                        End If
                    Next
                Else
                    ' With a secondary URL set, passes 0 and 2 use the RetryURL method and every
                    ' other pass uses the primary URL. For example, 5 attempts give k from 0 to 3:
                    ' retry, primary, retry, then primary again.
                    For k = 0 To z
                        If m_URLAttempts <= 1 Then Exit For
                        If k = 0 Or k = 2 Then
                            Comm.CommMethod = Communications.CommType.RetryURL
                            response = Comm.Send(xml)
                            If response = "0" Then
                                Continue For
                            Else
                                Exit For
                            End If
                        Else
                            Comm.CommMethod = Communications.CommType.URL
                            response = Comm.Send(xml)
                            If response = "0" Then
                                Continue For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            'Replys with true if the URL Fails and Enable dail backup is enabled
            If DoDialBackup(response) Then
                ' When DoDialBackup accepts the response, the send is repeated once over dial-up.
                ' m_CommType is set to DIAL as well, and that change remains on the object after
                ' this call.
                Comm.CommMethod = Communications.CommType.DIAL
                Me.m_CommType = CommType.DIAL
                response = Comm.Send(xml)
            End If

            ' A reply counts as failed when it is "0", or when neither "RESPONSE" nor
            ' "XML_REQUEST" appears after its first character. IndexOf gives -1 when the text is
            ' absent, and a match at position 0 also fails this test. For example, a reply
            ' starting "<RESPONSE>" has "RESPONSE" at index 1 and passes.
            If response = "0" Or (response.IndexOf("RESPONSE") <= 0 And response.IndexOf("XML_REQUEST") <= 0) Then
                If IsInitialized = True Then PinPad.ResetPinPad(m_DisplayString, 1)
                objLog.LogText("Process", 0, 0, "Error Sending Transaction")
                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                Me.Payment_Status = Payment_State.Idle
                Return False
            End If

            ' Once a reply passes the check above, Process returns True unless parsing it below
            ' fails.
            Process = True
            ' The raw reply is stored before parsing, so it is kept even when parsing fails.
            m_XMLResponse = response

            If m_PaymentEngine = PaymentSoftware.PCCharge Then
                ' A PCC parse failure copies PCC's error code and description; the RiTA branch
                ' below sets no globals when its parse fails. In both branches, signature capture
                ' is requested only after a successful parse and only when m_PromptForSigCap is
                ' set.
                If PCC.ParsePCCXML(response) = False Then
                    g_ErrorCode = PCC.ErrorCode
                    g_ErrorDesc = PCC.ErrorDescription
                    objLog.LogText("Process", 0, 0, "Error Parsing PCC Response")
                    Process = False
                Else
                    objLog.LogText("Process", 1, 1, "Response is parsed.  Transaction Complete")
                    If m_PromptForSigCap = True Then
                        PromptForSignature()
                    End If
                End If
            Else
                If RiTA.ParseRitaXML(response) = False Then
                    objLog.LogText("Process", 0, 0, "Error Parsing RiTA/IPC Response")
                    Process = False
                Else
                    response = response.Replace(Chr(0), "")
                    objLog.LogText("Process", 1, 1, "Response is parsed.  Transaction Complete")
                    If m_PromptForSigCap = True Then
                        PromptForSignature()
                    End If

                    'The notification needs to be displayed since pinless function does not show notification. For
                    'EMV transactions, the transaction response will be shown in the client application
                    If m_Device = DeviceType.ppdVerifone_SC5000_Interac Or m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac _
               Or m_Device = DeviceType.ppdVerifone_Vx810_Interac Then
                        ' Only the three Interac devices show the authorization result on the pin
                        ' pad here, using GetResult.
                        Me.PinPad.DisplayAuthResponse(GetResult(), String.Empty)
                    End If
                End If
            End If

            ' The closing pin pad message depends on the parsed reply, and it is chosen even when
            ' parsing failed above. When GetResult is empty, an auth code containing "DECLINED" in
            ' any letter case is shown as it is; otherwise "Thank you" is shown. When GetResult is
            ' set, exactly "CAPTURED" after trimming, or any text containing "APPROVED", shows
            ' "Thank you". Anything else is shown as the message.
            If String.IsNullOrEmpty(GetResult) Then

                If String.IsNullOrEmpty(GetAuthCode) Then
                    If IsInitialized = True Then PinPad.ResetPinPad("Thank you", 3)
                ElseIf GetAuthCode().Trim.ToUpper.Contains("DECLINED") Then
                    If IsInitialized = True Then PinPad.ResetPinPad(GetAuthCode, 3)
                Else
                    If IsInitialized = True Then PinPad.ResetPinPad("Thank you", 3)
                End If
            Else
                If GetResult.Trim.Equals("CAPTURED") Or GetResult.Contains("APPROVED") Then
                    If IsInitialized = True Then PinPad.ResetPinPad("Thank you", 3)
                Else
                    If IsInitialized = True Then PinPad.ResetPinPad(GetResult, 3)
                End If
            End If

            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")

        Catch e As Exception
            ' The exception is rethrown to the caller, and the Finally block runs before it leaves
            ' this method.
            Throw e
        Finally
            ' This runs on every exit, including each Return above and a rethrown exception.
            ' Payment_Status therefore always ends Idle, and the total time since timestart is
            ' logged once per call.
            Me.Payment_Status = Payment_State.Idle
            objLog.LogText("Charge.Process()", 2, 2, "Total Transaction Time: " & (Now - timestart).ToString)
        End Try
    End Function
#End Region

End Class
End Namespace
