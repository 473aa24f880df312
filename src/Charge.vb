' Holds the inputs, host replies and configured settings for one payment request on a class that
' is exposed to COM, together with references to the pin pad, card reader, communication and bin
' helper objects. Most of the properties here simply read and write one field each, so an
' assignment stores a string or flag for later use and nothing is validated or sent at that point.
' Action picks the command, and the other properties supply its inputs, so a caller sets Action
' and the needed inputs before the request is submitted. Card, Track and ExpDate accept values but
' read back as an empty string. LoggingLevelInt32 and MaxLogSizeInt32 forward to LoggingLevel and
' MaxLogSize.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports SIM.OPOSHandler
Imports System.Threading

Namespace SIM
<ComClass("E5C90FE2-B54E-313B-8A01-FF5D6C8A602D")> _
Partial Public Class Charge
    ''' <summary>
    ''' Holds the target payment engine as a PaymentSoftware value, and no property exposes it to
    ''' callers.
    ''' </summary>
    Private m_PaymentEngine As PaymentSoftware
    ''' <summary>
    ''' Records the progress of the current payment as a Payment_State value and, like
    ''' m_PaymentEngine, has no public property.
    ''' </summary>
    Private Payment_Status As Payment_State
    ''' <summary>
    ''' Backs the Action property, and only the Action setter assigns it here, so the command a
    ''' request carries is whatever the caller last gave to Action.
    ''' </summary>
    Private m_Command As Command
    'Original Command Values
    Private m_Amount As String
    ''' <summary>
    ''' Filled by the Track setter, but the Track getter returns String.Empty instead of this field,
    ''' so a caller cannot read assigned track data back through Track.
    ''' </summary>
    Private m_Track As String
    Private m_IDT_TD As String
    Private m_Member As String
    ''' <summary>
    ''' Backs the CashBack property. It is separate from m_CustomerCashBack, so setting CashBack
    ''' leaves m_CustomerCashBack unchanged.
    ''' </summary>
    Private m_Cashback As String
    Private m_CustomerCashBack As String
    ''' <summary>
    ''' Filled by the ExpDate setter, and the ExpDate getter returns String.Empty rather than this
    ''' value.
    ''' </summary>
    Private m_Expdate As String
    Private m_OrigPurchData As String
    Private m_Ticket As String
    ''' <summary>
    ''' Backs TroutD. m_RefTroutD and m_CTroutD are distinct fields, so assigning TroutD changes
    ''' neither of them.
    ''' </summary>
    Private m_TroutD As String
    Private m_AmxChargeDescription As String
    Private m_AmxDescription1 As String
    Private m_AmxDescription2 As String
    Private m_AmxDescription3 As String
    Private m_AmxDescription4 As String
    Private m_AuthCode As String
    Private m_CustCode As String
    Private m_CVV2 As String
    Private m_DestZipCode As String
    Private m_GratuityAmount As String
    Private m_ItemID As String
    Private m_MCSC As String
    Private m_MCSN As String
    Private m_Multi As String
    Private m_Offline As String
    Private m_PeriodicPayment As String
    Private m_PrintReceipts As String
    Private m_Reference As String
    Private m_Store As String
    Private m_Street As String
    Private m_TaxAmt As String
    Private m_TaxExempt As String
    Private m_TransID As String
    Private m_Zip As String
    ''' <summary>
    ''' Backs the CardPresent property, whose name differs from this field, so a search for a
    ''' PresentFlag property will not find where it is set.
    ''' </summary>
    Private m_PresentFlag As String
    Private m_IDNumber As String
    Private m_Odometer As String
    Private m_DriverID As String
    Private m_DriverPin As String
    Private m_ProductDetailAmountXX As String
    Private m_ProductDetailCount As String
    Private m_ProductDetailCode As String
    Private m_ProductDetailQuantityXX As String
    Private m_CommercialCardFlag As String
    Private m_Billpay As String
    Private m_RestrictionCode As String
    Private m_RFID As String
    ''' <summary>
    ''' Backs VehicleID, and m_CustomerIP below backs CustomerIPAddress; because property and field
    ''' names differ, rename both sides together.
    ''' </summary>
    Private m_Vehicle As String
    Private m_CustomerIP As String
    Private m_CustomerPhone As String
    Private m_IssueNumber As String
    Private m_StartDate As String
    Private m_PurchaseID As String
    Private m_CashierNum As String
    Private m_ForceFlag As String
    ''' <summary>
    ''' Backs EstGratuityAmount and is separate from m_GratuityAmount, so the two can hold different
    ''' text at once, for example 2.00 here and 3.50 in GratuityAmount.
    ''' </summary>
    Private m_EstimatedGratuity As String
    Private m_Quasicash As String
    ''' <summary>
    ''' Backs BusinessDate. m_LP_BusinessDate is a separate field behind LossPreventionBusinessDate,
    ''' so setting one date does not change the other.
    ''' </summary>
    Private m_BusinessDate As String
    'Host Values
    Private m_CardIDCode As String
    ''' <summary>
    ''' m_Col1 to m_Col3 back COL1, COL2 and COL3 one to one. The property names are upper case and
    ''' the field names are mixed case.
    ''' </summary>
    Private m_Col1 As String
    Private m_Col2 As String
    Private m_Col3 As String
    Private m_BatchTraceID As String
    Private m_CVV2RespType As String
    Private m_CustomerCity As String
    Private m_CustomerState As String
    Private m_CustomerFirstName As String
    Private m_CustomerLastName As String
    Private m_StatementDesc As String
    Private m_StatementInfo As String
    Private m_StatementName As String
    Private m_PhoneType As String
    Private m_ShiftID As String
    Private m_BeverageAmount As String
    Private m_POSAuthSrc As String
    Private m_POSCapability As String
    Private m_POSCardID As String
    Private m_POSEntryMode As String
    Private m_PostType As String
    Private m_ReturnACI As String
    Private m_ValidCode As String
    Private m_Installment As String
    Private m_Recurring As String
    Private m_EcommGoodsInd As String
    Private m_BankNetDate As String
    Private m_MCC As String
    Private m_PromoCode As String
    Private m_IndType As String
    Private m_GiftPin As String
    Private m_GiftUnits As String
    Private m_GiftSeqNum As String
    Private m_SourceAcctNum As String
    Private m_PartialRedemptionFlag As String
    Private m_LoyaltyFlag As String
    Private m_RefundFlag As String
    Private m_VirtualGiftCardFlag As String
    Private m_EmpNum As String
    Private m_TranSeqFlag As String
    Private m_TotalNumberCards As String
    Private m_GiftTranID As String
    Private m_CDD As String
    Private m_GiftSecurityCode As String
    Private m_LaneNum As String
    ''' <summary>
    ''' Separate from m_ClerkID, which backs the ClerkID property, so setting ClerkID does not fill
    ''' this field.
    ''' </summary>
    Private m_ClerkNum As String
    Private m_TransactionCode As String
    Private m_OrigSeqNum As String
    ''' <summary>
    ''' m_TotalNumberCards above and this field are two distinct fields with similar names, so
    ''' writing one leaves the other as it was.
    ''' </summary>
    Private m_TotalNumCards As String
    ''' <summary>
    ''' Typed as EBT_Type rather than String, unlike most fields in this group.
    ''' </summary>
    Private m_EBTType As EBT_Type
    Private m_EBTVoucherNum As String
    Private m_ServerID As String
    Private m_Surcharge As String
    ''' <summary>
    ''' Backs RefTroutD and is kept apart from m_TroutD, so both values can be held at the same
    ''' time.
    ''' </summary>
    Private m_RefTroutD As String
    Private m_RBCustomerID As String
    Private m_RBContractID As String
    Private m_RBAccount As String
    Private m_RBEmail As String
    Private m_EchoBack As String
    Private m_LocalLockID As String
    Private m_Escheatable As String
    Private m_TargetEMBNum As String
    Private m_ProductCode5 As String
    Private m_ProductCode4 As String
    Private m_ProductCode3 As String
    Private m_ProductCode2 As String
    Private m_ProductCode1 As String
    Private m_User1 As String
    Private m_User2 As String
    Private m_CardCost As String
    Private m_ClerkID As String
    Private m_VSPTrans As String
    ''' <summary>
    ''' These two amount strings have neither the m_ prefix nor a property, so only code inside the
    ''' class can set them.
    ''' </summary>
    Private DeviceDisplayAmount As String
    Private MACBlockAmount As String
    Private b_PinRequired
    ''' <summary>
    ''' Typed as LanguageCode rather than String, unlike most settings around it.
    ''' </summary>
    Private m_LanguageCode As LanguageCode
    Private m_GSARSeqNum As String

    'Set by calling app
    Private m_Processor As String
    Private m_MerchantNumber As String
    Private m_ClientID As String
    Private m_UserID As String
    Private m_UserPW As String
    Private m_MerchantKey As String
    Private m_PartialAuth As String
    Private m_OfflineManagerID As String
    Private m_OfflineManagerPW As String
    'Set by config file loaded into Charge Object
    Private m_CommType As CommType
    Private m_Path As String
    Private m_SSL As Boolean
    Private m_IPAddress As String
    Private m_URL As String
    Private m_SecondaryURL
    Private b_RetryURL As Boolean
    ''' <summary>
    ''' Together with b_RetryURL, this holds a count for m_URL and m_SecondaryURL attempts. The
    ''' count is stored as a String, so any arithmetic on it needs a conversion first.
    ''' </summary>
    Private m_URLAttempts As String
    ''' <summary>
    ''' Held as Long, as is m_SwipeTimeout below, unlike the String attempt counts nearby, so it can
    ''' be compared or added without converting.
    ''' </summary>
    Private m_Timeout As Long
    Private m_SSLCertificate As String
    Private m_Device As DeviceType
    Private m_DataBits As String
    Private m_DisplayString As String
    Private m_IdleMessage As String
    Private m_Parity As String
    Private m_ComPort As String
    Private m_SwipeTimeout As Long
    Private m_CashbackLimit As String
    Private m_PredefinedCB As String
    ''' <summary>
    ''' The Mx settings form their own set of connection type, address, port, SSL flag and
    ''' certificate. They are independent of m_IPAddress, m_SSL and m_SSLCertificate above, so the
    ''' two sets can point at different endpoints.
    ''' </summary>
    Private m_MxComm As MxCommType
    Private m_MxIPAddress As String
    Private m_MxPort As String
    Private m_MxSSL As Boolean
    Private m_MxSSLCertificate As String
    Private m_PinBlock As String
    Private m_KSN As String
    Private m_EnteredTipAmount As String
    Private m_TotalAmount As String
    Private m_FirstName As String
    Private m_LastName As String
    Private m_Payee As String
    Private m_CustomerAddress As String
    Private m_CustomerAddress2 As String
    Private m_CustomerAcctType As String
    Private m_ACHType As String
    Private m_CustomerStreet As String
    Private m_CustomerStreet2 As String
    Private m_Suffix As String
    Private m_PhoneNumberType As String
    Private m_CustomerIDType As String
    Private m_CustomerIDNum As String
    Private m_CustomerIDDay As String
    Private m_CustomerIDMonth As String
    Private m_CustomerIDYear As String
    Private m_SaleType As String
    Private m_OtherName As String
    Private m_CustomerCountry As String
    ''' <summary>
    ''' Boolean fields default to False, so each prompt in this block is off on a new object until
    ''' something sets it to True.
    ''' </summary>
    Private m_PromptForTip As Boolean
    Private m_PromptForCashback As Boolean
    Private m_PromptForSigCap As Boolean
    Private m_PromptForSurchargeConfirmation As Boolean
    Private m_PromptForPaymentType As Boolean
    Private m_PromptForAmountConfirmation As Boolean
    Private m_PromptForZip As Boolean
    Private m_PromptForCVV As Boolean
    Private m_PerformFailedSigReversal As Boolean
    ''' <summary>
    ''' Like the prompts, these enable flags start False. A new Charge has credit, debit, EBT and
    ''' gift disabled until EnableCredit, EnableDebit, EnableEBT and EnableGift are set to True.
    ''' </summary>
    Private m_EnableCredit As Boolean
    Private m_EnableDebit As Boolean
    Private m_EnableEBT As Boolean
    Private m_EnableGift As Boolean
    ''' <summary>
    ''' This flag and m_SupressManualEntryRollover have no property here, so callers cannot change
    ''' them through this class body.
    ''' </summary>
    Private m_EnableManualCardEntry As Boolean
    Private m_SupressManualEntryRollover As Boolean
    Private m_MimeType As Mime_Type
    Private m_SignatureData As String
    Private m_FSA As String
    Private m_FSAPartialAuth As String
    Private m_HealthCareAmount As String
    Private m_PrescriptionAmount As String
    Private m_VisionAmount As String
    Private m_ClinicAmount As String
    Private m_DentalAmount As String
    Private m_TransitAmount As String
    Private m_CoPayAmount As String
    Private m_CTroutD As String
    Private m_BinManagerPort As String
    Private m_BinManagerIPAddress As String
    Private m_BinManagerSSL As Boolean
    ''' <summary>
    ''' Starts False like the other Boolean fields. The address, port, SSL flag and certificate
    ''' around it belong with the Bin helper field below.
    ''' </summary>
    Private b_EnableBinManager As Boolean
    Private m_CardType As String
    Private m_BinManagerSSLCertificate As String
    Private m_SerialNum As String
    Private m_DeviceType As String
    Private m_DeviceKey As String
    Private b_CheckCard As Boolean
    Private m_CheckType As String
    Private m_CustomerName As String
    Private m_CheckReaderCode As String
    Private m_MICR As String
    Private m_MICRReaderStatus As String
    Private m_State As String
    Private m_License As String
    Private m_DLTrack2 As String
    Private m_ABANumber As String
    Private m_PhoneNumber As String
    Private m_DOB As String
    Private m_CheckNUmber As String
    Private m_ManagerNumber As String
    ''' <summary>
    ''' Separate from m_CashierNum behind the CashierNum property. The names differ in more than
    ''' letter case, so Visual Basic's case-insensitive naming does not merge them, and they stay
    ''' two fields.
    ''' </summary>
    Private m_CashierNUmber As String
    Private m_DCCIndicator As String
    Private m_DCCCustomerCurrency As String
    Private m_DCCExponent As String
    Private m_DCCRate As String
    Private m_DCCCustomerAmount As String
    Private m_Modifier As String
    Private m_Modem As String
    Private b_UseDialBackup As Boolean
    Private m_DialupPhoneNumber As String
    ''' <summary>
    ''' None of these helper fields is created in its declaration, so each is Nothing until some
    ''' code assigns an instance.
    ''' </summary>
    Private PCC As PCChargeAPI
    Private RiTA As RitaAPI
    Private Comm As Communications
    ''' <summary>
    ''' WithEvents lets methods of this class handle PinPad events through Handles clauses.
    ''' Assigning a new object detaches those handlers from the old instance and attaches them to
    ''' the new one.
    ''' </summary>
    Private WithEvents PinPad As PinPad
    Private Bin As BinManager
    ''' <summary>
    ''' Also declared WithEvents, as is USBHID below, so replacing the card reader object moves any
    ''' Handles-based handlers to the new instance.
    ''' </summary>
    Private WithEvents OPOSMsr As OPOSHandler.OPOS_MSR
    Private WithEvents USBHID As USB_HID
    'Events
    Public Event Err As ErrEventHandler
    ''' <summary>
    ''' Because the class carries ComClass, these public events are also published to COM clients
    ''' through the generated event interface, so changing their delegate types changes what COM
    ''' callers see.
    ''' </summary>
    Public Event Cancel As CancelEventHandler
    Public Event CardSwipe As CardSwipeEventHandler
    ''' <summary>
    ''' Per-request flags that start False. For example, b_cancelled reads False on a new object
    ''' until code marks the request cancelled.
    ''' </summary>
    Private b_CardSwiped As Boolean
    Private b_cancelled As Boolean
    Private b_terminate As Boolean
    Private b_SwipeReadError As Boolean
    Private b_SignatureRequired As Boolean
    Private b_UseTIMPassthrough As Boolean
    ''' <summary>
    ''' Held as a String even though it counts attempts, like m_URLAttempts, m_DialAttempts and
    ''' m_DialRedialPause.
    ''' </summary>
    Private m_TIMAttempts As String
    Private b_UseUSBCardReader As Boolean
    Private b_UseOPOSMSR As Boolean
    ''' <summary>
    ''' An Integer that is 0 until something assigns it.
    ''' </summary>
    Private m_USBDeviceIndex As Integer
    Private m_OPOSMSRName As String
    'XML Support
    Private m_XMLRequest As String = String.Empty
    ''' <summary>
    ''' Both XML buffers start as String.Empty rather than Nothing, so length checks or
    ''' concatenation on them work before any request or response is stored.
    ''' </summary>
    Private m_XMLResponse As String = String.Empty
    ''' <summary>
    ''' m_LoggingLevel starts at 0 and m_MaxLogSize starts at 3, so a new Charge reports 0 and 3
    ''' until a caller changes them.
    ''' </summary>
    Private m_LoggingLevel As Integer
    Private m_MaxLogSize As Integer = 3
    'Loss Prevention
    Private m_LP_BusinessDate As String
    ''' <summary>
    ''' Each loss prevention field in this block has its own LossPrevention property that reads and
    ''' writes it directly.
    ''' </summary>
    Private m_LP_MasterResellerID As String
    Private m_LP_TokenGroupID As String
    Private m_LP_CODT As String
    Private m_LP_MaxRec As String
    Private m_LP_SF_DateType As String
    Private m_LP_SF_ClientID As String
    Private m_LP_SF_Reseller As String
    Private m_LP_SF_FromDate As String
    Private m_LP_SF_ThruDate As String
    Private m_LP_SF_MinTKCount As String
    'Loyalty
    Private m_LOY_TokenID As String
    'Utilities
    Private m_StoreID As String

    ''' <summary>
    ''' These constants are Protected, so derived classes can use the same message text. Editing a
    ''' string changes every place that uses that constant.
    ''' </summary>
    Protected Const ERR_INVALID_AMOUNT As String = "Invalid amount format. Amount must be in DD.CC format"
    Protected Const ERR_INSUFFICIENT_DATA As String = "The amount of data provided is insufficient to complete the transaction"
    Protected Const ERR_MERCHANT_ACCOUNT As String = "Missing or invalid client information"
    Protected Const ERR_DEVICE_DATA As String = "Missing or invalid pin pad parameters"
    Protected Const ERR_COMM_DATA As String = "Misssing or invalid communication parameters"
    Protected Const ERR_INVALID_ACTION As String = "Command not supported by payment engine"
    ''' <summary>
    ''' This message is for a cancel that comes after the transaction has been sent. Its text tells
    ''' the caller to wait for authorization and then void or refund instead.
    ''' </summary>
    Protected Const ERR_TRANS_SENT As String = "Transaction has already been submitted for authorization.  It can not be cancelled at this point.  Wait for transaction authorization, then submit a void or refund."
    Protected Const INFO_CUST_CANC As String = "Transaction has been cancelled by customer or cashier"
    Protected Const ERR_SWIPE_TIMEOUT As String = "No Card Data is present.  Please swipe Card"
    Protected Const ERR_READING_RESP As String = "Error Reading Response"
    Protected Const ERR_INTERAC_FAILED As String = "Interac request failed"
    Protected Const ERR_CARD_READ_FAILED As String = "Error Reading Card from Device"
    Protected Const ERR_DEVICE_INPUT_TIMEOUT As String = "Timeout waiting for input from device."

    ''' <summary>
    ''' Dial retry settings stored as Strings. They sit with b_UseDialBackup and
    ''' m_DialupPhoneNumber.
    ''' </summary>
    Private m_DialAttempts As String
    Private m_DialRedialPause As String

    ''' <summary>
    ''' The prompt and enable properties from here on read and write their Boolean fields directly,
    ''' with no side effect when assigned.
    ''' </summary>
    Public Property PromptForTip() As Boolean
        Get
            Return m_PromptForTip
        End Get
        Set(ByVal value As Boolean)
            m_PromptForTip = value
        End Set
    End Property

    Public Property PromptForCashback() As Boolean
        Get
            Return m_PromptForCashback
        End Get
        Set(ByVal value As Boolean)
            m_PromptForCashback = value
        End Set
    End Property

    Public Property PromptForSigCap() As Boolean
        Get
            Return m_PromptForSigCap
        End Get
        Set(ByVal value As Boolean)
            m_PromptForSigCap = value
        End Set
    End Property

    Public Property PromptForZip() As Boolean
        Get
            Return m_PromptForZip
        End Get
        Set(ByVal value As Boolean)
            m_PromptForZip = value
        End Set
    End Property

    Public Property PromptForCVV() As Boolean
        Get
            Return m_PromptForCVV
        End Get
        Set(ByVal value As Boolean)
            m_PromptForCVV = value
        End Set
    End Property

    Public Property PromptForSurchargeConfirmation() As Boolean
        Get
            Return m_PromptForSurchargeConfirmation
        End Get
        Set(ByVal value As Boolean)
            m_PromptForSurchargeConfirmation = value
        End Set
    End Property

    Public Property PromptForAmountConfirmation() As Boolean
        Get
            Return m_PromptForAmountConfirmation
        End Get
        Set(ByVal value As Boolean)
            m_PromptForAmountConfirmation = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes m_PerformFailedSigReversal under a different name, so searching for the field name
    ''' will not find this property.
    ''' </summary>
    Public Property ReverseFailedSignatures() As Boolean
        Get
            Return m_PerformFailedSigReversal
        End Get
        Set(ByVal value As Boolean)
            m_PerformFailedSigReversal = value
        End Set
    End Property

    Public Property PromptForPaymentType() As Boolean
        Get
            Return m_PromptForPaymentType
        End Get
        Set(ByVal value As Boolean)
            m_PromptForPaymentType = value
        End Set
    End Property

    ''' <summary>
    ''' EnableCredit, EnableDebit, EnableEBT and EnableGift each set one independent flag. Turning
    ''' one on does not turn the others off, so all four can be True together.
    ''' </summary>
    Public Property EnableCredit() As Boolean
        Get
            Return m_EnableCredit
        End Get
        Set(ByVal value As Boolean)
            m_EnableCredit = value
        End Set
    End Property

    Public Property EnableDebit() As Boolean
        Get
            Return m_EnableDebit
        End Get
        Set(ByVal value As Boolean)
            m_EnableDebit = value
        End Set
    End Property

    Public Property EnableEBT() As Boolean
        Get
            Return m_EnableEBT
        End Get
        Set(ByVal value As Boolean)
            m_EnableEBT = value
        End Set
    End Property

    Public Property EnableGift() As Boolean
        Get
            Return m_EnableGift
        End Get
        Set(ByVal value As Boolean)
            m_EnableGift = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including negative values, because the setter stores the value with
    ''' no range check.
    ''' </summary>
    Public Property LoggingLevel() As Integer
        Get
            Return m_LoggingLevel
        End Get
        Set(ByVal value As Integer)
            m_LoggingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Shares storage with LoggingLevel, so both properties always read and write the same
    ''' number. For example, setting LoggingLevelInt32 = 3 makes LoggingLevel read 3.
    ''' </summary>
    Public Property LoggingLevelInt32() As Integer
        Get
            Return LoggingLevel
        End Get
        Set(ByVal value As Integer)
            LoggingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Stored with no range check, so 0 or a negative value is kept as given. The starting value is
    ''' 3.
    ''' </summary>
    Public Property MaxLogSize() As Integer
        Get
            Return m_MaxLogSize
        End Get
        Set(ByVal value As Integer)
            m_MaxLogSize = value
        End Set
    End Property

    ''' <summary>
    ''' Shares storage with MaxLogSize, so setting MaxLogSizeInt32 = 500 makes MaxLogSize read
    ''' 500, and the reverse also holds.
    ''' </summary>
    Public Property MaxLogSizeInt32() As Integer
        Get
            Return MaxLogSize
        End Get
        Set(ByVal value As Integer)
            MaxLogSize = value
        End Set
    End Property

    ''' <summary>
    ''' The setter only stores the command, and nothing is sent or checked at assignment.
    ''' </summary>
    Public Property Action() As Command
        Get
            Return m_Command
        End Get
        Set(ByVal value As Command)
            m_Command = value
        End Set
    End Property

    ''' <summary>
    ''' Amount is kept as the exact text supplied, with no parsing here, so 12.5 stays 12.5 and is
    ''' not reformatted to 12.50 when stored.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return m_Amount
        End Get
        Set(ByVal value As String)
            m_Amount = value
        End Set
    End Property

    ''' <summary>
    ''' Effectively write-only. The setter keeps the value in m_Card, but the getter returns
    ''' String.Empty, so assigning a card number and then reading Card gives an empty string.
    ''' </summary>
    Public Property Card() As String
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
            m_Card = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Card: the value goes into m_Track and reads return String.Empty.
    ''' </summary>
    Public Property Track() As String
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
            m_Track = value
        End Set
    End Property

    Public Property IDT_TD() As String
        Get
            Return m_IDT_TD
        End Get
        Set(ByVal value As String)
            m_IDT_TD = value
        End Set
    End Property

    Public Property Member() As String
        Get
            Return m_Member
        End Get
        Set(ByVal value As String)
            m_Member = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text, and it is not compared with m_CashbackLimit or m_PredefinedCB at assignment.
    ''' </summary>
    Public Property CashBack() As String
        Get
            Return m_Cashback
        End Get
        Set(ByVal value As String)
            m_Cashback = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Card and Track: the value goes into m_Expdate and reads return String.Empty.
    ''' </summary>
    Public Property ExpDate() As String
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
            m_Expdate = value
        End Set
    End Property

    Public Property OrigPurchData() As String
        Get
            Return m_OrigPurchData
        End Get
        Set(ByVal value As String)
            m_OrigPurchData = value
        End Set
    End Property

    Public Property Ticket() As String
        Get
            Return m_Ticket
        End Get
        Set(ByVal value As String)
            m_Ticket = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_ClerkID only, so m_ClerkNum keeps whatever it held.
    ''' </summary>
    Public Property ClerkID() As String
        Get
            Return m_ClerkID
        End Get
        Set(ByVal value As String)
            m_ClerkID = value
        End Set
    End Property

    Public Property VSPTrans() As String
        Get
            Return m_VSPTrans
        End Get
        Set(ByVal value As String)
            m_VSPTrans = value
        End Set
    End Property

    Public Property CardCost() As String
        Get
            Return m_CardCost
        End Get
        Set(ByVal value As String)
            m_CardCost = value
        End Set
    End Property

    Public Property User2() As String
        Get
            Return m_User2
        End Get
        Set(ByVal value As String)
            m_User2 = value
        End Set
    End Property

    Public Property User1() As String
        Get
            Return m_User1
        End Get
        Set(ByVal value As String)
            m_User1 = value
        End Set
    End Property

    ''' <summary>
    ''' ProductCode1 to ProductCode5 each back their own field. The fields are declared in reverse
    ''' order, 5 down to 1, which has no effect on behavior.
    ''' </summary>
    Public Property ProductCode1() As String
        Get
            Return m_ProductCode1
        End Get
        Set(ByVal value As String)
            m_ProductCode1 = value
        End Set
    End Property

    Public Property ProductCode2() As String
        Get
            Return m_ProductCode2
        End Get
        Set(ByVal value As String)
            m_ProductCode2 = value
        End Set
    End Property

    Public Property ProductCode3() As String
        Get
            Return m_ProductCode3
        End Get
        Set(ByVal value As String)
            m_ProductCode3 = value
        End Set
    End Property

    Public Property ProductCode4() As String
        Get
            Return m_ProductCode4
        End Get
        Set(ByVal value As String)
            m_ProductCode4 = value
        End Set
    End Property

    Public Property ProductCode5() As String
        Get
            Return m_ProductCode5
        End Get
        Set(ByVal value As String)
            m_ProductCode5 = value
        End Set
    End Property

    Public Property TargetEMBNum() As String
        Get
            Return m_TargetEMBNum
        End Get
        Set(ByVal value As String)
            m_TargetEMBNum = value
        End Set
    End Property

    Public Property Escheatable() As String
        Get
            Return m_Escheatable
        End Get
        Set(ByVal value As String)
            m_Escheatable = value
        End Set
    End Property

    Public Property LocalLockID() As String
        Get
            Return m_LocalLockID
        End Get
        Set(ByVal value As String)
            m_LocalLockID = value
        End Set
    End Property

    Public Property EchoBack() As String
        Get
            Return m_EchoBack
        End Get
        Set(ByVal value As String)
            m_EchoBack = value
        End Set
    End Property

    Public Property TroutD() As String
        Get
            Return m_TroutD
        End Get
        Set(ByVal value As String)
            m_TroutD = value
        End Set
    End Property

    Public Property AmxChargeDescription() As String
        Get
            Return m_AmxChargeDescription
        End Get
        Set(ByVal value As String)
            m_AmxChargeDescription = value
        End Set
    End Property

    Public Property AmxDescription1() As String
        Get
            Return m_AmxDescription1
        End Get
        Set(ByVal value As String)
            m_AmxDescription1 = value
        End Set
    End Property

    Public Property AmxDescription2() As String
        Get
            Return m_AmxDescription2
        End Get
        Set(ByVal value As String)
            m_AmxDescription2 = value
        End Set
    End Property

    Public Property AmxDescription3() As String
        Get
            Return m_AmxDescription3
        End Get
        Set(ByVal value As String)
            m_AmxDescription3 = value
        End Set
    End Property

    Public Property AmxDescription4() As String
        Get
            Return m_AmxDescription4
        End Get
        Set(ByVal value As String)
            m_AmxDescription4 = value
        End Set
    End Property

    Public Property AuthCode() As String
        Get
            Return m_AuthCode
        End Get
        Set(ByVal value As String)
            m_AuthCode = value
        End Set
    End Property

    Public Property CustCode() As String
        Get
            Return m_CustCode
        End Get
        Set(ByVal value As String)
            m_CustCode = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Card, Track and ExpDate, the CVV2 getter returns the stored field, so the value a
    ''' caller sets can be read back.
    ''' </summary>
    Public Property CVV2() As String
        Get
            Return m_CVV2
        End Get
        Set(ByVal value As String)
            m_CVV2 = value
        End Set
    End Property

    Public Property DestZipCode() As String
        Get
            Return m_DestZipCode
        End Get
        Set(ByVal value As String)
            m_DestZipCode = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_GratuityAmount, which is separate from the EstGratuityAmount field.
    ''' </summary>
    Public Property GratuityAmount() As String
        Get
            Return m_GratuityAmount
        End Get
        Set(ByVal value As String)
            m_GratuityAmount = value
        End Set
    End Property

    Public Property ItemID() As String
        Get
            Return m_ItemID
        End Get
        Set(ByVal value As String)
            m_ItemID = value
        End Set
    End Property

    Public Property MCSC() As String
        Get
            Return m_MCSC
        End Get
        Set(ByVal value As String)
            m_MCSC = value
        End Set
    End Property

    Public Property MCSN() As String
        Get
            Return m_MCSN
        End Get
        Set(ByVal value As String)
            m_MCSN = value
        End Set
    End Property

    Public Property Multi() As String
        Get
            Return m_Multi
        End Get
        Set(ByVal value As String)
            m_Multi = value
        End Set
    End Property

    Public Property Offline() As String
        Get
            Return m_Offline
        End Get
        Set(ByVal value As String)
            m_Offline = value
        End Set
    End Property

    Public Property ServerID() As String
        Get
            Return m_ServerID
        End Get
        Set(ByVal value As String)
            m_ServerID = value
        End Set
    End Property

    Public Property PeriodicPayment() As String
        Get
            Return m_PeriodicPayment
        End Get
        Set(ByVal value As String)
            m_PeriodicPayment = value
        End Set
    End Property

    Public Property PrintReceipts() As String
        Get
            Return m_PrintReceipts
        End Get
        Set(ByVal value As String)
            m_PrintReceipts = value
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return m_Reference
        End Get
        Set(ByVal value As String)
            m_Reference = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_RefTroutD only, so TroutD is not affected.
    ''' </summary>
    Public Property RefTroutD() As String
        Get
            Return m_RefTroutD
        End Get
        Set(ByVal value As String)
            m_RefTroutD = value
        End Set
    End Property

    ''' <summary>
    ''' Store and StoreID write different fields, m_Store and m_StoreID, so setting Store to 12
    ''' leaves StoreID unchanged.
    ''' </summary>
    Public Property Store() As String
        Get
            Return m_Store
        End Get
        Set(ByVal value As String)
            m_Store = value
        End Set
    End Property

    Public Property Street() As String
        Get
            Return m_Street
        End Get
        Set(ByVal value As String)
            m_Street = value
        End Set
    End Property

    Public Property TaxAmt() As String
        Get
            Return m_TaxAmt
        End Get
        Set(ByVal value As String)
            m_TaxAmt = value
        End Set
    End Property

    Public Property TaxExempt() As String
        Get
            Return m_TaxExempt
        End Get
        Set(ByVal value As String)
            m_TaxExempt = value
        End Set
    End Property

    Public Property TransID() As String
        Get
            Return m_TransID
        End Get
        Set(ByVal value As String)
            m_TransID = value
        End Set
    End Property

    Public Property Zip() As String
        Get
            Return m_Zip
        End Get
        Set(ByVal value As String)
            m_Zip = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept as a String flag and is not converted to Boolean, so any text is accepted.
    ''' </summary>
    Public Property CardPresent() As String
        Get
            Return m_PresentFlag
        End Get
        Set(ByVal value As String)
            m_PresentFlag = value
        End Set
    End Property

    Public Property IDNumber() As String
        Get
            Return m_IDNumber
        End Get
        Set(ByVal value As String)
            m_IDNumber = value
        End Set
    End Property

    Public Property Odometer() As String
        Get
            Return m_Odometer
        End Get
        Set(ByVal value As String)
            m_Odometer = value
        End Set
    End Property

    Public Property DriverID() As String
        Get
            Return m_DriverID
        End Get
        Set(ByVal value As String)
            m_DriverID = value
        End Set
    End Property

    ''' <summary>
    ''' Like CVV2, the stored value is returned by the getter.
    ''' </summary>
    Public Property DriverPin() As String
        Get
            Return m_DriverPin
        End Get
        Set(ByVal value As String)
            m_DriverPin = value
        End Set
    End Property

    ''' <summary>
    ''' ProductDetailAmountXX and ProductDetailQuantityXX each hold a single String, and nothing
    ''' here splits or indexes them.
    ''' </summary>
    Public Property ProductDetailAmountXX() As String
        Get
            Return m_ProductDetailAmountXX
        End Get
        Set(ByVal value As String)
            m_ProductDetailAmountXX = value
        End Set
    End Property

    Public Property ProductDetailCount() As String
        Get
            Return m_ProductDetailCount
        End Get
        Set(ByVal value As String)
            m_ProductDetailCount = value
        End Set
    End Property

    Public Property ProductDetailCode() As String
        Get
            Return m_ProductDetailCode
        End Get
        Set(ByVal value As String)
            m_ProductDetailCode = value
        End Set
    End Property

    Public Property ProductDetailQuantityXX() As String
        Get
            Return m_ProductDetailQuantityXX
        End Get
        Set(ByVal value As String)
            m_ProductDetailQuantityXX = value
        End Set
    End Property

    Public Property CommercialCardFlag() As String
        Get
            Return m_CommercialCardFlag
        End Get
        Set(ByVal value As String)
            m_CommercialCardFlag = value
        End Set
    End Property

    Public Property Billpay() As String
        Get
            Return m_Billpay
        End Get
        Set(ByVal value As String)
            m_Billpay = value
        End Set
    End Property

    Public Property RestrictionCode() As String
        Get
            Return m_RestrictionCode
        End Get
        Set(ByVal value As String)
            m_RestrictionCode = value
        End Set
    End Property

    Public Property RFID() As String
        Get
            Return m_RFID
        End Get
        Set(ByVal value As String)
            m_RFID = value
        End Set
    End Property

    Public Property VehicleID() As String
        Get
            Return m_Vehicle
        End Get
        Set(ByVal value As String)
            m_Vehicle = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any text, with no address format check on assignment.
    ''' </summary>
    Public Property CustomerIPAddress() As String
        Get
            Return m_CustomerIP
        End Get
        Set(ByVal value As String)
            m_CustomerIP = value
        End Set
    End Property

    Public Property CustomerPhone() As String
        Get
            Return m_CustomerPhone
        End Get
        Set(ByVal value As String)
            m_CustomerPhone = value
        End Set
    End Property

    Public Property IssueNumber() As String
        Get
            Return m_IssueNumber
        End Get
        Set(ByVal value As String)
            m_IssueNumber = value
        End Set
    End Property

    Public Property StartDate() As String
        Get
            Return m_StartDate
        End Get
        Set(ByVal value As String)
            m_StartDate = value
        End Set
    End Property

    Public Property PurchaseID() As String
        Get
            Return m_PurchaseID
        End Get
        Set(ByVal value As String)
            m_PurchaseID = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_CashierNum and leaves m_CashierNUmber untouched.
    ''' </summary>
    Public Property CashierNum() As String
        Get
            Return m_CashierNum
        End Get
        Set(ByVal value As String)
            m_CashierNum = value
        End Set
    End Property

    Public Property ForceFlag() As String
        Get
            Return m_ForceFlag
        End Get
        Set(ByVal value As String)
            m_ForceFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_EstimatedGratuity, so GratuityAmount keeps its own value.
    ''' </summary>
    Public Property EstGratuityAmount() As String
        Get
            Return m_EstimatedGratuity
        End Get
        Set(ByVal value As String)
            m_EstimatedGratuity = value
        End Set
    End Property

    Public Property Quasicash() As String
        Get
            Return m_Quasicash
        End Get
        Set(ByVal value As String)
            m_Quasicash = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from LossPreventionBusinessDate, so the two dates can differ.
    ''' </summary>
    Public Property BusinessDate() As String
        Get
            Return m_BusinessDate
        End Get
        Set(ByVal value As String)
            m_BusinessDate = value
        End Set
    End Property

    Public Property LossPreventionBusinessDate() As String
        Get
            Return m_LP_BusinessDate
        End Get
        Set(ByVal value As String)
            m_LP_BusinessDate = value
        End Set
    End Property

    Public Property LossPreventionMasterKey() As String
        Get
            Return m_LP_MasterKey
        End Get
        Set(ByVal value As String)
            m_LP_MasterKey = value
        End Set
    End Property

    Public Property LossPreventionMasterResellerID() As String
        Get
            Return m_LP_MasterResellerID
        End Get
        Set(ByVal value As String)
            m_LP_MasterResellerID = value
        End Set
    End Property

    Public Property LossPreventionSFMinTKCount() As String
        Get
            Return m_LP_SF_MinTKCount
        End Get
        Set(ByVal value As String)
            m_LP_SF_MinTKCount = value
        End Set
    End Property

    ''' <summary>
    ''' From and thru dates are stored as given, with no comparison between them, so a from date
    ''' later than the thru date is kept as it is.
    ''' </summary>
    Public Property LossPreventionSFThruDate() As String
        Get
            Return m_LP_SF_ThruDate
        End Get
        Set(ByVal value As String)
            m_LP_SF_ThruDate = value
        End Set
    End Property

    Public Property LossPreventionSFFromDate() As String
        Get
            Return m_LP_SF_FromDate
        End Get
        Set(ByVal value As String)
            m_LP_SF_FromDate = value
        End Set
    End Property

    Public Property LossPreventionSFReseller() As String
        Get
            Return m_LP_SF_Reseller
        End Get
        Set(ByVal value As String)
            m_LP_SF_Reseller = value
        End Set
    End Property

    Public Property LossPreventionSFClientID() As String
        Get
            Return m_LP_SF_ClientID
        End Get
        Set(ByVal value As String)
            m_LP_SF_ClientID = value
        End Set
    End Property

    Public Property LossPreventionSFDateType() As String
        Get
            Return m_LP_SF_DateType
        End Get
        Set(ByVal value As String)
            m_LP_SF_DateType = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_LP_CODT, whose name differs from the property name.
    ''' </summary>
    Public Property LossPreventionCutOffDate() As String
        Get
            Return m_LP_CODT
        End Get
        Set(ByVal value As String)
            m_LP_CODT = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so a value such as 500 is stored as the string "500" and is not converted to a
    ''' number here.
    ''' </summary>
    Public Property LossPreventionMaxRecords() As String
        Get
            Return m_LP_MaxRec
        End Get
        Set(ByVal value As String)
            m_LP_MaxRec = value
        End Set
    End Property

    Public Property LossPreventionTokenGroupID() As String
        Get
            Return m_LP_TokenGroupID
        End Get
        Set(ByVal value As String)
            m_LP_TokenGroupID = value
        End Set
    End Property

    Public Property LoyaltyTokenID() As String
        Get
            Return m_LOY_TokenID
        End Get
        Set(ByVal value As String)
            m_LOY_TokenID = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_StoreID only, so the Store property is unaffected.
    ''' </summary>
    Public Property StoreID() As String
        Get
            Return m_StoreID
        End Get
        Set(ByVal value As String)
            m_StoreID = value
        End Set
    End Property

    Public Property CardIDCode() As String
        Get
            Return m_CardIDCode
        End Get
        Set(ByVal value As String)
            m_CardIDCode = value
        End Set
    End Property

    ''' <summary>
    ''' COL1 to COL3 are grouped with the host values, yet they are writable, so a caller assignment
    ''' replaces whatever is stored.
    ''' </summary>
    Public Property COL1() As String
        Get
            Return m_Col1
        End Get
        Set(ByVal value As String)
            m_Col1 = value
        End Set
    End Property

    Public Property COL2() As String
        Get
            Return m_Col2
        End Get
        Set(ByVal value As String)
            m_Col2 = value
        End Set
    End Property

    Public Property COL3() As String
        Get
            Return m_Col3
        End Get
        Set(ByVal value As String)
            m_Col3 = value
        End Set
    End Property

    Public Property BatchTraceID() As String
        Get
            Return m_BatchTraceID
        End Get
        Set(ByVal value As String)
            m_BatchTraceID = value
        End Set
    End Property

    Public Property CVV2RespType() As String
        Get
            Return m_CVV2RespType
        End Get
        Set(ByVal value As String)
            m_CVV2RespType = value
        End Set
    End Property

    ''' <summary>
    ''' m_CustomerCity, declared with this field, has no property in this class body.
    ''' </summary>
    Public Property CustomerState() As String
        Get
            Return m_CustomerState
        End Get
        Set(ByVal value As String)
            m_CustomerState = value
        End Set
    End Property

    ''' <summary>
    ''' Writes m_CustomerLastName, which is separate from m_LastName. m_CustomerFirstName, unlike
    ''' this field, has no property here.
    ''' </summary>
    Public Property CustomerLastName() As String
        Get
            Return m_CustomerLastName
        End Get
        Set(ByVal value As String)
            m_CustomerLastName = value
        End Set
    End Property
End Class
End Namespace
