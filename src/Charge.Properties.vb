Option Strict Off
Option Explicit On

Namespace SIM
Partial Public Class Charge

#Region "Properties"

    ''' <summary>Returns the Customer First Name value entered by the caller.</summary>
    Public Property CustomerFirstName() As String
        Get
            Return m_CustomerFirstName
        End Get
        Set(ByVal Value As String)
            ' This is a separate field from FirstName. Setting one never fills the other, and a
            ' full clear empties both.
            m_CustomerFirstName = Value
        End Set
    End Property

    ''' <summary>Statement Descriptor</summary>
    Public Property StatementDescription() As String
        Get
            Return m_StatementDesc
        End Get
        Set(ByVal value As String)
            m_StatementDesc = value
        End Set
    End Property

    ''' <summary>Statement Descriptor</summary>
    Public Property StatementInfo() As String
        Get
            Return m_StatementInfo
        End Get
        Set(ByVal value As String)
            m_StatementInfo = value
        End Set
    End Property

    ''' <summary>Statement Descriptor</summary>
    Public Property StatmentName() As String
        Get
            Return m_StatementName
        End Get
        Set(ByVal value As String)
            m_StatementName = value
        End Set
    End Property

    ''' <summary>Phone Type</summary>
    Public Property PhoneType() As String
        Get
            Return m_PhoneType
        End Get
        Set(ByVal value As String)
            m_PhoneType = value
        End Set
    End Property

    ''' <summary>POS Point of Sale POS Entry Source</summary>
    Public Property POSAuthSrc() As String
        Get
            Return m_POSAuthSrc
        End Get
        Set(ByVal value As String)
            m_POSAuthSrc = value
        End Set
    End Property

    ''' <summary>POS Point of Sale capabillity.</summary>
    Public Property POSCapability() As String
        Get
            Return m_POSCapability
        End Get
        Set(ByVal value As String)
            m_POSCapability = value
        End Set
    End Property

    ''' <summary>POS Card ID</summary>
    Public Property POSCardID() As String
        Get
            Return m_POSCardID
        End Get
        Set(ByVal value As String)
            m_POSCardID = value
        End Set
    End Property

    ''' <summary>POS Point of Sale Entry Mode</summary>
    Public Property POSEntryMode() As String
        Get
            Return m_POSEntryMode
        End Get
        Set(ByVal Value As String)
            m_POSEntryMode = Value
        End Set
    End Property

    ''' <summary>POST TYPE</summary>
    Public Property PostType() As String
        Get
            Return m_PostType
        End Get
        Set(ByVal Value As String)
            m_PostType = Value
        End Set
    End Property

    ''' <summary>Enables ACI Tagging</summary>
    Public Property ReturnACI() As String
        Get
            Return m_ReturnACI
        End Get
        Set(ByVal Value As String)
            m_ReturnACI = Value
        End Set
    End Property

    ''' <summary>Visa Code Validation</summary>
    Public Property ValidCode() As String
        Get
            Return m_ValidCode
        End Get
        Set(ByVal Value As String)
            m_ValidCode = Value
        End Set
    End Property

    ''' <summary>Special Visa Code</summary>
    Public Property Installment() As String
        Get
            Return m_Installment
        End Get
        Set(ByVal Value As String)
            m_Installment = Value
        End Set
    End Property

    ''' <summary>Special Visa Code</summary>
    Public Property Recurring() As String
        Get
            Return m_Recurring
        End Get
        Set(ByVal Value As String)
            m_Recurring = Value
        End Set
    End Property

    ''' <summary>E-goods indicator</summary>
    Public Property ECommGoodsInd() As String
        Get
            Return m_EcommGoodsInd
        End Get
        Set(ByVal Value As String)
            m_EcommGoodsInd = Value
        End Set
    End Property


    ''' <summary>BankNet Date</summary>
    Public Property BankNetDate() As String
        Get
            Return m_BankNetDate
        End Get
        Set(ByVal value As String)
            m_BankNetDate = value
        End Set
    End Property

    ''' <summary>MCC</summary>
    Public Property MCC() As String
        Get
            Return m_MCC
        End Get
        Set(ByVal value As String)
            m_MCC = value
        End Set
    End Property

    ''' <summary>This value is returned by Princ/First Data and is required for reversals</summary>
    Public Property ShiftID() As String
        Get
            Return m_ShiftID
        End Get
        Set(ByVal Value As String)
            m_ShiftID = Value
        End Set
    End Property

    ''' <summary>This value is returned by the Internet Gateway and is required for reversals</summary>
    Public Property BeverageAmount() As String
        Get
            Return m_BeverageAmount
        End Get
        Set(ByVal Value As String)
            m_BeverageAmount = Value
        End Set
    End Property


    ''' <summary>This value is Used for Miscellaneous Sale PromoCodes</summary>
    Public Property PromoCode() As String
        Get
            Return m_PromoCode
        End Get
        Set(ByVal Value As String)
            m_PromoCode = Value
        End Set
    End Property

    ''' <summary>Ind Type.</summary>
    Public Property IndType() As String
        Get
            Return m_IndType
        End Get
        Set(ByVal Value As String)
            m_IndType = Value
        End Set
    End Property

    ''' <summary>Isuance Gift Units.</summary>
    Public Property GiftUnits() As String
        Get
            Return m_GiftUnits
        End Get
        Set(ByVal Value As String)
            m_GiftUnits = Value
        End Set
    End Property

    ''' <summary>Gift Card Pin.</summary>
    Public Property GiftPin() As String
        Get
            Return m_GiftPin
        End Get
        Set(ByVal value As String)
            m_GiftPin = value
        End Set
    End Property

    ''' <summary>GiftSourceAcctNum.</summary>
    Public Property SourceAcctNum() As String
        Get
            Return m_SourceAcctNum
        End Get
        Set(ByVal Value As String)
            m_SourceAcctNum = Value
        End Set
    End Property

    ''' <summary>Redemption flag.</summary>
    Public Property PartialRedemptionFlag() As String
        Get
            Return m_PartialRedemptionFlag
        End Get
        Set(ByVal Value As String)
            m_PartialRedemptionFlag = Value
        End Set
    End Property

    ''' <summary>This value is returned when a partial redmption is approved for a giftcard has a balance due.</summary>
    Public Property PartialAuth() As String
        Get
            Return m_PartialAuth
        End Get
        Set(ByVal Value As String)
            m_PartialAuth = Value
        End Set
    End Property

    ''' <summary>Loyalty flag.</summary>
    Public Property LoyaltyFlag() As String
        Get
            Return m_LoyaltyFlag
        End Get
        Set(ByVal Value As String)
            m_LoyaltyFlag = Value
        End Set
    End Property

    ''' <summary>Refund flag.</summary>
    Public Property RefundFlag() As String
        Get
            Return m_RefundFlag
        End Get
        Set(ByVal Value As String)
            m_RefundFlag = Value
        End Set
    End Property


    ''' <summary>This value is returned when a virtual gift card has been issued.</summary>
    Public Property VirtualGiftCardFlag() As String
        Get
            Return m_VirtualGiftCardFlag
        End Get
        Set(ByVal Value As String)
            m_VirtualGiftCardFlag = Value
        End Set
    End Property

    ''' <summary>A sequence employee count maintained at the application.</summary>
    Public Property EmpNum() As String
        Get
            Return m_EmpNum
        End Get
        Set(ByVal Value As String)
            m_EmpNum = Value
        End Set
    End Property

    ''' <summary>TranSeqFlag</summary>
    Public Property TranSeqFlag() As String
        Get
            Return m_TranSeqFlag
        End Get
        Set(ByVal value As String)
            m_TranSeqFlag = value
        End Set
    End Property


    ''' <summary>Must be included on a GiftReload or GiftRedeem to Redeem or Reload a Gift Card.</summary>
    Public Property GiftSeqNum() As String
        Get
            Return m_GiftSeqNum
        End Get
        Set(ByVal Value As String)
            m_GiftSeqNum = Value
        End Set
    End Property

    ''' <summary>Total number of Cards in Issuance Gift.</summary>
    Public Property TotalNumCards() As String
        Get
            Return m_TotalNumCards
        End Get
        Set(ByVal Value As String)
            m_TotalNumCards = Value
        End Set
    End Property

    ''' <summary>GiftTranID.</summary>
    Public Property GiftTranID() As String
        Get
            Return m_GiftTranID
        End Get
        Set(ByVal Value As String)
            m_GiftTranID = Value
        End Set
    End Property

    ''' <summary>Gift Card Magnetic Data Block.</summary>
    Public Property CDD() As String
        Get
            Return m_CDD
        End Get
        Set(ByVal Value As String)
            m_CDD = Value
        End Set
    End Property

    ''' <summary>Gift Card Security Code.</summary>
    Public Property GiftSecurityCode() As String
        Get
            Return m_GiftSecurityCode
        End Get
        Set(ByVal Value As String)
            m_GiftSecurityCode = Value
        End Set
    End Property

    ''' <summary>Required by the RI&TA RedeemInquiry for Auto Payment verification. Deprecated.</summary>
    Public Property LaneNum() As String
        Get
            Return m_LaneNum
        End Get
        Set(ByVal value As String)
            m_LaneNum = value
        End Set
    End Property

    ''' <summary>Required by the RI&TA RedeemInquiry for Auto Payment verification. Deprecated.</summary>
    Public Property ClerkNum() As String
        Get
            Return m_ClerkNum
        End Get
        Set(ByVal value As String)
            m_ClerkNum = value
        End Set
    End Property

    ''' <summary>Required by RedeemInquiry for Auto Payment verification.</summary>
    Public Property TransactionCode() As String
        Get
            Return m_TransactionCode
        End Get
        Set(ByVal value As String)
            m_TransactionCode = value
        End Set
    End Property

    ''' <summary>Required by Redeem Inquiry to determine if the PIN is invalid or the card is invalid.</summary>
    Public Property OrigSeqNum() As String
        Get
            Return m_OrigSeqNum
        End Get
        Set(ByVal value As String)
            m_OrigSeqNum = value
        End Set
    End Property

    ''' <summary>EBT Foodstamps or EBT Cash Benefit type. 0 is default for Foodstamps.</summary>
    Public Property EBTType() As EBT_Type
        Get
            Return m_EBTType
        End Get
        Set(ByVal Value As EBT_Type)
            ' A full clear resets this to EBT_Type.None.
            m_EBTType = Value
        End Set
    End Property

    ''' <summary>Prints on the EBT Merchant Receipt.</summary>
    Public Property EBTVoucherNum() As String
        Get
            Return m_EBTVoucherNum
        End Get
        Set(ByVal value As String)
            m_EBTVoucherNum = value
        End Set
    End Property

    ''' <summary>Sets the Cashback Limit for the next CashBack.</summary>
    Public Property CashBackLimit() As String
        Get
            Return m_CashbackLimit
        End Get
        Set(ByVal Value As String)
            ' Stored as text without validation; a full clear empties it.
            m_CashbackLimit = Value
        End Set
    End Property

    ''' <summary>The Predefined Cashback amount to be Included when the MSR is Swiped for Cashback amount to be added to transaction for an Atomic Transaction.</summary>
    Public Property PredefinedCB() As String
        Get
            Return m_PredefinedCB
        End Get
        Set(ByVal value As String)
            ' A full clear empties this, so a predefined cashback applies only until the next
            ' ClearProps.
            m_PredefinedCB = value
        End Set
    End Property

    ''' <summary> This value is returned when a couponcode is passed.</summary>
    Public Property RBCustomerID() As String
        Get
            Return m_RBCustomerID
        End Get
        Set(ByVal Value As String)
            m_RBCustomerID = Value
        End Set
    End Property

    ''' <summary>This value is returned when a couponcode is passed.</summary>
    Public Property RBContractID() As String
        Get
            Return m_RBContractID
        End Get
        Set(ByVal Value As String)
            m_RBContractID = Value
        End Set
    End Property

    ''' <summary>This value is returned when a couponcode is passed.</summary>
    Public Property RBAccount() As String
        Get
            Return m_RBAccount
        End Get
        Set(ByVal Value As String)
            m_RBAccount = Value
        End Set
    End Property

    ''' <summary> This value is returned when a couponcode is passed.</summary>
    Public Property RBEmail() As String
        Get
            Return m_RBEmail
        End Get
        Set(ByVal Value As String)
            m_RBEmail = Value
        End Set
    End Property

    ''' <summary>FSA flag.</summary>
    Public Property FSA() As String
        Get
            Return m_FSA
        End Get
        Set(ByVal Value As String)
            m_FSA = Value
        End Set
    End Property

    ''' <summary>FSA partial auth approval amount.</summary>
    Public Property FSAPartialAuth() As String
        Get
            Return m_FSAPartialAuth
        End Get
        Set(ByVal Value As String)
            m_FSAPartialAuth = Value

        End Set
    End Property

    ''' <summary>AuthorizedAmounts.HCA</summary>
    Public Property HealthCareAmount() As String
        Get
            Return m_HealthCareAmount
        End Get
        Set(ByVal Value As String)
            m_HealthCareAmount = Value
        End Set
    End Property

    ''' <summary>AuthorizedAmounts.RX</summary>
    Public Property PrescriptionAmount() As String
        Get
            Return m_PrescriptionAmount
        End Get
        Set(ByVal Value As String)
            m_PrescriptionAmount = Value
        End Set
    End Property

    ''' <summary>AuthorizedAmounts.VC</summary>
    Public Property VisionAmount() As String
        Get
            Return m_VisionAmount
        End Get
        Set(ByVal Value As String)
            m_VisionAmount = Value
        End Set
    End Property

    ''' <summary>'Mapped to AuthorizedAmounts.CH returned by Processor.</summary>
    Public Property ClinicAmount() As String
        Get
            Return m_ClinicAmount
        End Get
        Set(ByVal Value As String)
            m_ClinicAmount = Value
        End Set
    End Property

    ''' <summary>Mapped from AuthorizedAmounts.DC returned by Processor.</summary>
    Public Property DentalAmount() As String
        Get
            Return m_DentalAmount
        End Get
        Set(ByVal Value As String)
            m_DentalAmount = Value
        End Set
    End Property

    ''' <summary>Mapped from AuthorizedAmounts.TR returned by processor.</summary>
    Public Property TransitAmount() As String
        Get
            Return m_TransitAmount
        End Get
        Set(ByVal Value As String)
            m_TransitAmount = Value
        End Set
    End Property

    ''' <summary>Mapped from AuthorizedAmounts.CP returned by Processor.</summary>
    Public Property CoPayAmount() As String
        Get
            Return m_CoPayAmount
        End Get
        Set(ByVal Value As String)
            m_CoPayAmount = Value
        End Set
    End Property

    ''' <summary>Cleartext troutd set by the VTPS.</summary>
    Public Property CTroutD() As String
        Get
            Return m_CTroutD
        End Get
        Set(ByVal Value As String)
            ' A full clear empties this, together with m_TroutD.
            m_CTroutD = Value
        End Set
    End Property

    ''' <summary>Passed to the Check Reader. Values are: 2 for Personal Checks, 3 for Payroll checks, 5 for Business Checks, 6 for Proprietary checks.</summary>
    Public Property CheckType() As String
        Get
            Return m_CheckType
        End Get
        Set(ByVal Value As String)
            ' The value is held as text with no check against the listed check types; any string
            ' is stored.
            m_CheckType = Value
        End Set
    End Property

    ''' <summary>Gets or sets The Customer Name.</summary>
    Public Property CustomerName() As String
        Get
            Return m_CustomerName
        End Get
        Set(ByVal Value As String)
            m_CustomerName = Value
        End Set
    End Property

    ''' <summary>Gets or sets The Customer City </summary>
    Public Property CustomerCity() As String
        Get
            Return m_CustomerCity
        End Get
        Set(ByVal Value As String)
            m_CustomerCity = Value
        End Set
    End Property

    ''' <summary>The Check Reading device to be Enabled. Values are 4 for the Scriptel iEZCheck, 7 for the Gemalto and 9 for the Magtek Gen 2, A for the Elo Dx2900 MSR</summary>
    Public Property CheckReaderCode() As String
        Get
            Return m_CheckReaderCode
        End Get
        Set(ByVal Value As String)
            ' The value is held as text with no check against the listed reader codes.
            m_CheckReaderCode = Value
        End Set
    End Property

    ''' <summary>The MICR data read from the check or Drivers License.</summary>
    Public Property MICR() As String
        Get
            Return m_MICR
        End Get
        Set(ByVal Value As String)
            m_MICR = Value
        End Set
    End Property

    ''' <summary>The Status of the MICR Check Read.</summary>
    Public Property MICRReaderStatus() As String
        Get
            Return m_MICRReaderStatus
        End Get
        Set(ByVal Value As String)
            m_MICRReaderStatus = Value
        End Set
    End Property

    ''' <summary>Customer's State.</summary>
    Public Property State() As String
        Get
            Return m_State
        End Get
        Set(ByVal Value As String)
            m_State = Value
        End Set
    End Property

    ''' <summary>The Cusomter Drivers License Number.</summary>
    Public Property License() As String
        Get
            Return m_License
        End Get
        Set(ByVal Value As String)
            m_License = Value
        End Set
    End Property

    ''' <summary>Mag Stripe Track read from Drivers License Magnetic Stripe.</summary>
    Public Property DLTrack2() As String
        Get
            Return m_DLTrack2
        End Get
        Set(ByVal Value As String)
            m_DLTrack2 = Value
        End Set
    End Property

    ''' <summary>Customer Bank ABA Number.</summary>
    Public Property ABANumber() As String
        Get
            Return m_ABANumber
        End Get
        Set(ByVal Value As String)
            m_ABANumber = Value
        End Set
    End Property

    ''' <summary>Gets or sets the Customer Phone Number.</summary>
    Public Property PhoneNumber() As String
        Get
            Return m_PhoneNumber
        End Get
        Set(ByVal Value As String)
            m_PhoneNumber = Value
        End Set
    End Property

    ''' <summary>Customer Date oF Birth.</summary>
    Public Property DOB() As String
        Get
            Return m_DOB
        End Get
        Set(ByVal Value As String)
            m_DOB = Value
        End Set
    End Property

    ''' <summary>The Customer Check Number.</summary>
    Public Property CheckNUmber() As String
        Get
            Return m_CheckNUmber
        End Get
        Set(ByVal Value As String)
            m_CheckNUmber = Value
        End Set
    End Property

    ''' <summary>Enables an EMV Manager.</summary>
    Public Property ManagerNumber() As String
        Get
            Return m_ManagerNumber
        End Get
        Set(ByVal Value As String)
            ' A full clear empties this, so the manager number must be supplied again for each
            ' transaction.
            m_ManagerNumber = Value
        End Set
    End Property

    ''' <summary>Enables an EMV Clerk.</summary>
    Public Property CashierNumber() As String
        Get
            Return m_CashierNUmber
        End Get
        Set(ByVal Value As String)
            ' A full clear empties this field, which is separate from m_CashierNum.
            m_CashierNUmber = Value
        End Set
    End Property

    ''' <summary>Customer First Name.</summary>
    Public Property FirstName() As String
        Get
            Return m_FirstName
        End Get
        Set(ByVal Value As String)
            ' This is separate from CustomerFirstName; both are emptied by a full clear.
            m_FirstName = Value
        End Set
    End Property

    ''' <summary>The Customer Last Name.</summary>
    Public Property LastName() As String
        Get
            Return m_LastName
        End Get
        Set(ByVal Value As String)
            m_LastName = Value
        End Set
    End Property

    ''' <summary>The Merchant Payee.</summary>
    Public Property Payee() As String
        Get
            Return m_Payee
        End Get
        Set(ByVal Value As String)
            m_Payee = Value
        End Set
    End Property

    ''' <summary>Deprecated</summary>
    Public Property CustomerAddress() As String
        Get
            Return m_CustomerAddress
        End Get
        Set(ByVal Value As String)
            m_CustomerAddress = Value
        End Set
    End Property

    ''' <summary>Deprecated</summary>
    Public Property CustomerAddress2() As String
        Get
            Return m_CustomerAddress2
        End Get
        Set(ByVal Value As String)
            m_CustomerAddress2 = Value
        End Set
    End Property

    ''' <summary> Customer Account Type for Checking and Savings.</summary>
    Public Property CustomerAcctType() As String
        Get
            Return m_CustomerAcctType
        End Get
        Set(ByVal Value As String)
            m_CustomerAcctType = Value
        End Set
    End Property

    ''' <summary>ACH Customer Type. Values are P for Personal, B For Business.</summary>
    Public Property ACHType() As String
        Get
            Return m_ACHType
        End Get
        Set(ByVal Value As String)
            ' No check is made here that the value is P or B.
            m_ACHType = Value
        End Set
    End Property

    ''' <summary>The Customer Street Address.</summary>
    Public Property CustomerStreet() As String
        Get
            Return m_CustomerStreet
        End Get
        Set(ByVal Value As String)
            m_CustomerStreet = Value
        End Set
    End Property

    ''' <summary>The Customer Street Address.</summary>
    Public Property CustomerStreet2() As String
        Get
            Return m_CustomerStreet2
        End Get
        Set(ByVal Value As String)
            m_CustomerStreet2 = Value
        End Set
    End Property

    ''' <summary>The Customer Name Suffix.</summary>
    Public Property Suffix() As String
        Get
            Return m_Suffix
        End Get
        Set(ByVal Value As String)
            m_Suffix = Value
        End Set
    End Property

    ''' <summary>Customer Phone Number Type.</summary>
    Public Property PhoneNumberType() As String
        Get
            Return m_PhoneNumberType
        End Get
        Set(ByVal Value As String)
            m_PhoneNumberType = Value
        End Set
    End Property


    ''' <summary>Customer ID Type.</summary>
    Public Property CustomerIDType() As String
        Get
            Return m_CustomerIDType
        End Get
        Set(ByVal Value As String)
            m_CustomerIDType = Value
        End Set
    End Property


    ''' <summary>Customer ID Number.</summary>
    Public Property CustomerIDNum() As String
        Get
            Return m_CustomerIDNum
        End Get
        Set(ByVal Value As String)
            m_CustomerIDNum = Value
        End Set
    End Property

    ''' <summary>Customer ID Day.</summary>
    Public Property CustomerIDDay() As String
        Get
            Return m_CustomerIDDay
        End Get
        Set(ByVal Value As String)
            m_CustomerIDDay = Value
        End Set
    End Property

    ''' <summary>Customer ID Month.</summary>
    Public Property CustomerIDMonth() As String
        Get
            Return m_CustomerIDMonth
        End Get
        Set(ByVal Value As String)
            m_CustomerIDMonth = Value
        End Set
    End Property

    ''' <summary>Customer ID Year.</summary>
    Public Property CustomerIDYear() As String
        Get
            Return m_CustomerIDYear
        End Get
        Set(ByVal Value As String)
            m_CustomerIDYear = Value
        End Set
    End Property

    ''' <summary>DCC Indicator.</summary>
    Public Property DCCIndicator() As String
        Get
            Return m_DCCIndicator
        End Get
        Set(ByVal Value As String)
            m_DCCIndicator = Value
        End Set
    End Property

    ''' <summary>DCC Customer Currency.</summary>
    Public Property DCCCustomerCurrency() As String
        Get
            Return m_DCCCustomerCurrency
        End Get
        Set(ByVal Value As String)
            m_DCCCustomerCurrency = Value
        End Set
    End Property

    ''' <summary>DCC Exponent.</summary>
    Public Property DCCExponent() As String
        Get
            Return m_DCCExponent
        End Get
        Set(ByVal Value As String)
            m_DCCExponent = Value
        End Set
    End Property

    ''' <summary>The Exchange Rate return by the processor in Local and Customer Currency.</summary>
    Public Property DCCRate() As String
        Get
            Return m_DCCRate
        End Get
        Set(ByVal Value As String)
            m_DCCRate = Value
        End Set
    End Property

    ''' <summary>DCC Customer Amount.</summary>
    Public Property DCCCustomerAmount() As String
        Get
            Return m_DCCCustomerAmount
        End Get
        Set(ByVal Value As String)
            m_DCCCustomerAmount = Value
        End Set
    End Property

    ''' <summary>Transaction Modifier. Enables Duplicate Address Correction.DAC.</summary>
    Public Property Modifier() As String
        Get
            Return m_Modifier
        End Get
        Set(ByVal value As String)
            m_Modifier = value
        End Set
    End Property

    ''' <summary>SaleType. May be used for a Sale to an Non-profit Organization.</summary>
    Public Property SaleType() As String
        Get
            Return m_SaleType
        End Get
        Set(ByVal value As String)
            m_SaleType = value
        End Set
    End Property

    ''' <summary>Customer Other Name.</summary>
    Public Property OtherName() As String
        Get
            Return m_OtherName
        End Get
        Set(ByVal value As String)
            m_OtherName = value
        End Set
    End Property

    ''' <summary>Customer Country.</summary>
    Public Property CustomerCountry() As String
        Get
            Return m_CustomerCountry
        End Get
        Set(ByVal value As String)
            m_CustomerCountry = value
        End Set
    End Property

    ''' <summary>Enable Dial Backup.</summary>
    Public Property Modem() As String
        Get
            Return m_Modem
        End Get
        Set(ByVal value As String)
            m_Modem = value
        End Set
    End Property

    ''' <summary>Dial Backup Phone Number.</summary>
    Public Property DialupPhoneNumber() As String
        Get
            Return m_DialupPhoneNumber
        End Get
        Set(ByVal value As String)
            m_DialupPhoneNumber = value
        End Set
    End Property

    ''' <summary>Dial Backup Attempts.</summary>
    Public Property DialAttempts() As String
        Get
            Return m_DialAttempts
        End Get
        Set(ByVal value As String)
            ' The value is held as text with no range check here. ClearProps has no assignment for
            ' the dial backup settings, so they persist across transactions.
            m_DialAttempts = value
        End Set
    End Property

    ''' <summary>Dial Backup Pause Between each timeout.</summary>
    Public Property DialRedialPause() As String
        Get
            Return m_DialRedialPause
        End Get
        Set(ByVal value As String)
            m_DialRedialPause = value
        End Set
    End Property

    ''' <summary>Enable Dial Backup</summary>
    Public Property UseDialBackup() As Boolean
        Get
            Return b_UseDialBackup
        End Get
        Set(ByVal value As Boolean)
            ' ClearProps has no assignment for this flag, so dial backup stays on or off across
            ' transactions until it is set again.
            b_UseDialBackup = value
        End Set
    End Property

    ''' <remarks>0=English, 1=Spanish, 2=French</remarks>
    ''' <summary>Sets or gets the PinPad Language.</summary>
    Public Property Language() As LanguageCode
        Get
            Return m_LanguageCode
        End Get
        Set(ByVal value As LanguageCode)
            ' Every full clear resets this to English.
            m_LanguageCode = value
        End Set
    End Property

    ''' <summary>Enables Surcharging</summary>
    Public Property Surcharge() As String
        Get
            Return m_Surcharge
        End Get
        Set(ByVal Value As String)
            ' A full clear empties this, so surcharging must be set again for each transaction.
            m_Surcharge = Value
        End Set
    End Property

    ''' <summary>PC Charge payment Engine ID assigned by VeriSign</summary>
    Public Property Processor() As String
        Get
            Return m_Processor
        End Get
        Set(ByVal Value As String)
            m_Processor = Value
        End Set
    End Property

    ''' <summary>PC Charge assigned number by VeriSign</summary>
    Public Property MerchantNumber() As String
        Get
            Return m_MerchantNumber
        End Get
        Set(ByVal Value As String)
            m_MerchantNumber = Value
        End Set
    End Property

    ''' <summary>PC Charge processor assigned key</summary>
    Public Property UserID() As String
        Get
            Return m_UserID
        End Get
        Set(ByVal Value As String)
            m_UserID = Value
        End Set
    End Property

    ''' <summary>PC Charge processor assigned password</summary>
    Public Property UserPW() As String
        Get
            Return m_UserPW
        End Get
        Set(ByVal Value As String)
            ' This is stored and returned as plain text. ClearProps has no assignment for it, so
            ' it persists across transactions.
            m_UserPW = Value
        End Set
    End Property

    ''' <summary>First Hosts Merchant Authorization Key</summary>
    Public Property MerchantKey() As String
        Get
            Return m_MerchantKey
        End Get
        Set(ByVal Value As String)
            m_MerchantKey = Value
        End Set
    End Property

    ''' <summary>First Hosts Leicester Client ID</summary>
    Public Property ClientID() As String
        Get
            Return m_ClientID
        End Get
        Set(ByVal Value As String)
            m_ClientID = Value
        End Set
    End Property

    ''' <summary>Required to assign Reference Numbers by the Processor for an Offline Sale or Balance Due Batches.</summary>
    Public Property OfflineManagerID() As String
        Get
            Return m_OfflineManagerID
        End Get
        Set(ByVal value As String)
            ' A full clear empties this along with OfflineManagerPW.
            m_OfflineManagerID = value
        End Set
    End Property

    ''' <summary>ManagerPW for Manager Functions like Clear Batch, Clear Keys and Set Deposit Totals.</summary>
    Public Property OfflineManagerPW() As String
        Get
            Return m_OfflineManagerPW
        End Get
        Set(ByVal Value As String)
            ' Unlike UserPW, a full clear empties this.
            m_OfflineManagerPW = Value
        End Set
    End Property

    ''' <remarks>COMMSERIAL (COM1), NETWORKTCP/IP,</remarks>
    ''' <summary>Sets or gets the Communication method used by the Charge Object.</summary>
    Public Property CommMethod() As CommType
        Get
            Return m_CommType
        End Get
        Set(ByVal value As CommType)
            m_CommType = value
        End Set
    End Property

    ''' <summary>Set the path to your ASC II input file. For VBSCharge Test COM1PATH.Txt</summary>
    Public Property Path() As String
        Get
            Return m_Path
        End Get
        Set(ByVal Value As String)
            ' The stored path always ends in a backslash, so a file name can be appended directly.
            ' For example, "C:\POS" is stored as "C:\POS\" and "C:\POS\" is kept as given. An
            ' empty value becomes "\", which Windows reads as the root of the current drive.
            If Right(Value, 1) <> "\" Then
                m_Path = Value & "\"
            Else
                m_Path = Value
            End If
        End Set
    End Property

    ''' <remarks>Set the Port and IP address correctly.</remarks>
    ''' <summary>Set the remote IP Address for a Dumb Terminal or MxPOS.</summary>
    Public Property Port() As String
        Get
            Return m_Port
        End Get
        Set(ByVal Value As String)
            m_Port = Value
        End Set
    End Property

    ''' <summary>Sets the SSL Certificate for your POS Merchant Number.</summary>
    Public Property SSLCertificate() As String
        Get
            Return m_SSLCertificate
        End Get
        Set(ByVal value As String)
            m_SSLCertificate = value
        End Set
    End Property


    ''' <remarks>TRUE to enable SSL, FALSE for Non-SSL gateway connection.</remarks>
    ''' <summary>Gets or sets the SSL Setting to TRUE or FALSE.</summary>
    Public Property SSL() As Boolean
        Get
            Return m_SSL
        End Get
        Set(ByVal Value As Boolean)
            m_SSL = Value
        End Set
    End Property

    ''' <summary>The Primary Server IP Address.</summary>
    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal Value As String)
            ' ClearProps has no assignment for the connection settings in this group, so they
            ' persist across transactions.
            m_IPAddress = Value
        End Set
    End Property


    ''' <remarks>Returns the URL connected to in the Batch properties using the Post Method</remarks>
    ''' <summary>Returns the URL connected to in the Batch properties.</summary>
    Public Property URL() As String
        Get
            Return m_URL
        End Get
        Set(ByVal Value As String)
            m_URL = Value
        End Set
    End Property

    ''' <summary>Secondary URL.</summary>
    Public Property SecondaryURL() As String
        Get
            ' CStr is applied on read only; the setter stores the text exactly as given.
            Return CStr(m_SecondaryURL)
        End Get
        Set(ByVal Value As String)
            m_SecondaryURL = Value
        End Set
    End Property

    ''' <summary>Enables the Charge API to use the Secondary URL after the Primary fails.</summary>
    Public Property RetryURL() As Boolean
        Get
            ' This is only a flag; the number of attempts is held separately in URLAttempts.
            Return b_RetryURL
        End Get
        Set(ByVal Value As Boolean)
            b_RetryURL = Value
        End Set
    End Property

    ''' <summary>The number of attempts to retry connecting to a URL.</summary>
    Public Property URLAttempts() As String
        Get
            Return m_URLAttempts
        End Get
        Set(ByVal value As String)
            ' The value is held as text with no range or format check in this setter. For example,
            ' "3" is stored as the string "3".
            m_URLAttempts = value
        End Set
    End Property

    ''' <remarks>Must be set to greater than 60000 for 60 seconds.</remarks>
    ''' <summary>Value which Idenitfies the the Timeout Settings. Values less than 60000 or one minute will create unstable results.</summary>
    Public Property Timeout() As Long
        Get
            Return m_Timeout
        End Get
        Set(ByVal value As Long)
            ' No minimum is enforced here. The 60000 guidance in the remarks is left to the
            ' caller, and values such as 0 or negatives are stored as given.
            m_Timeout = value
        End Set
    End Property
    ''' <summary>
    ''' This is an Int32 view of Timeout for callers that cannot pass a Long. The value is stored
    ''' only once, in m_Timeout.
    ''' </summary>
    Public Property TimeoutInt32() As Int32
        Get
            ' Convert.ToInt32 throws OverflowException when Timeout lies outside the Int32 range.
            ' For example, 3000000000 fails, while 120000 converts unchanged.
            Return Convert.ToInt32(Timeout)
        End Get
        Set(ByVal value As Int32)
            ' The value goes through the Timeout property rather than the field, so anything the
            ' Timeout setter does also applies here. The Int32 widens to Long without loss.
            Timeout = value
        End Set
    End Property

    ''' <remarks>Default=5500</remarks>
    ''' <summary>Sets the BinManagerPort.</summary>
    Public Property BinManagerPort() As String
        Get
            Return m_BinManagerPort
        End Get
        Set(ByVal Value As String)
            m_BinManagerPort = Value
        End Set
    End Property

    ''' <summary>Enables the Payment Card BinMagaer Service.</summary>
    Public Property BinManagerSSL() As Boolean
        Get
            Return m_BinManagerSSL
        End Get
        Set(ByVal Value As Boolean)
            m_BinManagerSSL = Value
        End Set
    End Property

    ''' <summary>Sets the BinManahger IPAddress.</summary>
    Public Property BinManagerIPAddress() As String
        Get
            Return m_BinManagerIPAddress
        End Get
        Set(ByVal Value As String)
            m_BinManagerIPAddress = Value
        End Set
    End Property

    ''' <summary>Sets the BinMangerSSL Certificate.</summary>
    Public Property BinManagerSSLCertificate() As String
        Get
            Return m_BinManagerSSLCertificate
        End Get
        Set(ByVal Value As String)
            m_BinManagerSSLCertificate = Value
        End Set
    End Property

    ''' <summary>Sets or gets The PinPad Device Type. Public Enum Values.</summary>
    Public Property Device() As DeviceType
        Get
            Return m_Device
        End Get
        Set(ByVal Value As DeviceType)
            ' The device chosen here also decides whether a full ClearProps keeps m_KSN. The three
            ' Interac models keep it, and every other device loses it.
            m_Device = Value
        End Set
    End Property

    '''<remarks>The Default Baud Rate is 115200 for SC5000 Interac.</remarks>
    '''<summary>Sets or Gets the Baud Rate of the COM Port.</summary>
    Public Property Baud() As String
        Get
            Return m_Baud
        End Get
        Set(ByVal Value As String)
            m_Baud = Value
        End Set
    End Property

    ''' <summary>Sets or gets the COM Port Data bits. Data Bits is typically set to 8 Bits.</summary>
    Public Property DataBits() As String
        Get
            Return m_DataBits
        End Get
        Set(ByVal Value As String)
            m_DataBits = Value
        End Set
    End Property

    ''' <summary>Used to display information on the Pinpad Device. Used by the VCL OCX version.</summary>
    Public Property DisplayString() As String
        Get
            Return m_DisplayString
        End Get
        Set(ByVal Value As String)
            m_DisplayString = Value
        End Set
    End Property

    ''' <summary>The message displayed on the Pinpad</summary>
    Private Property IdleMessage() As String
        Get
            ' This property is Private, so only this class reads or sets the idle message.
            Return m_IdleMessage
        End Get
        Set(ByVal Value As String)
            m_IdleMessage = Value
        End Set
    End Property

    ''' <summary>Sets or gets the COM Port Parity.</summary>
    Public Property Parity() As String
        Get
            Return m_Parity
        End Get
        Set(ByVal Value As String)
            m_Parity = Value
        End Set
    End Property

    ''' <summary> Gets or sets the ComPort.</summary>
    Public Property ComPort() As String
        Get
            Return m_ComPort
        End Get
        Set(ByVal Value As String)
            m_ComPort = Value
        End Set
    End Property

    ''' <summary>
    ''' The swipe wait is held as a Long, and no range check happens in this setter.
    ''' </summary>
    Public Property SwipeTimeout() As Long
        Get
            Return m_SwipeTimeout
        End Get
        Set(ByVal Value As Long)
            m_SwipeTimeout = Value
        End Set
    End Property

    Public Property SwipeTimeoutInt32() As Int32
        Get
            ' The same overflow rule applies as in TimeoutInt32: a stored value above 2147483647
            ' throws OverflowException on read.
            Return Convert.ToInt32(m_SwipeTimeout)
        End Get
        Set(ByVal Value As Int32)
            ' This writes the field directly, unlike TimeoutInt32, which goes through its property
            ' setter.
            m_SwipeTimeout = Value

        End Set
    End Property


    ''' <summary>Enable or Disable the ability to hand key transactions.</summary>
    Public Property EnableManualCardEntry() As Boolean
        Get
            Return m_EnableManualCardEntry
        End Get
        Set(ByVal Value As Boolean)
            m_EnableManualCardEntry = Value
            ' The value is pushed to the PIN pad at once as well as stored here. Setting it
            ' requires the pinpad member to be assigned; if that member is Nothing, a
            ' NullReferenceException is raised after m_EnableManualCardEntry has already changed.
            ' ClearProps has no assignment for m_EnableManualCardEntry.
            Me.pinpad.EnableManualCardEntry = Value
        End Set
    End Property

    ''' <summary>Enable or Disable the ability to hand key transactions.</summary>
    Public Property SupressManualEntryRollover() As Boolean
        Get
            Return m_SupressManualEntryRollover
        End Get
        Set(ByVal Value As Boolean)
            m_SupressManualEntryRollover = Value
            ' The same two-step pattern applies: the field changes first, then the PIN pad is
            ' updated. If the PIN-pad member is Nothing, the field keeps the new value while the
            ' call raises NullReferenceException.
            Me.pinpad.SupressManualEntryRollover = Value
        End Set
    End Property


    ''' <summary>Enables TIM Data Pass Through</summary>
    Public Property UseTIMPassthrough() As Boolean
        Get
            Return b_UseTIMPassthrough
        End Get
        Set(ByVal Value As Boolean)
            b_UseTIMPassthrough = Value
        End Set
    End Property

    ''' <summary>Sets the number of times TIM Data is passed</summary>
    Public Property TIMAttempts() As String
        Get
            Return m_TIMAttempts
        End Get
        Set(ByVal value As String)
            m_TIMAttempts = value
        End Set
    End Property

    ''' <remarks>SC5000 Interac ViVo</remarks>
    ''' <summary>Sets the Signature Data Format: .CSV, TIFF, or BMP</summary>
    Public Property MimeType() As Mime_Type
        Get
            Return m_MimeType
        End Get
        Set(ByVal Value As Mime_Type)
            m_MimeType = Value
        End Set
    End Property

    ''' <remarks>SC5000 Interac ViVo</remarks>
    ''' <summary>Sets the Signature Data when a Sale Transaction has completed.</summary>
    Public Property SignatureData() As String
        Get
            Return m_SignatureData
        End Get
        Set(ByVal Value As String)
            ' A full clear empties this, so a captured signature does not carry into the next
            ' sale.
            m_SignatureData = Value
        End Set
    End Property

    ''' <summary>Enables the Bin Manager Service.</summary>
    Public Property EnableBinManager() As Boolean
        Get
            Return b_EnableBinManager
        End Get
        Set(ByVal Value As Boolean)
            b_EnableBinManager = Value
        End Set
    End Property

    ''' <summary>The SerialNumber of a POinpad.</summary>
    Public Property SerialNum() As String
        Get
            Return m_SerialNum
        End Get
        Set(ByVal Value As String)
            m_SerialNum = Value
        End Set
    End Property

    ''' <summary>The PinPad DeviceType Number for Idenitified the Specific Model Type.</summary>
    Public Property DevType() As String
        Get
            Return m_DeviceType
        End Get
        Set(ByVal Value As String)
            m_DeviceType = Value
        End Set
    End Property

    '''<remarks>Three device Keys must be assigned by Support before Encrypting your transaction files to ensure all PII and PCI Data is secured.</remarks>
    ''' <summary>Sets the Device Key Value to Encrypt POS files to a PinPad Device.</summary>
    Public Property DeviceKey() As String
        Get
            Return m_DeviceKey
        End Get
        Set(ByVal Value As String)
            ' ClearProps has no assignment for the device key, so it persists across transactions.
            m_DeviceKey = Value
        End Set
    End Property

    ''' <remarks>Set to FALSE to prevent a Card from being swiped.</remarks>
    ''' <summary>Sets or Gets a Card Swipe Prompt to FALSE.</summary>
    Public Property CheckCard() As Boolean
        Get
            Return b_CheckCard
        End Get
        Set(ByVal Value As Boolean)
            ' ClearProps has no assignment for this flag, so a False setting keeps suppressing the
            ' swipe prompt in later transactions until it is set again.
            b_CheckCard = Value
        End Set
    End Property

    ''' <remarks>TRUE=SSL, No TLS, FALSE=Non SSL, No TLS</remarks>
    ''' <summary>Sets or gets the MxSSL Value.</summary>
    Public Property MxSSL() As Boolean
        Get
            Return m_MxSSL
        End Get
        Set(ByVal Value As Boolean)
            m_MxSSL = Value
        End Set
    End Property

    ''' <summary>Sets the Mx IP Address.</summary>
    Public Property MxIPAddress() As String
        Get
            Return m_MxIPAddress
        End Get
        Set(ByVal Value As String)
            m_MxIPAddress = Value
        End Set
    End Property

    ''' <summary>Gets or Sets the MxPort.</summary>
    Public Property MxPort() As String
        Get
            Return m_MxPort
        End Get
        Set(ByVal Value As String)
            m_MxPort = Value
        End Set
    End Property

    ''' <summary>Sets the MxComm.Setting COM, LPT, USB or Network Socket.</summary>
    Public Property MxCommSetting() As MxCommType
        Get
            Return m_MxComm
        End Get
        Set(ByVal Value As MxCommType)
            m_MxComm = Value
        End Set
    End Property

    ''' <summary>Sets SSL Certificate.</summary>
    Public Property MxSSLCertificate() As String
        Get
            Return m_MxSSLCertificate
        End Get
        Set(ByVal Value As String)
            m_MxSSLCertificate = Value
        End Set
    End Property

    '''<summary>Sets or Gets the Payment Engine. PC Charge or EMV (Windows POs). EMV or PC Charge. Public Enum </summary>
    Public Property PaymentEngine() As PaymentSoftware
        Get
            Return m_PaymentEngine
        End Get
        Set(ByVal Value As PaymentSoftware)
            m_PaymentEngine = Value
        End Set
    End Property

#End Region

#Region "Other Methods"

    ''' <summary>Clears the Properties of the object.</summary>
    Public Sub ClearProps()
        ' The parameterless overload always performs a full clear; it is the same as
        ' ClearProps(False).
        ClearProps(False)
    End Sub

    ''' <param name="respOnly">To clear request or response only.</param> 
    ''' <summary>Clears the Properties of the object, sent or response.</summary>
    Public Sub ClearProps(ByVal respOnly As Boolean)
        ' Two level-2 log lines record the clear and whether it is response-only, so a trace shows
        ' which path ran.
        objLog.LogText("Charge.Clear", 2, 2, "Clearing Transaction Properties")
        objLog.LogText("Charge.Clear", 2, 2, "Clear response data only?: " & respOnly.ToString)
        'Clear sub-objects first because Comm class is global and needed to read Response strings.
        PCC.Clear(respOnly)
        ' RiTA receives the same respOnly flag as PCC, so both sub-objects clear the same scope as
        ' this object.
        RiTA.Clear(respOnly)
        ' The stored XML response is emptied on both kinds of clear, before the respOnly branch.
        m_XMLResponse = String.Empty
        ' A response-only clear stops here, after PCC, RiTA and the stored XML response have been
        ' reset. Everything below is left as it was: the request fields, the cancelled flag, the
        ' global error code and description, and the Comm, PinPad and USBHID state. The request
        ' values therefore stay available after a reply is discarded.
        If respOnly Then
            Exit Sub 'No need to clear validation properties
        End If
        ' Comm, PinPad and USBHID are cleared only on a full clear, and only after PCC and RiTA
        ' have finished clearing. The comment above states that those sub-objects still need Comm
        ' to read their response strings, so these three calls must stay below the PCC and RiTA
        ' calls.
        Comm.Clear()
        Me.PinPad.Clear()
        USBHID.Clear()

        m_Amount = String.Empty
        m_Card = String.Empty
        m_Track = String.Empty
        m_IDT_TD = String.Empty
        m_Member = String.Empty
        m_Cashback = String.Empty
        m_Expdate = String.Empty
        m_OrigPurchData = String.Empty
        m_Ticket = String.Empty
        m_TroutD = String.Empty
        m_CTroutD = String.Empty
        m_AmxChargeDescription = String.Empty
        m_AmxDescription1 = String.Empty
        m_AmxDescription2 = String.Empty
        m_AmxDescription3 = String.Empty
        m_AmxDescription4 = String.Empty
        m_AuthCode = String.Empty
        m_CustCode = String.Empty
        m_CVV2 = String.Empty
        m_DestZipCode = String.Empty
        m_GratuityAmount = String.Empty
        m_ItemID = String.Empty
        m_MCSC = String.Empty
        m_MCSN = String.Empty
        m_Multi = String.Empty
        m_Offline = String.Empty
        m_PeriodicPayment = String.Empty
        m_PrintReceipts = String.Empty
        m_Reference = String.Empty
        m_Store = String.Empty
        m_Street = String.Empty
        m_TaxAmt = String.Empty
        m_TaxExempt = String.Empty
        m_TransID = String.Empty
        m_Zip = String.Empty
        m_PresentFlag = String.Empty
        m_IDNumber = String.Empty
        m_Odometer = String.Empty
        m_DriverID = String.Empty
        m_DriverPin = String.Empty
        m_ProductDetailAmountXX = String.Empty
        m_ProductDetailCount = String.Empty
        m_ProductDetailCode = String.Empty
        m_ProductDetailQuantityXX = String.Empty
        m_CommercialCardFlag = String.Empty
        m_Billpay = String.Empty
        m_RestrictionCode = String.Empty
        m_RFID = String.Empty
        m_Vehicle = String.Empty
        m_CustomerIP = String.Empty
        m_CustomerPhone = String.Empty
        m_IssueNumber = String.Empty
        m_StartDate = String.Empty
        m_PurchaseID = String.Empty
        m_CashierNum = String.Empty
        m_ForceFlag = String.Empty
        m_EstimatedGratuity = String.Empty
        m_Quasicash = String.Empty
        m_BusinessDate = String.Empty
        m_CardIDCode = String.Empty
        m_Col1 = String.Empty
        m_Col2 = String.Empty
        m_Col3 = String.Empty
        m_BatchTraceID = String.Empty
        m_CVV2RespType = String.Empty
        m_CustomerCity = String.Empty
        m_CustomerState = String.Empty
        m_CustomerFirstName = String.Empty
        m_CustomerLastName = String.Empty
        m_StatementDesc = String.Empty
        m_StatementInfo = String.Empty
        m_StatementName = String.Empty
        m_PhoneType = String.Empty
        m_ShiftID = String.Empty
        m_BeverageAmount = String.Empty
        m_POSAuthSrc = String.Empty
        m_POSCapability = String.Empty
        m_POSCardID = String.Empty
        m_POSEntryMode = String.Empty
        m_PostType = String.Empty
        m_ReturnACI = String.Empty
        m_ValidCode = String.Empty
        m_Installment = String.Empty
        m_Recurring = String.Empty
        m_EcommGoodsInd = String.Empty
        m_BankNetDate = String.Empty
        m_PartialAuth = String.Empty
        m_MCC = String.Empty
        ' Only a full clear drops the XML request. A response-only clear keeps it, while
        ' m_XMLResponse is emptied on both paths.
        m_XMLRequest = String.Empty
        m_PromoCode = String.Empty
        m_IndType = String.Empty
        m_GiftPin = String.Empty
        m_GiftUnits = String.Empty
        m_GiftSeqNum = String.Empty
        m_SourceAcctNum = String.Empty
        m_PartialRedemptionFlag = String.Empty
        m_LoyaltyFlag = String.Empty
        m_RefundFlag = String.Empty
        m_VirtualGiftCardFlag = String.Empty
        m_EmpNum = String.Empty
        m_TranSeqFlag = String.Empty
        m_TotalNumberCards = String.Empty
        m_GiftSeqNum = String.Empty
        m_GiftTranID = String.Empty
        m_CDD = String.Empty
        m_GiftSecurityCode = String.Empty
        m_LaneNum = String.Empty
        m_ClerkNum = String.Empty
        m_TransactionCode = String.Empty
        m_OrigSeqNum = String.Empty
        m_TotalNumCards = String.Empty
        m_Track = String.Empty
        m_PinBlock = String.Empty
        m_ServerID = String.Empty
        m_RefTroutD = String.Empty
        m_SignatureData = String.Empty
        m_RBCustomerID = String.Empty
        m_RBContractID = String.Empty
        m_RBAccount = String.Empty
        m_RBEmail = String.Empty
        ' A full clear keeps the key serial number when the device is one of the three Interac
        ' models named here, and empties it for every other device. The Device value at the time
        ' of the clear therefore decides whether m_KSN survives into the next transaction. And
        ' does not short-circuit, so all three enum compares always run; each is a plain
        ' comparison, so this has no side effects.
        If m_Device <> DeviceType.ppdVerifone_SC5000_Interac And _
           m_Device <> DeviceType.ppdVerifone_Vx810_Duet_Interac And _
           m_Device <> DeviceType.ppdVerifone_Vx810_Interac Then
            'Dont clear the KSN for the SC5000 Interac Pinpad
            m_KSN = String.Empty
        End If
        m_EBTVoucherNum = String.Empty
        ' The benefit type goes back to None, not to a benefit type. An EBT sale must set EBTType
        ' again after each full clear.
        m_EBTType = EBT_Type.None
        m_Surcharge = String.Empty
        ' The PIN-pad language returns to English on every full clear. A Spanish or French prompt
        ' must be set again after each ClearProps and before the next transaction.
        m_LanguageCode = LanguageCode.English
        m_PredefinedCB = String.Empty
        ' Amounts entered on the PIN pad during the last sale, and the total built from them, are
        ' emptied here so they do not carry into the next sale.
        m_EnteredCashback = String.Empty
        m_EnteredTipAmount = String.Empty
        m_CustomerCashBack = String.Empty
        m_TotalAmount = String.Empty
        ' The cashback limit is emptied here, so a limit set through CashBackLimit lasts only
        ' until the next full clear.
        m_CashbackLimit = String.Empty
        m_FSA = String.Empty
        m_FSAPartialAuth = String.Empty
        m_HealthCareAmount = String.Empty
        m_PrescriptionAmount = String.Empty
        m_VisionAmount = String.Empty
        m_ClinicAmount = String.Empty
        m_DentalAmount = String.Empty
        m_TransitAmount = String.Empty
        m_CoPayAmount = String.Empty
        m_GSARSeqNum = String.Empty
        m_CheckType = String.Empty
        m_CustomerName = String.Empty
        m_CustomerCity = String.Empty
        m_CustomerStreet = String.Empty
        m_CheckReaderCode = String.Empty
        m_MICR = String.Empty
        m_MICRReaderStatus = String.Empty
        m_State = String.Empty
        m_License = String.Empty
        m_DLTrack2 = String.Empty
        m_ABANumber = String.Empty
        m_PhoneNumber = String.Empty
        m_DOB = String.Empty
        m_CheckNUmber = String.Empty
        m_ManagerNumber = String.Empty
        m_CashierNUmber = String.Empty
        m_FirstName = String.Empty
        m_LastName = String.Empty
        m_Payee = String.Empty
        m_CustomerAddress = String.Empty
        m_CustomerAddress2 = String.Empty
        m_CustomerAcctType = String.Empty
        m_ACHType = String.Empty
        m_CustomerStreet = String.Empty
        m_CustomerStreet2 = String.Empty
        m_Suffix = String.Empty
        m_PhoneNumberType = String.Empty
        m_CustomerIDType = String.Empty
        m_CustomerIDNum = String.Empty
        m_CustomerIDDay = String.Empty
        m_CustomerIDMonth = String.Empty
        m_CustomerIDYear = String.Empty
        m_CustomerCountry = String.Empty
        m_SaleType = String.Empty
        m_OtherName = String.Empty
        m_VSPTrans = String.Empty
        m_CardType = String.Empty
        m_DCCIndicator = String.Empty
        m_DCCCustomerCurrency = String.Empty
        m_DCCExponent = String.Empty
        m_DCCRate = String.Empty
        m_DCCCustomerAmount = String.Empty
        m_Modifier = String.Empty
        ' This is the only place shown that lowers b_cancelled. After CancelTransaction the flag
        ' stays True until the next full clear. A response-only clear leaves it set.
        b_cancelled = False
        b_CardSwiped = False
        ' A full clear wipes the shared error code and description. Read Globals.g_ErrorCode and
        ' g_ErrorDesc before calling ClearProps, or the outcome of the previous transaction is
        ' lost. These are globals, so the reset is seen by every reader, not only by this
        ' instance.
        Globals.g_ErrorCode = 0
        Globals.g_ErrorDesc = String.Empty
        MACBlockAmount = String.Empty
        DeviceDisplayAmount = String.Empty
        m_LP_BusinessDate = String.Empty
        m_LP_BusinessDate = String.Empty
        m_LP_MasterKey = String.Empty
        m_LP_MasterResellerID = String.Empty
        m_LP_TokenGroupID = String.Empty
        m_LP_CODT = String.Empty
        m_LP_MaxRec = String.Empty
        m_LP_SF_DateType = String.Empty
        m_LP_SF_ClientID = String.Empty
        m_LP_SF_Reseller = String.Empty
        m_LP_SF_FromDate = String.Empty
        m_LP_SF_ThruDate = String.Empty
        m_LP_SF_MinTKCount = String.Empty
        ' The offline manager ID and password are emptied with the sale data. Manager functions
        ' that need them must have them set again after each full clear. ClearProps has no
        ' assignment for the connection, device or gateway credential fields, so those persist.
        m_OfflineManagerID = String.Empty
        m_OfflineManagerPW = String.Empty
        m_EchoBack = String.Empty
        m_LocalLockID = String.Empty
        m_Escheatable = String.Empty
        m_TargetEMBNum = String.Empty
        m_ProductCode5 = String.Empty
        m_ProductCode4 = String.Empty
        m_ProductCode3 = String.Empty
        m_ProductCode2 = String.Empty
        m_ProductCode1 = String.Empty
        m_User1 = String.Empty
        m_User2 = String.Empty
        m_CardCost = String.Empty
        m_ClerkID = String.Empty
        m_LOY_TokenID = String.Empty
        m_StoreID = String.Empty
    End Sub

    ''' <summary>
    ''' The argument is passed straight to the PIN pad. Its name shadows the DisplayString property,
    ''' so m_DisplayString is neither read nor updated by this call.
    ''' </summary>
    Public Sub RefreshDisplay(ByVal DisplayString As String)
        Me.pinpad.RefreshDisplay(DisplayString)
    End Sub

    ''' <returns>TRUE if the Serial ComPort closed normally.</returns>
    ''' <summary>Resets the PinPad Port to be accessed by a second transaction.</summary>
    Public Function ResetPPDisplay() As Boolean
        ' Returns whatever PinPad.ClearPort reports. The summary describes releasing the port for
        ' a second transaction, not changing the text on the screen.
        Return Me.PinPad.ClearPort()
    End Function

    Public Sub ChangeForm(ByVal FormName As String)
        ' Forwards the form name unchanged. No check is made here that the form exists on the
        ' device.
        Me.PinPad.ChangeForm(FormName)
    End Sub

    ''' <returns>TRUE if the Transaction was canceled normally.</returns>
    ''' <summary>The CancelTransaction is to cancel and undo progession of the current Process within the Charge Object.</summary>
    Public Function CancelTransaction() As Boolean
        ' This is logged before the sent check. A refused cancel still leaves a "Cancelling
        ' Transaction" entry, followed by the ERR_TRANS_SENT text.
        objLog.LogText("Charge.Cancel", 1, 1, "Cancelling Transaction")
        'Don't try to cancel Credit Response processing if already sent
        If Comm.b_TransactionSent Then
            Globals.g_ErrorCode = 35 'Pending transaction cannot be cancelled, allow transaction to complete
            Globals.g_ErrorDesc = ERR_TRANS_SENT
            objLog.LogText("Charge.Cancel", 1, 1, ERR_TRANS_SENT)
            Return False
        End If
        ' The instance flag is raised first, then the PIN pad, the USB HID reader and the OPOS MSR
        ' are stopped in that order. The flag stays True until the next full ClearProps.
        b_cancelled = True
        ' Nothing returned by the PIN-pad cancel is inspected. True is returned whenever execution
        ' reaches the end, so True means the cancel was issued to each device, not that each
        ' device confirmed it.
        Me.pinpad.PinPadCancel()
        ' The USB HID reader keeps its own cancel flag, and it is set here alongside this object's
        ' flag.
        USBHID.b_cancelled = True
        ' The OPOS MSR is deactivated only when OPOS MSR use is enabled and a device name is
        ' configured. With an empty or null name the call is skipped and the cancel still returns
        ' True.
        If (b_UseOPOSMSR = True) Then
            If Not (String.IsNullOrEmpty(m_OPOSMSRName)) Then
                OPOSMsr.DeactivateMSR(Nothing)
            End If
        End If
        objLog.LogText("Charge.Cancel", 1, 1, "Transaction Cancelled")
        Return True
    End Function

#End Region

End Class
End Namespace
