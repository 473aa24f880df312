Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Threading

Namespace SIM
Partial Public Class Charge
#Region "INTERFACE DECLARATIONS"
#Region "Events"
    ''' <summary>
    ''' Shadows hides any inherited member with the same name. lngChoice is ByRef, so a handler can
    ''' write the user's choice back into the variable passed by the raiser.
    ''' </summary>
    Public Shadows Event MessageBox(ByVal strTitle As String, ByVal strText As String, ByVal intIcon As Integer, ByVal intButtons As Integer, ByVal lngMilliSecondTimeOut As Long, ByRef lngChoice As Integer)
    ''' <summary>
    ''' Change names the screen or action, and Notes carries any extra text. PrintReceipt, for
    ''' example, puts the receipt line in Notes.
    ''' </summary>
    Public Shadows Event FormChange(ByVal Change As String, ByVal Notes As String)
#End Region
#Region "Properties"
''' <summary>
''' DispId values fix the COM dispatch ids. Late-bound callers may hold these numbers, so
''' renumbering or reusing an id breaks them. IDispatch callers also look members up by name, so
''' spellings such as StatmentName, CheckNUmber, SupressManualEntryRollover, InitalizePinPad and
''' GetIntenalSeqNum must stay as they are. The properties from here to EnableGift are stored in
''' _Prompts, and the logging pair below in _LogSettings.
''' </summary>
<System.Runtime.InteropServices.DispId(1)> Property PromptForTip() As Boolean
    Get
        ' Properties declared without an access modifier are Public in a VB class, so every
        ' property in this region can be reached from COM. PromptForTip is only a flag. The tip
        ' amount itself goes through GratuityAmount, and after a transaction GetEnteredTipAmount
        ' reads what came back in the response.
        Return _Prompts.Tip
    End Get
    Set(ByVal Value As Boolean)
        ' The setter only stores the flag and prompts for nothing itself. The flag matters only to
        ' code that later reads _Prompts.Tip.
        _Prompts.Tip = Value
    End Set
End Property
''' <summary>
''' PromptForCashback only turns a prompt on or off. The cash-back amount is in the CashBack
''' property and its cap in CashBackLimit. The amount returned by the host is read through
''' GetEnteredCashBack.
''' </summary>
<System.Runtime.InteropServices.DispId(2)> Property PromptForCashback() As Boolean
    Get
        Return _Prompts.Cashback
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.Cashback = Value
    End Set
End Property
''' <summary>
''' Setting this flag raises no event. PromptForCustomerSignature raises the SIG form change without
''' reading this flag, so a caller that wants the flag respected has to check it before calling that
''' method.
''' </summary>
<System.Runtime.InteropServices.DispId(3)> Property PromptForSigCap() As Boolean
    Get
        Return _Prompts.SigCap
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.SigCap = Value
    End Set
End Property
''' <summary>
''' The flag is in _Prompts, while the ZIP value is in _Data.ZipCode behind the Zip property.
''' DestZipCode is a third, separate field, and none of the three setters writes either of the
''' others.
''' </summary>
<System.Runtime.InteropServices.DispId(4)> Property PromptForZip() As Boolean
    Get
        Return _Prompts.Zip
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.Zip = Value
    End Set
End Property
''' <summary>
''' PromptForCVV is the flag only. The code value goes through CVV2, and the response value comes
''' back through GetCVV2. CVV2RespType is another separate request field.
''' </summary>
<System.Runtime.InteropServices.DispId(5)> Property PromptForCVV() As Boolean
    Get
        Return _Prompts.CVV
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.CVV = Value
    End Set
End Property
''' <summary>
''' This flag and the Surcharge amount property live in different stores, _Prompts and _Data.
''' Neither setter updates the other, so turning the confirmation on does not set or clear a
''' surcharge.
''' </summary>
<System.Runtime.InteropServices.DispId(6)> Property PromptForSurchargeConfirmation() As Boolean
    Get
        Return _Prompts.SurchargeConfirmation
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.SurchargeConfirmation = Value
    End Set
End Property
''' <summary>
''' Like the other flags, this is a plain Boolean in _Prompts. Setting it leaves the Amount property
''' untouched.
''' </summary>
<System.Runtime.InteropServices.DispId(7)> Property PromptForAmountConfirmation() As Boolean
    Get
        Return _Prompts.AmountConfirmation
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.AmountConfirmation = Value
    End Set
End Property
''' <summary>
''' ReverseFailedSignatures does not start with PromptFor, but it is stored in _Prompts with the
''' prompt flags, not with the transaction fields in _Data.
''' </summary>
<System.Runtime.InteropServices.DispId(8)> Property ReverseFailedSignatures() As Boolean
    Get
        Return _Prompts.ReverseFailedSignatures
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.ReverseFailedSignatures = Value
    End Set
End Property
''' <summary>
''' The COM name PromptForPaymentType maps to the field PaymentTypeSelect. Renaming the field stays
''' internal, because callers bind to the property name and DispId 9.
''' </summary>
<System.Runtime.InteropServices.DispId(9)> Property PromptForPaymentType() As Boolean
    Get
        Return _Prompts.PaymentTypeSelect
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.PaymentTypeSelect = Value
    End Set
End Property
''' <summary>
''' EnableCredit, EnableDebit, EnableEBT and EnableGift are four independent Booleans. No setter
''' here keeps at least one of them True, so all four can be False at the same time.
''' </summary>
<System.Runtime.InteropServices.DispId(10)> Property EnableCredit() As Boolean
    Get
        Return _Prompts.EnableCredit
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.EnableCredit = Value
    End Set
End Property
''' <summary>
''' This flag is independent of EnableCredit. Turning debit on or off leaves the credit flag as it
''' was.
''' </summary>
<System.Runtime.InteropServices.DispId(11)> Property EnableDebit() As Boolean
    Get
        Return _Prompts.EnableDebit
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.EnableDebit = Value
    End Set
End Property
''' <summary>
''' EnableEBT is only the tender flag. The kind of EBT request is set separately through EBTType.
''' The two EBT balances come back through GetFoodStampAvailBalance and GetCashBenefitsAvailBalance.
''' </summary>
<System.Runtime.InteropServices.DispId(12)> Property EnableEBT() As Boolean
    Get
        Return _Prompts.EnableEBT
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.EnableEBT = Value
    End Set
End Property
''' <summary>
''' EnableGift only gates the tender type. Gift request values such as GiftPin, GiftUnits and
''' GiftSecurityCode are separate _Data fields, and setting this flag neither fills nor clears them.
''' </summary>
<System.Runtime.InteropServices.DispId(13)> Property EnableGift() As Boolean
    Get
        Return _Prompts.EnableGift
    End Get
    Set(ByVal Value As Boolean)
        _Prompts.EnableGift = Value
    End Set
End Property
''' <summary>
''' LoggingLevel and LoggingLevelInt32 read and write the same _LogSettings.LogLevel, so a change
''' through one shows in the other.
''' </summary>
<System.Runtime.InteropServices.DispId(14)> Property LoggingLevel() As Integer
    Get
        ' Both logging views are typed Integer, so unlike the Timeout and SwipeTimeout pairs, no
        ' value is narrowed when it is read back through the other name.
        Return _LogSettings.LogLevel
    End Get
    Set(ByVal Value As Integer)
        _LogSettings.LogLevel = Value
    End Set
End Property
''' <summary>
''' This second name has its own DispId, 15, for callers that bind to the Int32 spelling. Removing
''' it breaks those callers even though it duplicates LoggingLevel.
''' </summary>
<System.Runtime.InteropServices.DispId(15)> Property LoggingLevelInt32() As Integer
    Get
        Return _LogSettings.LogLevel
    End Get
    Set(ByVal Value As Integer)
        _LogSettings.LogLevel = Value
    End Set
End Property
''' <summary>
''' MaxLogSize and MaxLogSizeInt32 share _LogSettings.MaxFileSize in the same way.
''' </summary>
<System.Runtime.InteropServices.DispId(16)> Property MaxLogSize() As Integer
    Get
        ' The getter returns the stored size unchanged. Its unit, and the moment it is enforced,
        ' belong to _LogSettings and are not decided here.
        Return _LogSettings.MaxFileSize
    End Get
    Set(ByVal Value As Integer)
        _LogSettings.MaxFileSize = Value
    End Set
End Property
''' <summary>
''' This shares storage with MaxLogSize. Writing either name replaces the value seen through both,
''' with no conversion because both are Integer.
''' </summary>
<System.Runtime.InteropServices.DispId(17)> Property MaxLogSizeInt32() As Integer
    Get
        Return _LogSettings.MaxFileSize
    End Get
    Set(ByVal Value As Integer)
        _LogSettings.MaxFileSize = Value
    End Set
End Property
    ''' <summary>
    ''' Action is typed with the Command enum. Process logs _Data.Action.ToString(), so a defined
    ''' value appears in the log as its member name and an undefined number appears as that number.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(18)> Property Action() As Command
        Get
            Return _Data.Action
        End Get
        Set(ByVal Value As Command)
            _Data.Action = Value
        End Set
    End Property
    ''' <summary>
    ''' Setters from here on store the value as given, without checks. Lengths and formats are
    ''' checked only when Process runs ValidateProperties, and problems found there are logged, not
    ''' rejected.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(19)> Property Amount() As String
        Get
            ' This is the request amount as the caller set it. After Process, response amounts are
            ' read through GetAuthAmount, GetApprovedAmount, GetTransAmount and GetNewTotalAmount,
            ' each from its own _Response field.
            Return _Data.Amount
        End Get
        Set(ByVal Value As String)
            _Data.Amount = Value
        End Set
    End Property
    ''' <summary>
    ''' Card is the request value in _Data, while GetCard returns _Response.Card. VerifyCreditCard,
    ''' GetCreditCardType and GetIssuer take the number as an argument and do not read this
    ''' property.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(20)> Property Card() As String
        Get
            Return _Data.Card
        End Get
        Set(ByVal Value As String)
            _Data.Card = Value
        End Set
    End Property
    ''' <summary>
    ''' Track is _Data.Track. ValidateTrackII without an argument checks _Data.Track2, a different
    ''' field, and GetParseData passes its track text to ParseMagData without writing it here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(21)> Property Track() As String
        Get
            Return _Data.Track
        End Get
        Set(ByVal Value As String)
            _Data.Track = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(22)> Property IDT_TD() As String
        Get
            Return _Data.IDT_TD
        End Get
        Set(ByVal Value As String)
            _Data.IDT_TD = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the request member value. The read-only GetMember returns _Response.Member, so the
    ''' two can hold different text after a transaction.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(23)> Property Member() As String
        Get
            Return _Data.Member
        End Get
        Set(ByVal Value As String)
            _Data.Member = Value
        End Set
    End Property
    ''' <summary>
    ''' CashBack holds the cash-back amount as text. CashBackLimit and PredefinedCB are separate
    ''' fields, and setting one never adjusts the others.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(24)> Property CashBack() As String
        Get
            Return _Data.CashBack
        End Get
        Set(ByVal Value As String)
            _Data.CashBack = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the request expiry date in _Data. The read-only GetExpDate returns _Response.ExpDate
    ''' instead.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(25)> Property ExpDate() As String
        Get
            Return _Data.ExpDate
        End Get
        Set(ByVal Value As String)
            _Data.ExpDate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(26)> Property OrigPurchData() As String
        Get
            Return _Data.OrigPurchData
        End Get
        Set(ByVal Value As String)
            _Data.OrigPurchData = Value
        End Set
    End Property
    ''' <summary>
    ''' Ticket is the request value. Its response counterpart, GetTicket, reads a field named Tkt in
    ''' _Response, not Ticket.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(27)> Property Ticket() As String
        Get
            Return _Data.Ticket
        End Get
        Set(ByVal Value As String)
            _Data.Ticket = Value
        End Set
    End Property
    ''' <summary>
    ''' ClerkID and ClerkNum (DispId 152) are separate fields. Setting one leaves the other holding
    ''' whatever it held before.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(28)> Property ClerkID() As String
        Get
            Return _Data.ClerkID
        End Get
        Set(ByVal Value As String)
            _Data.ClerkID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(29)> Property VSPTrans() As String
        Get
            Return _Data.VSPTrans
        End Get
        Set(ByVal Value As String)
            _Data.VSPTrans = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(30)> Property CardCost() As String
        Get
            Return _Data.CardCost
        End Get
        Set(ByVal Value As String)
            _Data.CardCost = Value
        End Set
    End Property
    ''' <summary>
    ''' User2 is declared before User1 and has the lower DispId, 31 against 32. Callers bind by
    ''' these numbers, so the declarations must not be reordered and renumbered to look tidy.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(31)> Property User2() As String
        Get
            Return _Data.User2
        End Get
        Set(ByVal Value As String)
            _Data.User2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(32)> Property User1() As String
        Get
            Return _Data.User1
        End Get
        Set(ByVal Value As String)
            _Data.User1 = Value
        End Set
    End Property
    ''' <summary>
    ''' ProductCode1 to ProductCode5 are five separate fields with the consecutive DispIds 33 to 37.
    ''' Nothing here links them or checks that they are filled in order, so ProductCode3 can be set
    ''' while ProductCode1 stays empty.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(33)> Property ProductCode1() As String
        Get
            Return _Data.ProductCode1
        End Get
        Set(ByVal Value As String)
            _Data.ProductCode1 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(34)> Property ProductCode2() As String
        Get
            Return _Data.ProductCode2
        End Get
        Set(ByVal Value As String)
            _Data.ProductCode2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(35)> Property ProductCode3() As String
        Get
            Return _Data.ProductCode3
        End Get
        Set(ByVal Value As String)
            _Data.ProductCode3 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(36)> Property ProductCode4() As String
        Get
            Return _Data.ProductCode4
        End Get
        Set(ByVal Value As String)
            _Data.ProductCode4 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(37)> Property ProductCode5() As String
        Get
            Return _Data.ProductCode5
        End Get
        Set(ByVal Value As String)
            _Data.ProductCode5 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(38)> Property TargetEMBNum() As String
        Get
            Return _Data.TargetEMBNum
        End Get
        Set(ByVal Value As String)
            _Data.TargetEMBNum = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(39)> Property Escheatable() As String
        Get
            Return _Data.Escheatable
        End Get
        Set(ByVal Value As String)
            _Data.Escheatable = Value
        End Set
    End Property
    ''' <summary>
    ''' LocalLockID is the request value. The amount tied to it comes back through
    ''' GetLocalLockAmount, which reads _Response.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(40)> Property LocalLockID() As String
        Get
            Return _Data.LocalLockID
        End Get
        Set(ByVal Value As String)
            _Data.LocalLockID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(41)> Property EchoBack() As String
        Get
            Return _Data.EchoBack
        End Get
        Set(ByVal Value As String)
            _Data.EchoBack = Value
        End Set
    End Property
    ''' <summary>
    ''' TroutD, RefTroutD and CTroutD are three separate _Data fields. Setting one leaves the other
    ''' two unchanged.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(42)> Property TroutD() As String
        Get
            Return _Data.TroutD
        End Get
        Set(ByVal Value As String)
            _Data.TroutD = Value
        End Set
    End Property
    ''' <summary>
    ''' AmxChargeDescription and the four numbered AmxDescription fields are stored independently.
    ''' Nothing here joins them into one text.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(43)> Property AmxChargeDescription() As String
        Get
            Return _Data.AmxChargeDescription
        End Get
        Set(ByVal Value As String)
            _Data.AmxChargeDescription = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(44)> Property AmxDescription1() As String
        Get
            Return _Data.AmxDescription1
        End Get
        Set(ByVal Value As String)
            _Data.AmxDescription1 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(45)> Property AmxDescription2() As String
        Get
            Return _Data.AmxDescription2
        End Get
        Set(ByVal Value As String)
            _Data.AmxDescription2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(46)> Property AmxDescription3() As String
        Get
            Return _Data.AmxDescription3
        End Get
        Set(ByVal Value As String)
            _Data.AmxDescription3 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(47)> Property AmxDescription4() As String
        Get
            Return _Data.AmxDescription4
        End Get
        Set(ByVal Value As String)
            _Data.AmxDescription4 = Value
        End Set
    End Property
    ''' <summary>
    ''' AuthCode here is the request field in _Data. The code the host returns is read through
    ''' GetAuthCode from _Response.AuthCode, and GetAuthRespCode reads yet another response field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(48)> Property AuthCode() As String
        Get
            Return _Data.AuthCode
        End Get
        Set(ByVal Value As String)
            _Data.AuthCode = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(49)> Property CustCode() As String
        Get
            Return _Data.CustCode
        End Get
        Set(ByVal Value As String)
            _Data.CustCode = Value
        End Set
    End Property
    ''' <summary>
    ''' CVV2 is the card code value. The prompt flag is PromptForCVV, the response value comes from
    ''' GetCVV2, and CVV2RespType is a separate request field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(50)> Property CVV2() As String
        Get
            Return _Data.CVV2
        End Get
        Set(ByVal Value As String)
            _Data.CVV2 = Value
        End Set
    End Property
    ''' <summary>
    ''' DestZipCode is distinct from Zip, which is stored in _Data.ZipCode. The two setters never
    ''' copy into each other.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(51)> Property DestZipCode() As String
        Get
            Return _Data.DestZipCode
        End Get
        Set(ByVal Value As String)
            _Data.DestZipCode = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the request tip amount. EstGratuityAmount is another request field, and
    ''' GetGratuityAmount, GetEstGratuityAmount and GetEnteredTipAmount each read their own
    ''' _Response field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(52)> Property GratuityAmount() As String
        Get
            Return _Data.GratuityAmount
        End Get
        Set(ByVal Value As String)
            _Data.GratuityAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(53)> Property ItemID() As String
        Get
            Return _Data.ItemID
        End Get
        Set(ByVal Value As String)
            _Data.ItemID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(54)> Property MCSC() As String
        Get
            Return _Data.MCSC
        End Get
        Set(ByVal Value As String)
            _Data.MCSC = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(55)> Property MCSN() As String
        Get
            Return _Data.MCSN
        End Get
        Set(ByVal Value As String)
            _Data.MCSN = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(56)> Property Multi() As String
        Get
            Return _Data.Multi
        End Get
        Set(ByVal Value As String)
            _Data.Multi = Value
        End Set
    End Property
    ''' <summary>
    ''' Offline is a String, not a Boolean. OfflineManagerID and OfflineManagerPW are separate
    ''' fields, each set on its own.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(57)> Property Offline() As String
        Get
            Return _Data.Offline
        End Get
        Set(ByVal Value As String)
            _Data.Offline = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(58)> Property ServerID() As String
        Get
            Return _Data.ServerID
        End Get
        Set(ByVal Value As String)
            _Data.ServerID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(59)> Property PeriodicPayment() As String
        Get
            Return _Data.PeriodicPayment
        End Get
        Set(ByVal Value As String)
            _Data.PeriodicPayment = Value
        End Set
    End Property
    ''' <summary>
    ''' This property is backed by _Data.PrintReceipt. PrintReceipt without the s is the method at
    ''' DispId 275, and both names are part of the COM surface.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(60)> Property PrintReceipts() As String
        Get
            Return _Data.PrintReceipt
        End Get
        Set(ByVal Value As String)
            _Data.PrintReceipt = Value
        End Set
    End Property
    ''' <summary>
    ''' Reference is the request value. GetReference returns _Response.RefNum, a field with a
    ''' different name, so the two are never the same storage.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(61)> Property Reference() As String
        Get
            Return _Data.Reference
        End Get
        Set(ByVal Value As String)
            _Data.Reference = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(62)> Property RefTroutD() As String
        Get
            Return _Data.RefTroutD
        End Get
        Set(ByVal Value As String)
            _Data.RefTroutD = Value
        End Set
    End Property
    ''' <summary>
    ''' Store and StoreID (DispId 106) are two separate _Data fields, and GetStoreID reads the
    ''' response. Three different values can therefore carry store information.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(63)> Property Store() As String
        Get
            Return _Data.Store
        End Get
        Set(ByVal Value As String)
            _Data.Store = Value
        End Set
    End Property
    ''' <summary>
    ''' Street is separate from CustomerStreet, CustomerStreet2, CustomerAddress and
    ''' CustomerAddress2. Each of those setters writes only its own field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(64)> Property Street() As String
        Get
            Return _Data.Street
        End Get
        Set(ByVal Value As String)
            _Data.Street = Value
        End Set
    End Property
    ''' <summary>
    ''' TaxAmt is text. Nothing here relates it to Amount or checks that it is smaller.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(65)> Property TaxAmt() As String
        Get
            Return _Data.TaxAmt
        End Get
        Set(ByVal Value As String)
            _Data.TaxAmt = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(66)> Property TaxExempt() As String
        Get
            Return _Data.TaxExempt
        End Get
        Set(ByVal Value As String)
            _Data.TaxExempt = Value
        End Set
    End Property
    ''' <summary>
    ''' TransID is separate from GiftTranID and from the response values returned by GetTransNum and
    ''' GetTransSeqNum.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(67)> Property TransID() As String
        Get
            Return _Data.TransID
        End Get
        Set(ByVal Value As String)
            _Data.TransID = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name Zip maps to _Data.ZipCode. Reading Zip returns the ZipCode field, never
    ''' DestZipCode.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(68)> Property Zip() As String
        Get
            Return _Data.ZipCode
        End Get
        Set(ByVal Value As String)
            _Data.ZipCode = Value
        End Set
    End Property
    ''' <summary>
    ''' GetParseData writes _Data.CardPresent directly, after its ClearProps call. A swipe parsed
    ''' there therefore replaces any value set through this property beforehand.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(69)> Property CardPresent() As String
        Get
            Return _Data.CardPresent
        End Get
        Set(ByVal Value As String)
            _Data.CardPresent = Value
        End Set
    End Property
    ''' <summary>
    ''' IDNumber and CustomerIDNum (DispId 200, stored as CustomerIDNumber) are separate fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(70)> Property IDNumber() As String
        Get
            Return _Data.IDNumber
        End Get
        Set(ByVal Value As String)
            _Data.IDNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name Odometer maps to the field OdometerReading.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(71)> Property Odometer() As String
        Get
            Return _Data.OdometerReading
        End Get
        Set(ByVal Value As String)
            _Data.OdometerReading = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(72)> Property DriverID() As String
        Get
            Return _Data.DriverID
        End Get
        Set(ByVal Value As String)
            _Data.DriverID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(73)> Property DriverPin() As String
        Get
            Return _Data.DriverPin
        End Get
        Set(ByVal Value As String)
            _Data.DriverPin = Value
        End Set
    End Property
    ''' <summary>
    ''' ProductDetailAmountXX and ProductDetailQuantityXX each hold a single string under a name
    ''' ending in XX. Setting one a second time replaces the earlier value rather than adding
    ''' another entry.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(74)> Property ProductDetailAmountXX() As String
        Get
            Return _Data.ProductDetailAmountXX
        End Get
        Set(ByVal Value As String)
            _Data.ProductDetailAmountXX = Value
        End Set
    End Property
    ''' <summary>
    ''' ProductDetailCount is text stored on its own. Nothing here counts the product detail values
    ''' to fill it in.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(75)> Property ProductDetailCount() As String
        Get
            Return _Data.ProductDetailCount
        End Get
        Set(ByVal Value As String)
            _Data.ProductDetailCount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(76)> Property ProductDetailCode() As String
        Get
            Return _Data.ProductDetailCode
        End Get
        Set(ByVal Value As String)
            _Data.ProductDetailCode = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(77)> Property ProductDetailQuantityXX() As String
        Get
            Return _Data.ProductDetailQuantityXX
        End Get
        Set(ByVal Value As String)
            _Data.ProductDetailQuantityXX = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(78)> Property CommercialCardFlag() As String
        Get
            Return _Data.CommercialCardFlag
        End Get
        Set(ByVal Value As String)
            _Data.CommercialCardFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' VB identifiers ignore case, so the property Billpay and the field BillPay need no matching
    ''' spelling in code. COM callers still see the name exactly as declared here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(79)> Property Billpay() As String
        Get
            Return _Data.BillPay
        End Get
        Set(ByVal Value As String)
            _Data.BillPay = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(80)> Property RestrictionCode() As String
        Get
            Return _Data.RestrictionCode
        End Get
        Set(ByVal Value As String)
            _Data.RestrictionCode = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(81)> Property RFID() As String
        Get
            Return _Data.RFID
        End Get
        Set(ByVal Value As String)
            _Data.RFID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(82)> Property VehicleID() As String
        Get
            Return _Data.VehicleID
        End Get
        Set(ByVal Value As String)
            _Data.VehicleID = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerIPAddress is a transaction field. IPAddress, MxIPAddress and BinManagerIPAddress are
    ''' three further, separate _Data fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(83)> Property CustomerIPAddress() As String
        Get
            Return _Data.CustomerIPAddress
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIPAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerPhone, PhoneNumber and DialupPhoneNumber are three separate fields. PhoneType and
    ''' PhoneNumberType are likewise two separate fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(84)> Property CustomerPhone() As String
        Get
            Return _Data.CustomerPhone
        End Get
        Set(ByVal Value As String)
            _Data.CustomerPhone = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(85)> Property IssueNumber() As String
        Get
            Return _Data.IssueNumber
        End Get
        Set(ByVal Value As String)
            _Data.IssueNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(86)> Property StartDate() As String
        Get
            Return _Data.StartDate
        End Get
        Set(ByVal Value As String)
            _Data.StartDate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(87)> Property PurchaseID() As String
        Get
            Return _Data.PurchaseID
        End Get
        Set(ByVal Value As String)
            _Data.PurchaseID = Value
        End Set
    End Property
    ''' <summary>
    ''' CashierNum and CashierNumber (DispId 187) are backed by different fields. A value set under
    ''' one name does not show under the other.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(88)> Property CashierNum() As String
        Get
            Return _Data.CashierNum
        End Get
        Set(ByVal Value As String)
            _Data.CashierNum = Value
        End Set
    End Property
    ''' <summary>
    ''' ForceFlag is the caller's value. ValidateTrackII writes a different field, CanForce, and
    ''' leaves this one alone.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(89)> Property ForceFlag() As String
        Get
            Return _Data.ForceFlag
        End Get
        Set(ByVal Value As String)
            _Data.ForceFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' EstGratuityAmount is kept apart from GratuityAmount. Nothing here derives one from the
    ''' other.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(90)> Property EstGratuityAmount() As String
        Get
            Return _Data.EstGratuityAmount
        End Get
        Set(ByVal Value As String)
            _Data.EstGratuityAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(91)> Property Quasicash() As String
        Get
            Return _Data.Quasicash
        End Get
        Set(ByVal Value As String)
            _Data.Quasicash = Value
        End Set
    End Property
    ''' <summary>
    ''' BusinessDate and LossPreventionBusinessDate are separate fields. Setting one does not fill
    ''' the other.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(92)> Property BusinessDate() As String
        Get
            Return _Data.BusinessDate
        End Get
        Set(ByVal Value As String)
            _Data.BusinessDate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(93)> Property LossPreventionBusinessDate() As String
        Get
            Return _Data.LossPreventionBusinessDate
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionBusinessDate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(94)> Property LossPreventionMasterKey() As String
        Get
            Return _Data.LossPreventionMasterKey
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionMasterKey = Value
        End Set
    End Property
    ''' <summary>
    ''' LossPreventionMasterResellerID and LossPreventionSFReseller (stored as
    ''' LossPreventionSFResellerID) are two different fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(95)> Property LossPreventionMasterResellerID() As String
        Get
            Return _Data.LossPreventionMasterResellerID
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionMasterResellerID = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name is shorter than the field it maps to: LossPreventionSFMinTKCount is stored in
    ''' LossPreventionSFMinimumTokenCount.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(96)> Property LossPreventionSFMinTKCount() As String
        Get
            Return _Data.LossPreventionSFMinimumTokenCount
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFMinimumTokenCount = Value
        End Set
    End Property
    ''' <summary>
    ''' Thru maps to LossPreventionSFEndingDate and From to LossPreventionSFStartingDate. Swapping
    ''' the two would invert the date range.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(97)> Property LossPreventionSFThruDate() As String
        Get
            Return _Data.LossPreventionSFEndingDate
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFEndingDate = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter does not compare this date with LossPreventionSFThruDate, so a From date later
    ''' than the Thru date is kept as given.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(98)> Property LossPreventionSFFromDate() As String
        Get
            Return _Data.LossPreventionSFStartingDate
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFStartingDate = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name LossPreventionSFReseller maps to the field LossPreventionSFResellerID.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(99)> Property LossPreventionSFReseller() As String
        Get
            Return _Data.LossPreventionSFResellerID
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFResellerID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(100)> Property LossPreventionSFClientID() As String
        Get
            Return _Data.LossPreventionSFClientID
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFClientID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(101)> Property LossPreventionSFDateType() As String
        Get
            Return _Data.LossPreventionSFDateType
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionSFDateType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(102)> Property LossPreventionCutOffDate() As String
        Get
            Return _Data.LossPreventionCutOffDate
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionCutOffDate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(103)> Property LossPreventionMaxRecords() As String
        Get
            Return _Data.LossPreventionMaxRecords
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionMaxRecords = Value
        End Set
    End Property
    ''' <summary>
    ''' LossPreventionTokenGroupID is separate from LoyaltyTokenID and from the token returned by
    ''' GetLPToken.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(104)> Property LossPreventionTokenGroupID() As String
        Get
            Return _Data.LossPreventionTokenGroupID
        End Get
        Set(ByVal Value As String)
            _Data.LossPreventionTokenGroupID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(105)> Property LoyaltyTokenID() As String
        Get
            Return _Data.LoyaltyTokenID
        End Get
        Set(ByVal Value As String)
            _Data.LoyaltyTokenID = Value
        End Set
    End Property
    ''' <summary>
    ''' StoreID holds the request value. GetStoreID returns _Response.StoreID, and the Store
    ''' property is a third field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(106)> Property StoreID() As String
        Get
            Return _Data.StoreID
        End Get
        Set(ByVal Value As String)
            _Data.StoreID = Value
        End Set
    End Property
    ''' <summary>
    ''' CardIDCode is the request field. GetCardIDCode reads _Response.CardIDCode instead.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(107)> Property CardIDCode() As String
        Get
            Return _Data.CardIDCode
        End Get
        Set(ByVal Value As String)
            _Data.CardIDCode = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM names are COL1, COL2 and COL3 in capitals, and the backing fields are Col1 to Col3.
    ''' Each property reads and writes only its own field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(108)> Property COL1() As String
        Get
            Return _Data.Col1
        End Get
        Set(ByVal Value As String)
            _Data.Col1 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(109)> Property COL2() As String
        Get
            Return _Data.Col2
        End Get
        Set(ByVal Value As String)
            _Data.Col2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(110)> Property COL3() As String
        Get
            Return _Data.Col3
        End Get
        Set(ByVal Value As String)
            _Data.Col3 = Value
        End Set
    End Property
    ''' <summary>
    ''' BatchTraceID is the request field. GetBatchTraceID returns _Response.BatchTraceID.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(111)> Property BatchTraceID() As String
        Get
            Return _Data.BatchTraceID
        End Get
        Set(ByVal Value As String)
            _Data.BatchTraceID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(112)> Property CVV2RespType() As String
        Get
            Return _Data.CVV2RespType
        End Get
        Set(ByVal Value As String)
            _Data.CVV2RespType = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerState and State (DispId 179) are separate fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(113)> Property CustomerState() As String
        Get
            Return _Data.CustomerState
        End Get
        Set(ByVal Value As String)
            _Data.CustomerState = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerLastName and CustomerFirstName are separate from LastName and FirstName (DispIds 189
    ''' and 188) and from CustomerName. Each setter fills only its own field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(114)> Property CustomerLastName() As String
        Get
            Return _Data.CustomerLastName
        End Get
        Set(ByVal Value As String)
            _Data.CustomerLastName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(115)> Property CustomerFirstName() As String
        Get
            Return _Data.CustomerFirstName
        End Get
        Set(ByVal Value As String)
            _Data.CustomerFirstName = Value
        End Set
    End Property
    ''' <summary>
    ''' StatementDescription, StatementInfo and StatmentName are three separate fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(116)> Property StatementDescription() As String
        Get
            Return _Data.StatementDescription
        End Get
        Set(ByVal Value As String)
            _Data.StatementDescription = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(117)> Property StatementInfo() As String
        Get
            Return _Data.StatementInfo
        End Get
        Set(ByVal Value As String)
            _Data.StatementInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' The backing field is spelled SatementName, while COM binds to the property spelling
    ''' StatmentName. The two spellings are independent, so renaming the field does not affect
    ''' callers.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(118)> Property StatmentName() As String
        Get
            Return _Data.SatementName
        End Get
        Set(ByVal Value As String)
            _Data.SatementName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(119)> Property PhoneType() As String
        Get
            Return _Data.PhoneType
        End Get
        Set(ByVal Value As String)
            _Data.PhoneType = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name POSAuthSrc maps to the field POSAuthS. GetAuthSrcCode reads a response field
    ''' instead.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(120)> Property POSAuthSrc() As String
        Get
            Return _Data.POSAuthS
        End Get
        Set(ByVal Value As String)
            _Data.POSAuthS = Value
        End Set
    End Property
    ''' <summary>
    ''' GetParseData overwrites _Data.POSCapability and _Data.POSEntryMode with swiped-entry values.
    ''' Values set through these properties before a swipe is parsed therefore do not survive it.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(121)> Property POSCapability() As String
        Get
            Return _Data.POSCapability
        End Get
        Set(ByVal Value As String)
            _Data.POSCapability = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(122)> Property POSCardID() As String
        Get
            Return _Data.POSCardID
        End Get
        Set(ByVal Value As String)
            _Data.POSCardID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(123)> Property POSEntryMode() As String
        Get
            Return _Data.POSEntryMode
        End Get
        Set(ByVal Value As String)
            _Data.POSEntryMode = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(124)> Property PostType() As String
        Get
            Return _Data.PostType
        End Get
        Set(ByVal Value As String)
            _Data.PostType = Value
        End Set
    End Property
    ''' <summary>
    ''' ReturnACI is a request field. GetACI reads _Response.ACI.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(125)> Property ReturnACI() As String
        Get
            Return _Data.ReturnACI
        End Get
        Set(ByVal Value As String)
            _Data.ReturnACI = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(126)> Property ValidCode() As String
        Get
            Return _Data.ValidCode
        End Get
        Set(ByVal Value As String)
            _Data.ValidCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Installment and Recurring are independent strings. Nothing here stops both from being set.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(127)> Property Installment() As String
        Get
            Return _Data.Installment
        End Get
        Set(ByVal Value As String)
            _Data.Installment = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(128)> Property Recurring() As String
        Get
            Return _Data.Recurring
        End Get
        Set(ByVal Value As String)
            _Data.Recurring = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name ECommGoodsInd maps to ECommGoodsIndicator. The response value is read with
    ''' GetECommGoodsInd from _Response.ECommGoodsInd.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(129)> Property ECommGoodsInd() As String
        Get
            Return _Data.ECommGoodsIndicator
        End Get
        Set(ByVal Value As String)
            _Data.ECommGoodsIndicator = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(130)> Property BankNetDate() As String
        Get
            Return _Data.BankNetDate
        End Get
        Set(ByVal Value As String)
            _Data.BankNetDate = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name MCC maps to the field MerchantType.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(131)> Property MCC() As String
        Get
            Return _Data.MerchantType
        End Get
        Set(ByVal Value As String)
            _Data.MerchantType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(132)> Property ShiftID() As String
        Get
            Return _Data.ShiftID
        End Get
        Set(ByVal Value As String)
            _Data.ShiftID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(133)> Property BeverageAmount() As String
        Get
            Return _Data.BeverageAmount
        End Get
        Set(ByVal Value As String)
            _Data.BeverageAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(134)> Property PromoCode() As String
        Get
            Return _Data.PromoCode
        End Get
        Set(ByVal Value As String)
            _Data.PromoCode = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name IndType maps to the field IndustryType.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(135)> Property IndType() As String
        Get
            Return _Data.IndustryType
        End Get
        Set(ByVal Value As String)
            _Data.IndustryType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(136)> Property GiftUnits() As String
        Get
            Return _Data.GiftUnits
        End Get
        Set(ByVal Value As String)
            _Data.GiftUnits = Value
        End Set
    End Property
    ''' <summary>
    ''' GiftPin is the request value. GetGiftPin returns _Response.GiftPin, which can differ after a
    ''' transaction.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(137)> Property GiftPin() As String
        Get
            Return _Data.GiftPin
        End Get
        Set(ByVal Value As String)
            _Data.GiftPin = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(138)> Property SourceAcctNum() As String
        Get
            Return _Data.SourceAcctNum
        End Get
        Set(ByVal Value As String)
            _Data.SourceAcctNum = Value
        End Set
    End Property
    ''' <summary>
    ''' PartialRedemptionFlag, PartialAuth and FSAPartialAuth are three separate fields, each set
    ''' alone.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(139)> Property PartialRedemptionFlag() As String
        Get
            Return _Data.PartialRedemptionFlag
        End Get
        Set(ByVal Value As String)
            _Data.PartialRedemptionFlag = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(140)> Property PartialAuth() As String
        Get
            Return _Data.PartialAuth
        End Get
        Set(ByVal Value As String)
            _Data.PartialAuth = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(141)> Property LoyaltyFlag() As String
        Get
            Return _Data.LoyaltyFlag
        End Get
        Set(ByVal Value As String)
            _Data.LoyaltyFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' RefundFlag is a string field independent of Action. Setting it does not change the command
    ''' that Process sends.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(142)> Property RefundFlag() As String
        Get
            Return _Data.RefundFlag
        End Get
        Set(ByVal Value As String)
            _Data.RefundFlag = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(143)> Property VirtualGiftCardFlag() As String
        Get
            Return _Data.VirtualGiftCardFlag
        End Get
        Set(ByVal Value As String)
            _Data.VirtualGiftCardFlag = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(144)> Property EmpNum() As String
        Get
            Return _Data.EmpNum
        End Get
        Set(ByVal Value As String)
            _Data.EmpNum = Value
        End Set
    End Property
    ''' <summary>
    ''' TranSeqFlag and GiftSeqNum are request fields. GetTransSeqNum, GetTransSeqFirst and
    ''' GetTransSeqLast read the response.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(145)> Property TranSeqFlag() As String
        Get
            Return _Data.TranSeqFlag
        End Get
        Set(ByVal Value As String)
            _Data.TranSeqFlag = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(146)> Property GiftSeqNum() As String
        Get
            Return _Data.GiftSeqNum
        End Get
        Set(ByVal Value As String)
            _Data.GiftSeqNum = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(147)> Property TotalNumCards() As String
        Get
            Return _Data.TotalNumCards
        End Get
        Set(ByVal Value As String)
            _Data.TotalNumCards = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(148)> Property GiftTranID() As String
        Get
            Return _Data.GiftTranID
        End Get
        Set(ByVal Value As String)
            _Data.GiftTranID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(149)> Property CDD() As String
        Get
            Return _Data.CDD
        End Get
        Set(ByVal Value As String)
            _Data.CDD = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(150)> Property GiftSecurityCode() As String
        Get
            Return _Data.GiftSecurityCode
        End Get
        Set(ByVal Value As String)
            _Data.GiftSecurityCode = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(151)> Property LaneNum() As String
        Get
            Return _Data.LaneNum
        End Get
        Set(ByVal Value As String)
            _Data.LaneNum = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(152)> Property ClerkNum() As String
        Get
            Return _Data.ClerkNum
        End Get
        Set(ByVal Value As String)
            _Data.ClerkNum = Value
        End Set
    End Property
    ''' <summary>
    ''' TransactionCode is the request field. GetTransactionCode reads _Response.TransactionCode.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(153)> Property TransactionCode() As String
        Get
            Return _Data.TransactionCode
        End Get
        Set(ByVal Value As String)
            _Data.TransactionCode = Value
        End Set
    End Property
    ''' <summary>
    ''' OrigSeqNum is a request field, separate from the response ISN that GetIntenalSeqNum returns.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(154)> Property OrigSeqNum() As String
        Get
            Return _Data.OrigSeqNum
        End Get
        Set(ByVal Value As String)
            _Data.OrigSeqNum = Value
        End Set
    End Property
    ''' <summary>
    ''' EBTType is typed with the EBT_Type enum, so a late-bound caller passes the enum's underlying
    ''' number.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(155)> Property EBTType() As EBT_Type
        Get
            Return _Data.EBTType
        End Get
        Set(ByVal Value As EBT_Type)
            _Data.EBTType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(156)> Property EBTVoucherNum() As String
        Get
            Return _Data.EBTVoucherNum
        End Get
        Set(ByVal Value As String)
            _Data.EBTVoucherNum = Value
        End Set
    End Property
    ''' <summary>
    ''' CashBackLimit is stored as text beside CashBack. No code here compares the two.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(157)> Property CashBackLimit() As String
        Get
            Return _Data.CashBackLimit
        End Get
        Set(ByVal Value As String)
            _Data.CashBackLimit = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(158)> Property PredefinedCB() As String
        Get
            Return _Data.PredefinedCB
        End Get
        Set(ByVal Value As String)
            _Data.PredefinedCB = Value
        End Set
    End Property
    ''' <summary>
    ''' RBCustomerID, RBContractID, RBAccount and RBEmail are four independent fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(159)> Property RBCustomerID() As String
        Get
            Return _Data.RBCustomerID
        End Get
        Set(ByVal Value As String)
            _Data.RBCustomerID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(160)> Property RBContractID() As String
        Get
            Return _Data.RBContractID
        End Get
        Set(ByVal Value As String)
            _Data.RBContractID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(161)> Property RBAccount() As String
        Get
            Return _Data.RBAccount
        End Get
        Set(ByVal Value As String)
            _Data.RBAccount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(162)> Property RBEmail() As String
        Get
            Return _Data.RBEmail
        End Get
        Set(ByVal Value As String)
            _Data.RBEmail = Value
        End Set
    End Property
    ''' <summary>
    ''' HealthCareAmount and the part amounts below it are stored separately. Nothing here checks
    ''' that PrescriptionAmount, VisionAmount, ClinicAmount, DentalAmount, TransitAmount and
    ''' CoPayAmount add up to HealthCareAmount.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(163)> Property FSA() As String
        Get
            Return _Data.FSA
        End Get
        Set(ByVal Value As String)
            _Data.FSA = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(164)> Property FSAPartialAuth() As String
        Get
            Return _Data.FSAPartialAuth
        End Get
        Set(ByVal Value As String)
            _Data.FSAPartialAuth = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(165)> Property HealthCareAmount() As String
        Get
            Return _Data.HealthCareAmount
        End Get
        Set(ByVal Value As String)
            _Data.HealthCareAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(166)> Property PrescriptionAmount() As String
        Get
            Return _Data.PrescriptionAmount
        End Get
        Set(ByVal Value As String)
            _Data.PrescriptionAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(167)> Property VisionAmount() As String
        Get
            Return _Data.VisionAmount
        End Get
        Set(ByVal Value As String)
            _Data.VisionAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(168)> Property ClinicAmount() As String
        Get
            Return _Data.ClinicAmount
        End Get
        Set(ByVal Value As String)
            _Data.ClinicAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(169)> Property DentalAmount() As String
        Get
            Return _Data.DentalAmount
        End Get
        Set(ByVal Value As String)
            _Data.DentalAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(170)> Property TransitAmount() As String
        Get
            Return _Data.TransitAmount
        End Get
        Set(ByVal Value As String)
            _Data.TransitAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(171)> Property CoPayAmount() As String
        Get
            Return _Data.CoPayAmount
        End Get
        Set(ByVal Value As String)
            _Data.CoPayAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(172)> Property CTroutD() As String
        Get
            Return _Data.CTroutD
        End Get
        Set(ByVal Value As String)
            _Data.CTroutD = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(173)> Property CheckType() As String
        Get
            Return _Data.CheckType
        End Get
        Set(ByVal Value As String)
            _Data.CheckType = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerName is one field beside FirstName, LastName, CustomerFirstName, CustomerLastName
    ''' and OtherName. None of these setters builds a full name or splits one.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(174)> Property CustomerName() As String
        Get
            Return _Data.CustomerName
        End Get
        Set(ByVal Value As String)
            _Data.CustomerName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(175)> Property CustomerCity() As String
        Get
            Return _Data.CustomerCity
        End Get
        Set(ByVal Value As String)
            _Data.CustomerCity = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(176)> Property CheckReaderCode() As String
        Get
            Return _Data.CheckReaderCode
        End Get
        Set(ByVal Value As String)
            _Data.CheckReaderCode = Value
        End Set
    End Property
    ''' <summary>
    ''' MICR, MICRReaderStatus and CheckReaderCode are three separate fields, each set on its own.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(177)> Property MICR() As String
        Get
            Return _Data.MICR
        End Get
        Set(ByVal Value As String)
            _Data.MICR = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(178)> Property MICRReaderStatus() As String
        Get
            Return _Data.MICRReaderStatus
        End Get
        Set(ByVal Value As String)
            _Data.MICRReaderStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' State is distinct from CustomerState. Setting one leaves the other unchanged.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(179)> Property State() As String
        Get
            Return _Data.State
        End Get
        Set(ByVal Value As String)
            _Data.State = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(180)> Property License() As String
        Get
            Return _Data.License
        End Get
        Set(ByVal Value As String)
            _Data.License = Value
        End Set
    End Property
    ''' <summary>
    ''' DLTrack2 is separate from Track and from the _Data.Track2 that ValidateTrackII checks.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(181)> Property DLTrack2() As String
        Get
            Return _Data.DLTrack2
        End Get
        Set(ByVal Value As String)
            _Data.DLTrack2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(182)> Property ABANumber() As String
        Get
            Return _Data.ABANumber
        End Get
        Set(ByVal Value As String)
            _Data.ABANumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(183)> Property PhoneNumber() As String
        Get
            Return _Data.PhoneNumber
        End Get
        Set(ByVal Value As String)
            _Data.PhoneNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(184)> Property DOB() As String
        Get
            Return _Data.DOB
        End Get
        Set(ByVal Value As String)
            _Data.DOB = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name CheckNUmber keeps its capital U, while the field is CheckNumber.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(185)> Property CheckNUmber() As String
        Get
            Return _Data.CheckNumber
        End Get
        Set(ByVal Value As String)
            _Data.CheckNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(186)> Property ManagerNumber() As String
        Get
            Return _Data.ManagerNumber
        End Get
        Set(ByVal Value As String)
            _Data.ManagerNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the second cashier field, separate from CashierNum.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(187)> Property CashierNumber() As String
        Get
            Return _Data.CashierNumber
        End Get
        Set(ByVal Value As String)
            _Data.CashierNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(188)> Property FirstName() As String
        Get
            Return _Data.FirstName
        End Get
        Set(ByVal Value As String)
            _Data.FirstName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(189)> Property LastName() As String
        Get
            Return _Data.LastName
        End Get
        Set(ByVal Value As String)
            _Data.LastName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(190)> Property Payee() As String
        Get
            Return _Data.Payee
        End Get
        Set(ByVal Value As String)
            _Data.Payee = Value
        End Set
    End Property
    ''' <summary>
    ''' CustomerAddress and CustomerAddress2 are separate from CustomerStreet, CustomerStreet2 and
    ''' Street.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(191)> Property CustomerAddress() As String
        Get
            Return _Data.CustomerAddress
        End Get
        Set(ByVal Value As String)
            _Data.CustomerAddress = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(192)> Property CustomerAddress2() As String
        Get
            Return _Data.CustomerAddress2
        End Get
        Set(ByVal Value As String)
            _Data.CustomerAddress2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(193)> Property CustomerAcctType() As String
        Get
            Return _Data.CustomerAcctType
        End Get
        Set(ByVal Value As String)
            _Data.CustomerAcctType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(194)> Property ACHType() As String
        Get
            Return _Data.ACHType
        End Get
        Set(ByVal Value As String)
            _Data.ACHType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(195)> Property CustomerStreet() As String
        Get
            Return _Data.CustomerStreet
        End Get
        Set(ByVal Value As String)
            _Data.CustomerStreet = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(196)> Property CustomerStreet2() As String
        Get
            Return _Data.CustomerStreet2
        End Get
        Set(ByVal Value As String)
            _Data.CustomerStreet2 = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(197)> Property Suffix() As String
        Get
            Return _Data.Suffix
        End Get
        Set(ByVal Value As String)
            _Data.Suffix = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(198)> Property PhoneNumberType() As String
        Get
            Return _Data.PhoneNumberType
        End Get
        Set(ByVal Value As String)
            _Data.PhoneNumberType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(199)> Property CustomerIDType() As String
        Get
            Return _Data.CustomerIDType
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIDType = Value
        End Set
    End Property
    ''' <summary>
    ''' The COM name CustomerIDNum maps to CustomerIDNumber.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(200)> Property CustomerIDNum() As String
        Get
            Return _Data.CustomerIDNumber
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIDNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' The ID date is kept as three strings for day, month and year. No setter checks that they
    ''' form a real date together, so day 31 with month 2 is stored.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(201)> Property CustomerIDDay() As String
        Get
            Return _Data.CustomerIDDay
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIDDay = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(202)> Property CustomerIDMonth() As String
        Get
            Return _Data.CustomerIDMonth
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIDMonth = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(203)> Property CustomerIDYear() As String
        Get
            Return _Data.CustomerIDYear
        End Get
        Set(ByVal Value As String)
            _Data.CustomerIDYear = Value
        End Set
    End Property
    ''' <summary>
    ''' DCCIndicator, DCCCustomerCurrency, DCCExponent, DCCRate and DCCCustomerAmount are request
    ''' fields. The GetDCC functions read the same names from _Response, and GetDCCMerchantCurrency
    ''' and GetDCCUpdateDetails have no request counterpart here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(204)> Property DCCIndicator() As String
        Get
            Return _Data.DCCIndicator
        End Get
        Set(ByVal Value As String)
            _Data.DCCIndicator = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(205)> Property DCCCustomerCurrency() As String
        Get
            Return _Data.DCCCustomerCurrency
        End Get
        Set(ByVal Value As String)
            _Data.DCCCustomerCurrency = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(206)> Property DCCExponent() As String
        Get
            Return _Data.DCCExponent
        End Get
        Set(ByVal Value As String)
            _Data.DCCExponent = Value
        End Set
    End Property
    ''' <summary>
    ''' DCCRate and DCCExponent are separate strings. Nothing here combines them or computes
    ''' DCCCustomerAmount from Amount.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(207)> Property DCCRate() As String
        Get
            Return _Data.DCCRate
        End Get
        Set(ByVal Value As String)
            _Data.DCCRate = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(208)> Property DCCCustomerAmount() As String
        Get
            Return _Data.DCCCustomerAmount
        End Get
        Set(ByVal Value As String)
            _Data.DCCCustomerAmount = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(209)> Property Modifier() As String
        Get
            Return _Data.Modifier
        End Get
        Set(ByVal Value As String)
            _Data.Modifier = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(210)> Property SaleType() As String
        Get
            Return _Data.SaleType
        End Get
        Set(ByVal Value As String)
            _Data.SaleType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(211)> Property OtherName() As String
        Get
            Return _Data.OtherName
        End Get
        Set(ByVal Value As String)
            _Data.OtherName = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(212)> Property CustomerCountry() As String
        Get
            Return _Data.CustomerCountry
        End Get
        Set(ByVal Value As String)
            _Data.CustomerCountry = Value
        End Set
    End Property
    ''' <summary>
    ''' Modem, DialupPhoneNumber, DialAttempts and DialRedialPause are strings. UseDialBackup is the
    ''' Boolean stored beside them.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(213)> Property Modem() As String
        Get
            Return _Data.Modem
        End Get
        Set(ByVal Value As String)
            _Data.Modem = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(214)> Property DialupPhoneNumber() As String
        Get
            Return _Data.DialupPhoneNumber
        End Get
        Set(ByVal Value As String)
            _Data.DialupPhoneNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(215)> Property DialAttempts() As String
        Get
            Return _Data.DialAttempts
        End Get
        Set(ByVal Value As String)
            _Data.DialAttempts = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(216)> Property DialRedialPause() As String
        Get
            Return _Data.DialRedialPause
        End Get
        Set(ByVal Value As String)
            _Data.DialRedialPause = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(217)> Property UseDialBackup() As Boolean
        Get
            Return _Data.UseDialBackup
        End Get
        Set(ByVal Value As Boolean)
            _Data.UseDialBackup = Value
        End Set
    End Property
    ''' <summary>
    ''' Language is typed with the LanguageCode enum, so a late-bound caller passes its underlying
    ''' number.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(218)> Property Language() As LanguageCode
        Get
            Return _Data.Language
        End Get
        Set(ByVal Value As LanguageCode)
            _Data.Language = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(219)> Property Surcharge() As String
        Get
            Return _Data.Surcharge
        End Get
        Set(ByVal Value As String)
            _Data.Surcharge = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(220)> Property Processor() As String
        Get
            Return _Data.Processor
        End Get
        Set(ByVal Value As String)
            _Data.Processor = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(221)> Property MerchantNumber() As String
        Get
            Return _Data.MerchantNumber
        End Get
        Set(ByVal Value As String)
            _Data.MerchantNumber = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(222)> Property UserID() As String
        Get
            Return _Data.UserID
        End Get
        Set(ByVal Value As String)
            _Data.UserID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(223)> Property UserPW() As String
        Get
            Return _Data.UserPW
        End Get
        Set(ByVal Value As String)
            _Data.UserPW = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(224)> Property MerchantKey() As String
        Get
            Return _Data.MerchantKey
        End Get
        Set(ByVal Value As String)
            _Data.MerchantKey = Value
        End Set
    End Property
    ''' <summary>
    ''' ClientID is the request field. GetClientID reads _Response.ClientID, and
    ''' LossPreventionSFClientID is yet another field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(225)> Property ClientID() As String
        Get
            Return _Data.ClientID
        End Get
        Set(ByVal Value As String)
            _Data.ClientID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(226)> Property OfflineManagerID() As String
        Get
            Return _Data.OfflineManagerID
        End Get
        Set(ByVal Value As String)
            _Data.OfflineManagerID = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(227)> Property OfflineManagerPW() As String
        Get
            Return _Data.OfflineManagerPW
        End Get
        Set(ByVal Value As String)
            _Data.OfflineManagerPW = Value
        End Set
    End Property
    ''' <summary>
    ''' CommMethod is typed CommType. MxCommSetting, typed MxCommType, is a separate setting.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(228)> Property CommMethod() As CommType
        Get
            Return _Data.CommMethod
        End Get
        Set(ByVal Value As CommType)
            _Data.CommMethod = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(229)> Property Path() As String
        Get
            Return _Data.Path
        End Get
        Set(ByVal Value As String)
            _Data.Path = Value
        End Set
    End Property
    ''' <summary>
    ''' Port is a String. BinManagerPort and MxPort (stored as MxPortNumber) are separate fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(230)> Property Port() As String
        Get
            Return _Data.Port
        End Get
        Set(ByVal Value As String)
            _Data.Port = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(231)> Property SSLCertificate() As String
        Get
            Return _Data.SSLCertificate
        End Get
        Set(ByVal Value As String)
            _Data.SSLCertificate = Value
        End Set
    End Property
    ''' <summary>
    ''' SSL, BinManagerSSL and MxSSL are three independent Booleans. Each has its own certificate
    ''' field: SSLCertificate, BinManagerSSLCertificate and MxSSLCertificate.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(232)> Property SSL() As Boolean
        Get
            Return _Data.SSL
        End Get
        Set(ByVal Value As Boolean)
            _Data.SSL = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(233)> Property IPAddress() As String
        Get
            Return _Data.IPAddress
        End Get
        Set(ByVal Value As String)
            _Data.IPAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' URL and SecondaryURL are separate strings. RetryURL is a Boolean and URLAttempts a String.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(234)> Property URL() As String
        Get
            Return _Data.URL
        End Get
        Set(ByVal Value As String)
            _Data.URL = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(235)> Property SecondaryURL() As String
        Get
            Return _Data.SecondaryURL
        End Get
        Set(ByVal Value As String)
            _Data.SecondaryURL = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(236)> Property RetryURL() As Boolean
        Get
            Return _Data.RetryURL
        End Get
        Set(ByVal Value As Boolean)
            _Data.RetryURL = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(237)> Property URLAttempts() As String
        Get
            Return _Data.URLAttempts
        End Get
        Set(ByVal Value As String)
            _Data.URLAttempts = Value
        End Set
    End Property
    ''' <summary>
    ''' Timeout and TimeoutInt32 both go through _Data.Timeout. A value outside the Integer range
    ''' cannot make the round trip through both views.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(238)> Property Timeout() As Long
        Get
            Return _Data.Timeout
        End Get
        Set(ByVal Value As Long)
            _Data.Timeout = Value
        End Set
    End Property
    ''' <summary>
    ''' This property narrows to Integer. Keep timeouts within the Integer range when both views are
    ''' in use.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(239)> Property TimeoutInt32() As Integer
        Get
            Return _Data.Timeout
        End Get
        Set(ByVal Value As Integer)
            _Data.Timeout = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(240)> Property BinManagerPort() As String
        Get
            Return _Data.BinManagerPort
        End Get
        Set(ByVal Value As String)
            _Data.BinManagerPort = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(241)> Property BinManagerSSL() As Boolean
        Get
            Return _Data.BinManagerSSL
        End Get
        Set(ByVal Value As Boolean)
            _Data.BinManagerSSL = Value
        End Set
    End Property
    ''' <summary>
    ''' The BinManager settings are separate from the main connection settings and from
    ''' EnableBinManager (DispId 258).
    ''' </summary>
    <System.Runtime.InteropServices.DispId(242)> Property BinManagerIPAddress() As String
        Get
            Return _Data.BinManagerIPAddress
        End Get
        Set(ByVal Value As String)
            _Data.BinManagerIPAddress = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(243)> Property BinManagerSSLCertificate() As String
        Get
            Return _Data.BinManagerSSLCertificate
        End Get
        Set(ByVal Value As String)
            _Data.BinManagerSSLCertificate = Value
        End Set
    End Property
    ''' <summary>
    ''' Device is typed DeviceType. DevType (DispId 260) is a separate String field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(244)> Property Device() As DeviceType
        Get
            Return _Data.Device
        End Get
        Set(ByVal Value As DeviceType)
            _Data.Device = Value
        End Set
    End Property
    ''' <summary>
    ''' Baud, DataBits and Parity are strings alongside ComPort, and no conversion is made here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(245)> Property Baud() As String
        Get
            Return _Data.Baud
        End Get
        Set(ByVal Value As String)
            _Data.Baud = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(246)> Property DataBits() As String
        Get
            Return _Data.DataBits
        End Get
        Set(ByVal Value As String)
            _Data.DataBits = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting DisplayString only stores it. RefreshDisplay also stores it and, when it is
    ''' non-empty, sends it through NVP and raises DISPLAY. InitalizePinPad sends the stored value
    ''' through NVP.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(247)> Property DisplayString() As String
        Get
            Return _Data.DisplayString
        End Get
        Set(ByVal Value As String)
            _Data.DisplayString = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(248)> Property Parity() As String
        Get
            Return _Data.Parity
        End Get
        Set(ByVal Value As String)
            _Data.Parity = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(249)> Property ComPort() As String
        Get
            Return _Data.ComPort
        End Get
        Set(ByVal Value As String)
            _Data.ComPort = Value
        End Set
    End Property
    ''' <summary>
    ''' SwipeTimeout and SwipeTimeoutInt32 share _Data.SwipeTimeout. A value outside the Integer
    ''' range cannot be read back through the Int32 view.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(250)> Property SwipeTimeout() As Long
        Get
            Return _Data.SwipeTimeout
        End Get
        Set(ByVal value As Long)
            _Data.SwipeTimeout = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(251)> Property SwipeTimeoutInt32() As Integer
        Get
            Return _Data.SwipeTimeout
        End Get
        Set(ByVal value As Integer)
            _Data.SwipeTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' This flag and SupressManualEntryRollover are stored in _Prompts with the other prompt flags,
    ''' not in _Data.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(252)> Property EnableManualCardEntry() As Boolean
        Get
            ' RequestManualCardEntry raises its form change without reading this flag.
            Return _Prompts.ManualCardEntry
        End Get
        Set(ByVal Value As Boolean)
            _Prompts.ManualCardEntry = Value
        End Set
    End Property
    ''' <summary>
    ''' SupressManualEntryRollover is a separate flag from EnableManualCardEntry. Setting one leaves
    ''' the other unchanged.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(253)> Property SupressManualEntryRollover() As Boolean
        Get
            Return _Prompts.SupressManualEntryRollover
        End Get
        Set(ByVal Value As Boolean)
            _Prompts.SupressManualEntryRollover = Value
        End Set
    End Property
    ''' <summary>
    ''' UseTIMPassthrough is a Boolean and TIMAttempts a String. GetTIM reads _Response.TIM, not
    ''' either of these.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(254)> Property UseTIMPassthrough() As Boolean
        Get
            Return _Data.UseTIMPassthrough
        End Get
        Set(ByVal value As Boolean)
            _Data.UseTIMPassthrough = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(255)> Property TIMAttempts() As String
        Get
            Return _Data.TIMAttempts
        End Get
        Set(ByVal value As String)
            _Data.TIMAttempts = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(256)> Property MimeType() As Mime_Type
        Get
            Return _Data.MimeType
        End Get
        Set(ByVal value As Mime_Type)
            _Data.MimeType = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(257)> Property SignatureData() As String
        Get
            Return _Data.SignatureData
        End Get
        Set(ByVal value As String)
            _Data.SignatureData = value
            ' SigFile is kept equal to SignatureData. GetSignatureData clears the two together.
            _Data.SigFile = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(258)> Property EnableBinManager() As Boolean
        Get
            Return _Data.EnableBinManager
        End Get
        Set(ByVal value As Boolean)
            _Data.EnableBinManager = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(259)> Property SerialNum() As String
        Get
            Return _Data.SerialNum
        End Get
        Set(ByVal Value As String)
            _Data.SerialNum = Value
            ' DevSN always receives the same value as SerialNum through this setter. The getter
            ' returns SerialNum only.
            _Data.DevSN = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(260)> Property DevType() As String
        Get
            Return _Data.DevType
        End Get
        Set(ByVal Value As String)
            _Data.DevType = Value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(261)> Property DeviceKey() As String
        Get
            Return _Data.DevKey
        End Get
        Set(ByVal Value As String)
            _Data.DevKey = Value
        End Set
    End Property
    ''' <summary>
    ''' CheckCard is a stored Boolean. VerifyCreditCard does not read it.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(262)> Property CheckCard() As Boolean
        Get
            Return _Data.CheckCard
        End Get
        Set(ByVal value As Boolean)
            _Data.CheckCard = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(263)> Property MxSSL() As Boolean
        Get
            Return _Data.MxSSL
        End Get
        Set(ByVal value As Boolean)
            _Data.MxSSL = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(264)> Property MxIPAddress() As String
        Get
            Return _Data.MxIPAddress
        End Get
        Set(ByVal value As String)
            _Data.MxIPAddress = value
        End Set
    End Property
    ''' <summary>
    ''' The COM name MxPort maps to the field MxPortNumber.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(265)> Property MxPort() As String
        Get
            Return _Data.MxPortNumber
        End Get
        Set(ByVal value As String)
            _Data.MxPortNumber = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(266)> Property MxCommSetting() As MxCommType
        Get
            Return _Data.MxCommSetting
        End Get
        Set(ByVal value As MxCommType)
            _Data.MxCommSetting = value
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(267)> Property MxSSLCertificate() As String
        Get
            Return _Data.MxSSLCertificate
        End Get
        Set(ByVal value As String)
            _Data.MxSSLCertificate = value
        End Set
    End Property
    ''' <summary>
    ''' The COM name PaymentEngine maps to the field PaymentSW, typed PaymentSoftware.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(268)> Property PaymentEngine() As PaymentSoftware
        Get
            Return _Data.PaymentSW
        End Get
        Set(ByVal Value As PaymentSoftware)
            _Data.PaymentSW = Value
        End Set
    End Property
#End Region
#Region "Methods"
''' <summary>
''' The two ClearProps overloads carry DispIds 269 and 270, so each has its own dispatch number.
''' </summary>
<System.Runtime.InteropServices.DispId(269)> Sub ClearProps()
    ' The parameterless form clears with respOnly True. The Finally block in Process uses False.
    ClearProps(True)
End Sub
    <System.Runtime.InteropServices.DispId(270)> Sub ClearProps(ByVal respOnly As Boolean)
        ' The flag is passed through unchanged. What True and False each reset is decided inside
        ' _Data.ClearProps.
        _Data.ClearProps(respOnly)
    End Sub
    ''' <summary>
    ''' DisplayString must not be Nothing, because its Length is read. The value is stored even when
    ''' it is empty.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(271)> Sub RefreshDisplay(ByVal DisplayString As String)
        ' The value is stored before the length test, so an empty string replaces the old
        ' DisplayString without raising any event.
        _Data.DisplayString = DisplayString
        ' Only a non-empty string is sent through NVP and raises the DISPLAY event.
        If DisplayString.Length > 0 Then
            ' NVP is called before DISPLAY is raised, so a handler runs after the pair has been
            ' handed to NVP.
            NVP("DisplayString", DisplayString)
            ' Handlers receive the first argument as the screen or action name. Changing the
            ' spelling or case of these strings, including "MANUALENTERY" and "ResetLine1Line2",
            ' changes what handlers receive.
            RaiseEvent FormChange("DISPLAY", "")
        End If
    End Sub
    ''' <summary>
    ''' There is no Return statement, so the result is always False. The reset is requested only
    ''' through FormChange.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(272)> Function ResetPPDisplay() As Boolean
        ' The log line is written first. The reset itself depends entirely on the FormChange
        ' handlers.
        Log(Severity.L_INFO, "Resetting PinPad Display")
        RaiseEvent FormChange("ResetLine1Line2", "")
    End Function
    ''' <summary>
    ''' FormName goes unchanged into Change, with an empty Notes. ChangeForm("SWIPE") raises the
    ''' same event as RequestCardSwipe, and only the log text differs.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(273)> Sub ChangeForm(ByVal FormName As String)
        Log(Severity.L_INFO, "Changing Display Screen")
        RaiseEvent FormChange(FormName, "")
    End Sub
    ''' <summary>
    ''' The result has two sources. With an ILink it is the link's Cancel result, and without one it
    ''' is whether Process had marked itself running.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(274)> Function CancelTransaction() As Boolean
        Log(Severity.L_INFO, "Attempting to cancel transaction...")
        ' The flag is captured before it is cleared, so the result without a link reflects whether
        ' Process was running at the moment of the call.
        Dim tmpFlag = _running
        ' The flag is cleared even when a link is present, before that link's Cancel is called.
        _running = False
        ' TypeOf ... Is ILink is False for Nothing, so this check also covers a link that was
        ' never set. With a link, the result is the link's Cancel result.
        If TypeOf _TargetLink Is ILink Then
            Return _TargetLink.Cancel
        End If
        ' Without a link, a call during Process returns True and a call while idle returns False.
        ' A second call returns False, because the first one cleared the flag.
        Return tmpFlag
    End Function
    ''' <summary>
    ''' ReceiptLine travels in Notes, with Change set to "Print". Nothing is printed here, so the
    ''' printing has to happen in a handler.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(275)> Sub PrintReceipt(ByVal ReceiptLine As String)
        Log(Severity.L_INFO, "Printing Receipt")
        RaiseEvent FormChange("Print", ReceiptLine)
    End Sub
    ''' <summary>
    ''' IsInitialized tests only for Nothing. It does not call the link or check that it responds.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(276)> ReadOnly Property IsInitialized() As Boolean
        Get
            ' This is True as soon as _TargetLink holds anything. Process, CancelTransaction and
            ' Shutdown also require that value to be an ILink.
            Return ((Not _TargetLink Is Nothing))
        End Get
    End Property

    ''' <summary>
    ''' This reads the TroutD of the response. The TroutD property reads the request value in _Data,
    ''' and the two can differ after Process.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(277), PCCToken("Resp"), RitaToken("Resp")> Function GetTroutD() As String
        GetTroutD = _Response.TroutD
    End Function
    ''' <summary>
    ''' This reads _Data.CTroutD, the same value the CTroutD property returns, not a response field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(278), RitaToken("Resp")> Function GetCTroutD() As String
        GetCTroutD = _Data.CTroutD
    End Function
    ''' <summary>
    ''' GetResult and GetResultCode read two different response fields, Result and ResultCode.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(279), PCCToken("Resp"), RitaToken("Resp")> Function GetResult() As String
        GetResult = _Response.Result
    End Function
    ''' <summary>
    ''' The receipt text comes from _Response.Receipt. PrintReceipt does not use it and takes its
    ''' line from the caller.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(280)> Function GetReceipt() As String
        GetReceipt = _Response.Receipt
    End Function
    ''' <summary>
    ''' GetAuthCode reads the response, while the AuthCode property holds the request value.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(281), PCCToken("Resp"), RitaToken("Resp")> Function GetAuthCode() As String
        GetAuthCode = _Response.AuthCode
    End Function
    ''' <summary>
    ''' The response field read here is RefNum. The Reference property is separate storage in _Data.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(282), PCCToken("Resp"), RitaToken("Resp")> Function GetReference() As String
        GetReference = _Response.RefNum
    End Function
    ''' <summary>
    ''' This reads _Response.Tkt, while the Ticket property is the request value.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(283), PCCToken("Resp"), RitaToken("Resp")> Function GetTicket() As String
        GetTicket = _Response.Tkt
    End Function
    ''' <summary>
    ''' The COM name keeps the spelling GetIntenalSeqNum. The value comes from _Response.ISN.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(284), PCCToken("Resp"), RitaToken("Resp")> Function GetIntenalSeqNum() As String
        GetIntenalSeqNum = _Response.ISN
    End Function
    ''' <summary>
    ''' The AVS text is returned as stored, with no interpretation here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(285), PCCToken("Resp"), RitaToken("Resp")> Function GetAVS() As String
        GetAVS = _Response.AVS
    End Function
    ''' <summary>
    ''' GetTBatch, GetBatchNum, GetBatchNumber and GetNumberOfBatches read four different response
    ''' fields: TBatch, BatchNum, BatchNumber and NumBatches.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(286), PCCToken("Resp"), RitaToken("Resp")> Function GetTBatch() As String
        GetTBatch = _Response.TBatch
    End Function
    ''' <summary>
    ''' GetRespCode, GetProcRespCode, GetPyRespCode and GetAuthRespCode each read a different
    ''' _Response field, so they can return different codes for one transaction.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(287), PCCToken("Resp"), RitaToken("Resp")> Function GetRespCode() As String
        GetRespCode = _Response.RespCode
    End Function
    ''' <summary>
    ''' This reads _Response.CommercialType. The CommercialCardFlag property is the separate request
    ''' field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(288), PCCToken("Resp"), RitaToken("Resp")> Function GetResponseCommercialType() As String
        GetResponseCommercialType = _Response.CommercialType
    End Function
    ''' <summary>
    ''' This is the response CVV2 result. The CVV2 property holds the code that was sent.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(289), PCCToken("Resp"), RitaToken("Resp")> Function GetCVV2() As String
        GetCVV2 = _Response.CVV2
    End Function
    <System.Runtime.InteropServices.DispId(290), RitaToken("Resp")> Function GetResponseText() As String
        GetResponseText = _Response.ResponseText
    End Function
    <System.Runtime.InteropServices.DispId(291), RitaToken("Resp")> Function GetTermStatus() As String
        GetTermStatus = _Response.TermStatus
    End Function
    ''' <summary>
    ''' GetTransSeqNum reads TranSeqNum, spelled without the s. GetTransSeqFirst and GetTransSeqLast
    ''' read two more fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(292), RitaToken("Resp")> Function GetTransSeqNum() As String
        GetTransSeqNum = _Response.TranSeqNum
    End Function
    ''' <summary>
    ''' GetTraceCode, GetTraceNumber and GetTraceAuditNum read three different response fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(293), RitaToken("Resp")> Function GetTraceCode() As String
        GetTraceCode = _Response.TraceCode
    End Function
    <System.Runtime.InteropServices.DispId(294), RitaToken("Resp")> Function GetBatchTraceID() As String
        GetBatchTraceID = _Response.BatchTraceID
    End Function
    <System.Runtime.InteropServices.DispId(295)> Function GetBatchNum() As String
        GetBatchNum = _Response.BatchNum
    End Function
    <System.Runtime.InteropServices.DispId(296), RitaToken("Resp")> Function GetPaymentMedia() As String
        GetPaymentMedia = _Response.PaymentMedia
    End Function
    ''' <summary>
    ''' GetLPToken reads _Response.LoyaltyToken, which is a different field from the
    ''' _Response.TokenID returned by GetLoyaltyTokenID.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(297), RitaToken("Resp")> Function GetLPToken() As String
        GetLPToken = _Response.LoyaltyToken
    End Function
    ''' <summary>
    ''' The LPVSP getters map to LoyaltyTRXID, LoyaltyVSPCode and LoyaltyVSPResultDesc, each a
    ''' separate response field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(298), RitaToken("Resp")> Function GetLPVSPTRXID() As String
        GetLPVSPTRXID = _Response.LoyaltyTRXID
    End Function
    <System.Runtime.InteropServices.DispId(299), RitaToken("Resp")> Function GetLPVSPCode() As String
        GetLPVSPCode = _Response.LoyaltyVSPCode
    End Function
    <System.Runtime.InteropServices.DispId(300), RitaToken("Resp")> Function GetLPVSPResultDesc() As String
        GetLPVSPResultDesc = _Response.LoyaltyVSPResultDesc
    End Function
    <System.Runtime.InteropServices.DispId(301), RitaToken("Resp")> Function GetResyncKey() As String
        GetResyncKey = _Response.ResyncKey
    End Function
    ''' <summary>
    ''' GetPreviousBalance is one of several balance getters. GetRemainingBalance, GetAmountBalance,
    ''' GetCardBal, GetAvailBalance and GetGiftCardBalance each read their own field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(302), RitaToken("Resp")> Function GetPreviousBalance() As String
        GetPreviousBalance = _Response.PreviousBalance
    End Function
    ''' <summary>
    ''' IsDuplicate returns a Boolean directly from _Response.IsDuplicate, unlike the String getters
    ''' around it.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(303), RitaToken("Resp")> Function IsDuplicate() As Boolean
        IsDuplicate = _Response.IsDuplicate
    End Function
    ''' <summary>
    ''' GetRewardReceiptText, GetRewardID and GetRewardAmount read three separate reward fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(304), RitaToken("Resp")> Function GetRewardReceiptText() As String
        GetRewardReceiptText = _Response.RewardReceiptText
    End Function
    <System.Runtime.InteropServices.DispId(305), RitaToken("Resp")> Function GetRewardID() As String
        GetRewardID = _Response.RewardID
    End Function
    <System.Runtime.InteropServices.DispId(306), RitaToken("Resp")> Function GetRewardAmount() As String
        GetRewardAmount = _Response.RewardAmount
    End Function
    <System.Runtime.InteropServices.DispId(307), RitaToken("Resp")> Function GetLocalLockAmount() As String
        GetLocalLockAmount = _Response.LocalLockAmount
    End Function
    ''' <summary>
    ''' The brackets make GetUser an escaped identifier. GetUser is not a reserved word, so the COM
    ''' name is plain GetUser and the brackets change nothing at run time.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(308), PCCToken("Resp")> Function [GetUser]() As String
        [GetUser] = _Response.User
    End Function
    <System.Runtime.InteropServices.DispId(309), PCCToken("Resp")> Function GetMerchant() As String
        GetMerchant = _Response.Merchant
    End Function
    ''' <summary>
    ''' GetCCAvailBalance and GetDCAvailBalance read CCAvailBalance and DCAvailBalance, which are
    ''' separate from the AvailBalance that GetAvailBalance returns.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(310), PCCToken("Resp")> Function GetCCAvailBalance() As String
        GetCCAvailBalance = _Response.CCAvailBalance
    End Function
    <System.Runtime.InteropServices.DispId(311), PCCToken("Resp")> Function GetDCAvailBalance() As String
        GetDCAvailBalance = _Response.DCAvailBalance
    End Function
    <System.Runtime.InteropServices.DispId(312), PCCToken("Resp")> Function GetAddText1() As String
        GetAddText1 = _Response.AddText1
    End Function
    ''' <summary>
    ''' This reads RestrCode, while the RestrictionCode property is the request field.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(313), PCCToken("Resp"), RitaToken("Resp")> Function GetRestrictCode() As String
        GetRestrictCode = _Response.RestrCode
    End Function
    ''' <summary>
    ''' GetTDate, GetTransDate, GetLCLTransDate and GetTransDateTime read four different date
    ''' fields, so they can disagree.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(314), PCCToken("Resp")> Function GetTDate() As String
        GetTDate = _Response.TDate
    End Function
    <System.Runtime.InteropServices.DispId(315), PCCToken("Resp")> Function GetTitem() As String
        GetTitem = _Response.TItem
    End Function
    ''' <summary>
    ''' TransactionReferenceNumber is distinct from the RefNum that GetReference returns.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(316), PCCToken("Resp")> Function GetTransactionReferenceNumber() As String
        GetTransactionReferenceNumber = _Response.TransactionReferenceNumber
    End Function
    <System.Runtime.InteropServices.DispId(317), PCCToken("Resp"), RitaToken("Resp")> Function GetCommandType() As String
        GetCommandType = _Response.CommandType
    End Function
    <System.Runtime.InteropServices.DispId(318), PCCToken("Resp")> Function GetTraceNumber() As String
        GetTraceNumber = _Response.TraceNumber
    End Function
    <System.Runtime.InteropServices.DispId(319), PCCToken("Resp")> Function GetTransNum() As String
        GetTransNum = _Response.TransNum
    End Function
    <System.Runtime.InteropServices.DispId(320), PCCToken("Resp")> Function GetTICode() As String
        GetTICode = _Response.TICode
    End Function
    <System.Runtime.InteropServices.DispId(321), PCCToken("Resp")> Function GetIND() As String
        GetIND = _Response.IND
    End Function
    <System.Runtime.InteropServices.DispId(322), PCCToken("Resp")> Function GetMSI() As String
        GetMSI = _Response.MSI
    End Function
    <System.Runtime.InteropServices.DispId(323), PCCToken("Resp")> Function GetRET() As String
        GetRET = _Response.RET
    End Function
    <System.Runtime.InteropServices.DispId(324), PCCToken("Resp")> Function GetPEM() As String
        GetPEM = _Response.PEM
    End Function
    <System.Runtime.InteropServices.DispId(325), PCCToken("Resp")> Function GetTIM() As String
        GetTIM = _Response.TIM
    End Function
    <System.Runtime.InteropServices.DispId(326), PCCToken("Resp")> Function GetACI() As String
        GetACI = _Response.ACI
    End Function
    <System.Runtime.InteropServices.DispId(327), PCCToken("Resp")> Function GetREC() As String
        GetREC = _Response.REC
    End Function
    <System.Runtime.InteropServices.DispId(328), PCCToken("Resp")> Function GetPCard() As String
        GetPCard = _Response.PCARD
    End Function
    <System.Runtime.InteropServices.DispId(329), PCCToken("Resp")> Function GetGratuityAmount() As String
        GetGratuityAmount = _Response.GratuityAmount
    End Function
    <System.Runtime.InteropServices.DispId(330), PCCToken("Resp")> Function GetEstGratuityAmount() As String
        GetEstGratuityAmount = _Response.EstGratuityAmount
    End Function
    <System.Runtime.InteropServices.DispId(331), PCCToken("Resp"), RitaToken("Resp")> Function GetResultCode() As String
        GetResultCode = _Response.ResultCode
    End Function
    <System.Runtime.InteropServices.DispId(332)> Function GetNetID() As String
        GetNetID = _Response.NetID
    End Function
    <System.Runtime.InteropServices.DispId(333), PCCToken("Resp")> Function GetAuthSrcCode() As String
        GetAuthSrcCode = _Response.AuthSrcCode
    End Function
    <System.Runtime.InteropServices.DispId(334), PCCToken("Resp")> Function GetCardIDCode() As String
        GetCardIDCode = _Response.CardIDCode
    End Function
    <System.Runtime.InteropServices.DispId(335), PCCToken("Resp")> Function GetAcctDataSrc() As String
        GetAcctDataSrc = _Response.AcctDataSrc
    End Function
    <System.Runtime.InteropServices.DispId(336), PCCToken("Resp")> Function GetECommGoodsInd() As String
        GetECommGoodsInd = _Response.ECommGoodsInd
    End Function
    ''' <summary>
    ''' GetBatchResult reads BatchResult, which is separate from Result and ResultCode.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(337), RitaToken("Resp")> Function GetBatchResult() As String
        GetBatchResult = _Response.BatchResult
    End Function
    <System.Runtime.InteropServices.DispId(338), RitaToken("Resp")> Function GetTransSeqFirst() As String
        GetTransSeqFirst = _Response.TransSeqFirst
    End Function
    <System.Runtime.InteropServices.DispId(339), RitaToken("Resp")> Function GetTransSeqLast() As String
        GetTransSeqLast = _Response.TransSeqLast
    End Function
    ''' <summary>
    ''' The batch getters from GetBatchBalance to GetBatchStatus each read one response field. They
    ''' only read and start no settlement.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(340), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchBalance() As String
        GetBatchBalance = _Response.BatchBalance
    End Function
    <System.Runtime.InteropServices.DispId(341), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchNumber() As String
        GetBatchNumber = _Response.BatchNumber
    End Function
    <System.Runtime.InteropServices.DispId(342), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchCount() As String
        GetBatchCount = _Response.BatchCount
    End Function
    <System.Runtime.InteropServices.DispId(343), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchInternalSettlementNumber() As String
        GetBatchInternalSettlementNumber = _Response.BatchInternalSettlementNumber
    End Function
    <System.Runtime.InteropServices.DispId(344), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchReference() As String
        GetBatchReference = _Response.BatchReference
    End Function
    <System.Runtime.InteropServices.DispId(345), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchError() As String
        GetBatchError = _Response.BatchError
    End Function
    <System.Runtime.InteropServices.DispId(346), PCCToken("Resp"), RitaToken("Resp")> Function GetBatchStatus() As String
        GetBatchStatus = _Response.BatchStatus
    End Function

    <System.Runtime.InteropServices.DispId(347)> Function GetNumberOfBatches() As String
        GetNumberOfBatches = _Response.NumBatches
    End Function
    ''' <summary>
    ''' Process writes _ErrorDescription only on its failure paths: a missing link or an exception.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(348)> ReadOnly Property ErrorCode() As Integer
        Get
            ' Process writes only _ErrorDescription and never _ErrorCode, so the two values can
            ' describe different calls.
            ErrorCode = _ErrorCode
        End Get
    End Property
    <System.Runtime.InteropServices.DispId(349)> ReadOnly Property ErrorDescription() As String
        Get
            ' Process does not clear _ErrorDescription when it starts. Text from an earlier
            ' failure can still be read after a later call that succeeds.
            ErrorDescription = _ErrorDescription
        End Get
    End Property
    ''' <summary>
    ''' GetMember, GetExpDate, GetCard, GetXMLResponse, GetXMLRequest and GetSignatureData are
    ''' read-only properties despite the Get prefix, so COM callers reach them as property reads,
    ''' not method calls.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(350)> ReadOnly Property GetMember() As String
        Get
            ' Reading GetMember has no side effect, unlike GetXMLResponse, GetXMLRequest and
            ' GetSignatureData in the same group.
            GetMember = _Response.Member
        End Get
    End Property
    <System.Runtime.InteropServices.DispId(351)> ReadOnly Property GetExpDate() As String
        Get
            GetExpDate = _Response.ExpDate
        End Get
    End Property
    <System.Runtime.InteropServices.DispId(352)> ReadOnly Property GetCard() As String
        Get
            GetCard = _Response.Card
        End Get
    End Property
    <System.Runtime.InteropServices.DispId(353)> ReadOnly Property GetXMLResponse() As String
        Get
            ' The value is captured before the clear, so the current read still gets the full
            ' text.
            GetXMLResponse = _Response.RawXML
            ' Reading this property empties the stored response XML, so a second read returns an
            ' empty string. Read it once and keep the value.
            _Response.RawXML = "" 'Delete out the XML response so it's not resent.
        End Get
    End Property
    <System.Runtime.InteropServices.DispId(354)> ReadOnly Property GetXMLRequest() As String
        Get
            ' After Process(XMLStream), _Data.RawXML holds the CleanXML output. This read
            ' therefore returns the cleaned request, not the string the caller passed.
            GetXMLRequest = _Data.RawXML
            ' Reading this property empties the stored request XML, so only the first read after
            ' Process returns it.
            _Data.RawXML = "" 'Delete out the XML request so it's not resent.
        End Get
    End Property
    ''' <summary>
    ''' The Count and TotalAmount getters from here come in pairs, such as GetActivationCount with
    ''' GetActivationTotalAmount. Each reads one response field, and nothing adds counts or totals
    ''' together.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(355)> Function GetActivationCount() As String
        GetActivationCount = _Response.ActivationCount
    End Function
    <System.Runtime.InteropServices.DispId(356)> Function GetActivationTotalAmount() As String
        GetActivationTotalAmount = _Response.ActivationTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(357)> Function GetAddPointsCount() As String
        GetAddPointsCount = _Response.AddPointsCount
    End Function
    <System.Runtime.InteropServices.DispId(358)> Function GetAddPointsTotalAmount() As String
        GetAddPointsTotalAmount = _Response.AddPointsTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(359)> Function GetAddValueCount() As String
        GetAddValueCount = _Response.AddValueCount
    End Function
    <System.Runtime.InteropServices.DispId(360)> Function GetAddValueTotalAmount() As String
        GetAddValueTotalAmount = _Response.AddValueTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(361), PCCToken("Resp")> Function GetAmountDue() As String
        GetAmountDue = _Response.AmountDue
    End Function
    ''' <summary>
    ''' This returns _Response.Amount. The Amount property holds the request amount in _Data.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(362), PCCToken("Resp")> Function GetAuthAmount() As String
        GetAuthAmount = _Response.Amount
    End Function
    <System.Runtime.InteropServices.DispId(363)> Function GetBalanceTransferCount() As String
        GetBalanceTransferCount = _Response.BalanceTransferCount
    End Function
    <System.Runtime.InteropServices.DispId(364)> Function GetBalanceTransferTotalAmount() As String
        GetBalanceTransferTotalAmount = _Response.BalanceTransferTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(365)> Function GetCreditCount() As String
        GetCreditCount = _Response.CreditCount
    End Function
    <System.Runtime.InteropServices.DispId(366)> Function GetCreditTotalAmount() As String
        GetCreditTotalAmount = _Response.CreditTotalAmount
    End Function
    ''' <summary>
    ''' The gift card balance comes from _Response.GiftCardBalance, separate from GetCardBal and
    ''' GetRemainingBalance.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(367), PCCToken("Resp")> Function GetGiftCardBalance() As String
        GetGiftCardBalance = _Response.GiftCardBalance
    End Function
    <System.Runtime.InteropServices.DispId(368), PCCToken("Resp")> Function GetGiftPin() As String
        GetGiftPin = _Response.GiftPin
    End Function
    <System.Runtime.InteropServices.DispId(369)> Function GetPointsCount() As String
        GetPointsCount = _Response.PointsCount
    End Function
    <System.Runtime.InteropServices.DispId(370)> Function GetPointsTotalAmount() As String
        GetPointsTotalAmount = _Response.PointsTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(371), PCCToken("Resp")> Function GetProcRespCode() As String
        GetProcRespCode = _Response.ProcRespCode
    End Function
    <System.Runtime.InteropServices.DispId(372)> Function GetSaleCount() As String
        GetSaleCount = _Response.SaleCount
    End Function
    <System.Runtime.InteropServices.DispId(373)> Function GetSaleTotalAmount() As String
        GetSaleTotalAmount = _Response.SaleTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(374)> Function GetTipCount() As String
        GetTipCount = _Response.TipCount
    End Function
    <System.Runtime.InteropServices.DispId(375)> Function GetTipTotalAmount() As String
        GetTipTotalAmount = _Response.TipTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(376), PCCToken("Resp")> Function GetTransDateTime() As String
        GetTransDateTime = _Response.TransDateTime
    End Function
    ''' <summary>
    ''' GetVoidBalance is a third void value, beside GetVoidCount and GetVoidTotalAmount.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(377)> Function GetVoidBalance() As String
        GetVoidBalance = _Response.VoidBalance
    End Function
    <System.Runtime.InteropServices.DispId(378)> Function GetVoidCount() As String
        GetVoidCount = _Response.VoidCount
    End Function
    <System.Runtime.InteropServices.DispId(379)> Function GetVoidTotalAmount() As String
        GetVoidTotalAmount = _Response.VoidTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(380), PCCToken("Resp")> Function GetLevel() As String
        GetLevel = _Response.Level
    End Function
    <System.Runtime.InteropServices.DispId(381)> Function GetPreAuthCount() As String
        GetPreAuthCount = _Response.PreAuthCount
    End Function
    <System.Runtime.InteropServices.DispId(382)> Function GetPreAuthTotalAmount() As String
        GetPreAuthTotalAmount = _Response.PreAuthTotalAmount
    End Function
    ''' <summary>
    ''' GetPostAuthTotalAmount is declared before GetPostAuthCount and has DispId 383 against 384,
    ''' the reverse of the PreAuth pair. Callers use the numbers, not the order in the code.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(383)> Function GetPostAuthTotalAmount() As String
        GetPostAuthTotalAmount = _Response.PostAuthTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(384)> Function GetPostAuthCount() As String
        GetPostAuthCount = _Response.PostAuthCount
    End Function
    <System.Runtime.InteropServices.DispId(385)> Function GetIssuanceCount() As String
        GetIssuanceCount = _Response.IssuanceCount
    End Function
    <System.Runtime.InteropServices.DispId(386)> Function GetIssuanceTotalAmount() As String
        GetIssuanceTotalAmount = _Response.IssuanceTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(387)> Function GetDeactivateCount() As String
        GetDeactivateCount = _Response.DeactivateCount
    End Function
    <System.Runtime.InteropServices.DispId(388)> Function GetDeactivateTotalAmount() As String
        GetDeactivateTotalAmount = _Response.DeactivateTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(389)> Function GetBalanceAdjustCount() As String
        GetBalanceAdjustCount = _Response.BalanceAdjustCount
    End Function
    <System.Runtime.InteropServices.DispId(390)> Function GetBalanceAdjustTotalAmount() As String
        GetBalanceAdjustTotalAmount = _Response.BalanceAdjustTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(391)> Function GetBalanceMergeCount() As String
        GetBalanceMergeCount = _Response.BalanceMergeCount
    End Function
    <System.Runtime.InteropServices.DispId(392)> Function GetBalanceMergeTotalAmount() As String
        GetBalanceMergeTotalAmount = _Response.BalanceMergeTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(393)> Function GetReportLostStolenCount() As String
        GetReportLostStolenCount = _Response.ReportLostStolenCount
    End Function
    <System.Runtime.InteropServices.DispId(394)> Function GetReportLostStolenTotalAmount() As String
        GetReportLostStolenTotalAmount = _Response.ReportLostStolenTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(395)> Function GetCashoutCount() As String
        GetCashoutCount = _Response.CashoutCount
    End Function
    <System.Runtime.InteropServices.DispId(396)> Function GetCashoutTotalAmount() As String
        GetCashoutTotalAmount = _Response.CashoutTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(397)> Function GetReactivateCount() As String
        GetReactivateCount = _Response.ReactivateCount
    End Function
    <System.Runtime.InteropServices.DispId(398)> Function GetReactivateTotalAmount() As String
        GetReactivateTotalAmount = _Response.ReactivateTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(399), RitaToken("Resp")> Function GetPyRespCode() As String
        'GRAND UNIFY FIELDS
        GetPyRespCode = _Response.PyRespCode
    End Function
    <System.Runtime.InteropServices.DispId(400), RitaToken("Resp")> Function GetAvailBalance() As String
        GetAvailBalance = _Response.AvailBalance
    End Function
    ''' <summary>
    ''' GetApprovedAmount, GetOrigTransAmount, GetTransAmount and GetDiffDueAmount read separate
    ''' fields. Nothing here computes the difference due from the others.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(401), RitaToken("Resp")> Function GetApprovedAmount() As String
        GetApprovedAmount = _Response.ApprovedAmount
    End Function
    <System.Runtime.InteropServices.DispId(402), RitaToken("Resp")> Function GetDiffDueAmount() As String
        GetDiffDueAmount = _Response.DiffDueAmount
    End Function
    <System.Runtime.InteropServices.DispId(403), RitaToken("Resp")> Function GetOrigTransAmount() As String
        GetOrigTransAmount = _Response.OrigTransAmount
    End Function
    <System.Runtime.InteropServices.DispId(404), RitaToken("Resp")> Function GetAuthRespCode() As String
        'GETRESPONSE PROPERTY
        GetAuthRespCode = _Response.AuthRespCode
    End Function
    ''' <summary>
    ''' The date and time come as two pairs of separate fields: LCLTransDate with LCLTransTime, and
    ''' TransDate with TransTime.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(405), RitaToken("Resp")> Function GetLCLTransDate() As String
        GetLCLTransDate = _Response.LCLTransDate
    End Function
    <System.Runtime.InteropServices.DispId(406), RitaToken("Resp")> Function GetLCLTransTime() As String
        GetLCLTransTime = _Response.LCLTransTime
    End Function
    <System.Runtime.InteropServices.DispId(407), RitaToken("Resp")> Function GetTransDate() As String
        GetTransDate = _Response.TransDate
    End Function
    <System.Runtime.InteropServices.DispId(408), RitaToken("Resp")> Function GetTransTime() As String
        GetTransTime = _Response.TransTime
    End Function
    ''' <summary>
    ''' GetAcctCurrencyCode and GetTransCurrencyCode read two separate currency fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(409), RitaToken("Resp")> Function GetAcctCurrencyCode() As String
        GetAcctCurrencyCode = _Response.AcctCurrencyCode
    End Function
    ''' <summary>
    ''' GetAcctNum returns the account text from the response. The Card property holds the request
    ''' card number.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(410), RitaToken("Resp")> Function GetAcctNum() As String
        GetAcctNum = _Response.AcctNum
    End Function
    <System.Runtime.InteropServices.DispId(411), RitaToken("Resp")> Function GetTransAmount() As String
        GetTransAmount = _Response.TransAmount
    End Function
    <System.Runtime.InteropServices.DispId(412), RitaToken("Resp")> Function GetTraceAuditNum() As String
        GetTraceAuditNum = _Response.TraceAuditNum
    End Function
    <System.Runtime.InteropServices.DispId(413), RitaToken("Resp")> Function GetCardBal() As String
        GetCardBal = _Response.CardBal
    End Function
    <System.Runtime.InteropServices.DispId(414), RitaToken("Resp")> Function GetInvNum() As String
        GetInvNum = _Response.InvNum
    End Function
    <System.Runtime.InteropServices.DispId(415), RitaToken("Resp")> Function GetStoreDivNum() As String
        GetStoreDivNum = _Response.StoreDivNum
    End Function
    <System.Runtime.InteropServices.DispId(416), RitaToken("Resp")> Function GetTransCurrencyCode() As String
        GetTransCurrencyCode = _Response.TransCurrencyCode
    End Function
    <System.Runtime.InteropServices.DispId(417), RitaToken("Resp")> Function GetRemainingBalance() As String
        GetRemainingBalance = _Response.RemainingBalance
    End Function
    <System.Runtime.InteropServices.DispId(418)> Function GetTransConversionRate() As String
        GetTransConversionRate = _Response.TransConversionRate
    End Function
    <System.Runtime.InteropServices.DispId(419)> Function GetSVSMerchNum() As String
        GetSVSMerchNum = _Response.SVSMerchNum
    End Function
    <System.Runtime.InteropServices.DispId(420)> Function GetProcessingCode() As String
        GetProcessingCode = _Response.ProcessingCode
    End Function
    <System.Runtime.InteropServices.DispId(421)> Function GetTransactionCode() As String
        GetTransactionCode = _Response.TransactionCode
    End Function
    <System.Runtime.InteropServices.DispId(422)> Function GetAmountBalance() As String
        GetAmountBalance = _Response.AmountBalance
    End Function
    ''' <summary>
    ''' The two EBT balances come back separately, and neither is added to GetAvailBalance.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(423), PCCToken("Resp"), RitaToken("Resp")> Function GetFoodStampAvailBalance() As String
        GetFoodStampAvailBalance = _Response.FoodStampAvailBalance
    End Function
    <System.Runtime.InteropServices.DispId(424), PCCToken("Resp"), RitaToken("Resp")> Function GetCashBenefitsAvailBalance() As String
        GetCashBenefitsAvailBalance = _Response.CashBenefitsAvailBalance
    End Function
    <System.Runtime.InteropServices.DispId(425)> ReadOnly Property GetSignatureData() As String
        Get
            ' The signature can be read only once. This clears both SignatureData and SigFile, the
            ' pair that the SignatureData setter fills together.
            GetSignatureData = _Data.SignatureData
            _Data.SignatureData = ""
            _Data.SigFile = ""
        End Get
    End Property
    ''' <summary>
    ''' These read _Response.EnteredCashBack and _Response.EnteredTipAmount, not the request values
    ''' CashBack or GratuityAmount.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(426), PCCToken("Resp"), RitaToken("Resp")> Function GetEnteredCashBack() As String
        GetEnteredCashBack = _Response.EnteredCashBack
    End Function
    <System.Runtime.InteropServices.DispId(427), PCCToken("Resp"), RitaToken("Resp")> Function GetEnteredTipAmount() As String
        GetEnteredTipAmount = _Response.EnteredTipAmount
    End Function
    ''' <summary>
    ''' GetNewTotalAmount reads _Response.NewTotalAmount, while the Amount property keeps the
    ''' request figure.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(428), PCCToken("Resp"), RitaToken("Resp")> Function GetNewTotalAmount() As String
        GetNewTotalAmount = _Response.NewTotalAmount
    End Function
    <System.Runtime.InteropServices.DispId(429)> Function GetSettlementDetails() As String
        GetSettlementDetails = _Response.SettlementDetails
    End Function
    <System.Runtime.InteropServices.DispId(430)> Function GetReturnCheckFee() As String
        GetReturnCheckFee = _Response.ReturnCheckFee
    End Function
    <System.Runtime.InteropServices.DispId(431)> Function GetReturnCheckNote() As String
        GetReturnCheckNote = _Response.ReturnCheckNote
    End Function
    <System.Runtime.InteropServices.DispId(432)> Function GetDCCMerchantCurrency() As String
        GetDCCMerchantCurrency = _Response.DCCMerchantCurrency
    End Function
    <System.Runtime.InteropServices.DispId(433)> Function GetDCCCustomerCurrency() As String
        GetDCCCustomerCurrency = _Response.DCCCustomerCurrency
    End Function
    <System.Runtime.InteropServices.DispId(434)> Function GetDCCExponent() As String
        GetDCCExponent = _Response.DCCExponent
    End Function
    <System.Runtime.InteropServices.DispId(435)> Function GetDCCRate() As String
        GetDCCRate = _Response.DCCRate
    End Function
    <System.Runtime.InteropServices.DispId(436)> Function GetDCCCustomerAmount() As String
        GetDCCCustomerAmount = _Response.DCCCustomerAmount
    End Function
    <System.Runtime.InteropServices.DispId(437)> Function GetDCCUpdateDetails() As String
        GetDCCUpdateDetails = _Response.DCCUpdateDetails
    End Function
    <System.Runtime.InteropServices.DispId(438)> Function GetEchoDeclineCode() As String
        GetEchoDeclineCode = _Response.EchoDeclineCode
    End Function
    ''' <summary>
    ''' This reads _Response.DevKey, while the DeviceKey property reads _Data.DevKey.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(439), RitaToken("Resp")> Function GetDeviceKey() As String
        GetDeviceKey = _Response.DevKey
    End Function
    <System.Runtime.InteropServices.DispId(440)> Function GetClientID() As String
        GetClientID = _Response.ClientID
    End Function
    ''' <summary>
    ''' GetStatus reads _Response.Status. It is not the _Data._Status that Process compares with
    ''' _Status.Shutdown.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(441)> Function GetStatus() As String
        GetStatus = _Response.Status
    End Function
    <System.Runtime.InteropServices.DispId(442)> Function GetTerminalName() As String
        GetTerminalName = _Response.TerminalName
    End Function
    ''' <summary>
    ''' This reads _Response.TokenID, while the LoyaltyTokenID property reads the request field in
    ''' _Data.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(443), RitaToken("Resp")> Function GetLoyaltyTokenID() As String
        GetLoyaltyTokenID = _Response.TokenID
    End Function
    ''' <summary>
    ''' This reads the StoreID of the response. The StoreID property holds the request value.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(444), RitaToken("Resp")> Function GetStoreID() As String
        GetStoreID = _Response.StoreID
    End Function
    ''' <summary>
    ''' This delegates to _Tender and touches neither _Data nor _Response.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(445)> Function VerifyCreditCard(ByVal CardNumber As String) As Boolean
        VerifyCreditCard = _Tender.VerifyCreditCard(CardNumber)
    End Function
    ''' <summary>
    ''' The card type comes from _Tender.Type for the number given. The Card property is not
    ''' consulted.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(446)> Function GetCreditCardType(ByVal CardNumber As String) As String
        GetCreditCardType = _Tender.Type(CardNumber)
    End Function
    ''' <summary>
    ''' This uses Return where the neighbouring functions assign to the function name, and the
    ''' effect is the same.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(447)> Function GetIssuer(ByVal strCardNumber As String) As String
        Return _Tender.GetIssuer(strCardNumber)
    End Function
    <System.Runtime.InteropServices.DispId(448)> Function Process() As Boolean
        ' This sends _Data.TrimXML(RawXML) down the same path as Process(XMLStream), so the
        ' running flag, validation and final clear there all apply.
        Return Process(_Data.TrimXML(RawXML))
    End Function
    <System.Runtime.InteropServices.DispId(449)> Function Process(ByVal XMLStream As String) As Boolean
        ' Marks a transaction as running. CancelTransaction clears this flag, and both exits below
        ' clear it again.
        _running = True
        Dim myStr As String = ""
        ' Validation below runs before any cleaning or parsing, so it checks the properties as the
        ' caller set them, not values parsed from XMLStream.
        Log(Severity.L_INFO, "Going Process XML")
        'Check each property for exceeded max lengths and such and store problems in ProblemsArray
        Utilities.ListFromString(ValidateProperties(), "|", ProblemFields)
        ' Field problems are only logged here. Processing goes on with the data exactly as it was
        ' set.
        If ProblemFields.Count() > 0 Then
            Log(Severity.L_ERROR, "Field validation problems with data: " & ProblemFields.ToString())
        End If

        ' Everything above this line is outside the Try. An exception from ValidateProperties or
        ' ListFromString reaches the caller without the Catch, without resetting _running and
        ' without the Finally clear.
        Log(Severity.L_INFO, "Attempted to load Swipe")
        Try
            ' The cleaned text, not the caller's original string, is what gets stored in RawXML
            ' and parsed.
            XMLStream = Utilities.CleanXML(XMLStream) 'Friend Function that does all the XML cleanup.
            Log(Severity.L_INFO, "cleaned XML")
            _Data.RawXML = XMLStream 'We really want to save exactly what we got.

            Log(Severity.L_DEBUG, "Passing the XML to GotSwipe")
            Log(Severity.L_INFO, "Started to Parse data")
            ' _TargetLink.Process takes no arguments, so parsing into _Data has to finish before
            ' the link is called.
            Call _Data.GotSwipe(XMLStream)

            Log(Severity.L_INFO, "Process ")
            Log(Severity.L_INFO, "Action is " & _Data.Action.ToString())
            ' Without an ILink target only ErrorDescription is set, and Return True still follows.
            ' So True means the XML was cleaned and parsed, not that a request reached the link.
            If TypeOf _TargetLink Is ILink Then
                _TargetLink.Process()
            Else
                Log("LOCK NOT INITIALIZED", 0)
                _ErrorDescription = "LOCK NOT INITIALIZED"
            End If
            Log(Severity.L_INFO, "Finished Process ")
            ' Once the flag is cleared here, a CancelTransaction call without a link returns
            ' False.
            _running = False
            Return True
        Catch e As Exception
            ' An exception that does not come with a shutdown status leaves the Try without a
            ' Return. The function then ends with its default value, False, after the two log
            ' lines below the Try.
            Log(Severity.L_INFO, "General Exception in Process(XMLStream) caught for : XMLStream")
            'just in case, reset. who knows what state we left it in on error
            _running = False
            Log("General Exception in Process(XMLStream) caught. " & e.ToString(), 0)
            'Getting to here does not mean the cancel button was pressed. There was an undefined error.
            _ErrorDescription = "General Exception in Process(XMLStream) caught. " & e.ToString()
            'When the VB hit's the point of confusion on the Swipe Reader, we get a shutdown message.
            If _Data IsNot Nothing Then
                ' On a shutdown status the calling thread waits one second before asking the link
                ' to shut down, and the call returns False. Without an ILink target the wait still
                ' happens, but nothing is shut down.
                If _Data._Status = _Status.Shutdown Then
                    Log(Severity.L_DEBUG, "shutdown 1s")
                    Thread.Sleep(1000)
                    Log(Severity.L_DEBUG, "shutdown 2s")
                    If TypeOf _TargetLink Is ILink Then
                        ' This calls the link's parameterless ShutDown, not this class's Shutdown,
                        ' so ProblemFields is not set to Nothing on this path.
                        _TargetLink.ShutDown()
                    End If
                    Return False
                End If
            End If
        Finally
            ' Runs on every exit from the Try, after Return True and Return False alike. Whatever
            ' ClearProps(False) resets is therefore already reset when the caller gets the result.
            ' ClearProps() passes True, so this is the wider form of the clear.
            _Data.ClearProps(False)
        End Try

        ' A successful call returns inside the Try and never reaches these lines. The shutdown
        ' path also returns False before them.
        Log(Severity.L_INFO, "Saving Params to file")
        Log(Severity.L_INFO, "Finished Process(vbCrLf)(XMLStream)")
    End Function

    <System.Runtime.InteropServices.DispId(450)> Function ProcessConnectRequest(ByVal request As String) As Boolean
        ' Same as Process(request), including its return value.
        Return (Process(request))
    End Function

    ''' <summary>
    ''' The result stays False. The capacity of 1024 is only a starting size, and StringBuilder
    ''' grows as needed.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(451)> Function InitalizePinPad() As Boolean
        Dim Req As StringBuilder
        InitalizePinPad = False
        Req = New StringBuilder(1024)
        ' The current DisplayString is sent through NVP before the XML is built.
        NVP("DisplayString", _Data.DisplayString)
        ' The builder is local and is dropped when the method returns, so whatever _TSBuildXML
        ' appends is not handed back to the caller.
        If Req IsNot Nothing Then _TSBuildXML(Req)
    End Function

    ''' <summary>
    ''' RequestCardSwipe, RequestManualCardEntry, PromptForCustomerSignature and KeyLoadRequest have
    ''' no Return statement, so each returns False. Their effect is only the FormChange event.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(452)> Function RequestCardSwipe() As Boolean
        ' SWIPE is requested without reading SwipeTimeout or any prompt flag.
        Log(Severity.L_INFO, "Requesting CardSwipe")
        RaiseEvent FormChange("SWIPE", "")
    End Function
    <System.Runtime.InteropServices.DispId(453)> Function RequestManualCardEntry() As Boolean
        'This will allow the manual entry screen to come up.
        Log(Severity.L_INFO, "Requesting Manual Card Entry")
        RaiseEvent FormChange("MANUALENTERY", "")
    End Function
    <System.Runtime.InteropServices.DispId(454)> Function PromptForCustomerSignature() As Boolean
        Log(Severity.L_INFO, "Prompting For Customer Signature")
        RaiseEvent FormChange("SIG", "")
    End Function
    <System.Runtime.InteropServices.DispId(455)> Function KeyLoadRequest() As Boolean
        ' KeyLoadRequest writes no log line, unlike the other request methods.
        RaiseEvent FormChange("KEYLOAD", "")
    End Function

    <System.Runtime.InteropServices.DispId(456)> Sub Shutdown()
        ' The parameterless form shuts down synchronously with a zero wait.
        Shutdown(False, 0)
    End Sub

    ''' <summary>
    ''' async and waitInSeconds pass straight to the link. Without an ILink target only a log line
    ''' is written.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(457)> Sub Shutdown(ByVal async As Boolean, ByVal waitInSeconds As Integer)
        Log("Going to Shutdown Now...", 0)
        Log("Clearing out ProblemFields", 3)
        ' Drops the list of field problems left by the last Process call.
        ProblemFields = Nothing
        If TypeOf _TargetLink Is ILink Then
            _TargetLink.ShutDown(async, waitInSeconds)
        Else
            Log("Shutdown called but TargetLink is nothing")
        End If
    End Sub

#End Region
#End Region

#Region "Swipe Logic"

    ''' <summary>
    ''' GetParseData does not call ValidateTrackII. The trimmed track goes straight to ParseMagData.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(458)> Sub GetParseData(ByVal trackdata As String)
        ' ClearProps() clears with respOnly True. After that, card presence and entry mode are
        ' fixed to swiped before the track is parsed.
        ClearProps()
        ' These three assignments come after ClearProps, so the clear cannot reset them.
        _Data.CardPresent = CardPresence.CardPresent
        _Data.POSEntryMode = PosEntryModeEnum.SwipedEntry
        _Data.POSCapability = POSCapabilityEnum.SwipedEntry
        ' trackdata must not be Nothing. Only the text before the first "|" is kept: "ABC|DEF"
        ' becomes "ABC", and a leading "|" leaves an empty string for ParseMagData.
        If trackdata.Contains("|") Then
            trackdata = trackdata.Substring(0, trackdata.IndexOf("|")) ' take out the edit characters. (yeah, yeah, this belongs in validate track 2, I know.)
        End If
        _Data.ParseMagData(trackdata)
    End Sub

    ''' <summary>
    ''' Validate Track 2 numeric and length
    ''' </summary>
    ''' <returns>bool based on validation</returns>
    <System.Runtime.InteropServices.DispId(459)> Function ValidateTrackII() As Boolean
        ' This checks _Data.Track2. An unset or empty value returns False.
        Return (ValidateTrackII(_Data.Track2))
    End Function

    ''' <summary>
    ''' ValidateTrackII
    ''' Validate Track 2 numeric and length
    ''' </summary>
    ''' <param name="trackII">The track ii.</param>
    <System.Runtime.InteropServices.DispId(460)> Function ValidateTrackII(ByVal trackII As String) As Boolean
        ' Nothing or an empty string returns False without touching CanForce.
        If String.IsNullOrEmpty(trackII) Then
            Return False
        End If
        ' A string of exactly 17 characters always fails, whatever it contains. For example, a
        ' 16-digit string passes, a 17-digit string fails, and 40 or more characters fail.
        ValidateTrackII = trackII.Length <> 17
        ' Together with the empty check above, the two length tests accept lengths 1 to 16 and 18
        ' to 39.
        ValidateTrackII = ValidateTrackII AndAlso trackII.Length < 40
        ' IsNumeric uses VB numeric parsing, so a track holding letters or the "=" separator
        ' fails. A value with a sign, a decimal point or surrounding spaces can pass.
        ValidateTrackII = ValidateTrackII AndAlso IsNumeric(trackII)

        ' Only a passing track sets CanForce to criNo. A failed check leaves CanForce as it was.
        If ValidateTrackII Then
            ' criNo is assigned as it stands. This method never sets CanForce to any other value.
            _Data.CanForce = criNo
        End If
        Return ValidateTrackII
    End Function
    ''' <summary>
    ''' For example, SetOtherNVP("abc", "1") would set a public field declared as Abc or ABC on
    ''' _Data to "1", and would do nothing when no such field exists.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(461)> Public Sub SetOtherNVP(ByVal XMLTag As String, ByVal Value As String)
        ' Only public instance fields of _Data match, and names are compared without regard to
        ' case. Properties are not searched, and an unknown tag is ignored silently.
        Dim field = _Data.GetType().GetField(XMLTag, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        ' SetValue throws ArgumentException when the field's type cannot take a String.
        If field IsNot Nothing Then field.SetValue(_Data, Value)
    End Sub

#End Region
#Region "Lightweight Merchant XAC"
#Region "Methods"
    <System.Runtime.InteropServices.DispId(462)> Public Function SendMxCommand(ByVal Command As String, ByVal ResponseExpected As Boolean, ByVal WaitForFormEvent As Boolean, Optional ByVal FormEventTimeout As String = "60") As String

    End Function
    <System.Runtime.InteropServices.DispId(463)> Public Function RetrieveMultiMXResponse() As Byte()
    End Function
    <System.Runtime.InteropServices.DispId(464)> Public Function GetUSBDeviceList() As Array
    End Function
    <System.Runtime.InteropServices.DispId(465)> Public Function GetUSBDeviceListAsString() As String
    End Function
    <System.Runtime.InteropServices.DispId(466)> Public Property USBDeviceIndex() As Integer
        Get
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(467)> Public Property UseUSBCardReader() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    <System.Runtime.InteropServices.DispId(468)> Public Function GetTAPIDeviceList() As Array
    End Function
    <System.Runtime.InteropServices.DispId(469)> Public Function GetTAPIDeviceListAsString() As String
    End Function
    <System.Runtime.InteropServices.DispId(470)> Public Sub CloseMXIPConnection()
    End Sub
#End Region
#End Region

End Class

End Namespace
