' Models one request and reply exchange as string fields. The caller fills the writable
' properties, may queue extra elements with SetOtherNVP, and calls BuildRitaXML, which writes
' every non-empty field as a child of one TRANSACTION element and picks FUNCTION_TYPE from Action.
' The reply text goes to ParseRitaXML, which checks Action and Modifier again: SETTLE replies go
' to ParseSettleResults and DCC_UPDATE inquiries to ParseDCCInquiryResults, which pack their
' results into single strings framed by ASCII control characters, while any other reply fills the
' read-only Resp properties element by element. The parsers overwrite only fields whose elements
' appear, so Clear(True) before each parse and Clear() before each new request stop earlier values
' from carrying over. Failures are caught, logged and reported through Globals.g_ErrorCode and
' g_ErrorDesc rather than thrown.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml
Imports System.Text

'*******************************************************************************
' FILE: RitaAPI.vb
'*******************************************************************************

Namespace SIM
''' <summary>
''' An instance keeps its request fields across BuildRitaXML calls until Clear() resets them.
''' BuildRitaXML itself rewrites m_ClientID for some token actions and empties m_PresentFlag for
''' batch actions, and these changes stay in the fields. Reusing an instance without Clear()
''' therefore sends them on the next request as well.
''' </summary>
Class RitaAPI

    ''' <summary>
    ''' Written as COMMAND and compared with fixed action names in BuildRitaXML to choose
    ''' FUNCTION_TYPE. ParseRitaXML reads it again to send a SETTLE reply to the settle parser, so
    ''' it must still hold the request's action when the reply is parsed. Clear(True) leaves it
    ''' alone; Clear() empties it, and a SETTLE reply parsed after that goes through the general
    ''' parser instead.
    ''' </summary>
    Private m_Action As String
    ''' <summary>
    ''' Most request strings without an initial value start as Nothing. VB string comparison treats
    ''' Nothing as equal to String.Empty, so an unset field fails every "&lt;&gt; String.Empty" test
    ''' in BuildRitaXML and is left out, the same as one set to "".
    ''' </summary>
    Private m_UserID As String
    Private m_UserPW As String
    ''' <summary>
    ''' Sent as CLIENT_ID when non-empty. BuildRitaXML replaces it with "x" for TKREG and TKEXP, and
    ''' for TKENQ, TKREGENQ and LPTKSEARCH when both the master key and the master reseller ID are
    ''' set. The replacement stays in this field, so the ClientID property reads back "x" until the
    ''' caller sets it again or Clear() runs.
    ''' </summary>
    Private m_ClientID As String
    Private m_MerchantKey As String

    ''' <summary>
    ''' OFFLINE_MANAGER_ID and OFFLINE_MANAGER_PWD come from these two. They start as String.Empty
    ''' rather than Nothing, which makes no difference to the emptiness tests.
    ''' </summary>
    Private m_OfflineManagerID As String = String.Empty
    Private m_OfflineManagerPW As String = String.Empty

    Private m_Card As String
    ''' <summary>
    ''' Read as at least four characters, month first and year second. For example, "0926" is sent
    ''' as EXP_MONTH "09" and EXP_YEAR "26". Characters after the fourth are ignored. A non-empty
    ''' value shorter than four characters makes Substring throw, which BuildRitaXML catches, so it
    ''' returns "0".
    ''' </summary>
    Private m_ExpDate As String
    Private m_Amount As String
    ''' <summary>
    ''' One value feeds two elements: BuildRitaXML writes it as INVOICE and then again as
    ''' TICKET_NUM. The reply's INVOICE or DUP_INVOICE goes to m_RespTicket, not back into this
    ''' field.
    ''' </summary>
    Private m_Ticket As String
    Private m_TroutD As String
    Private m_Member As String
    Private m_Track As String
    Private m_IDT_TD As String
    Private m_PinBlock As String
    Private m_KSN As String
    Private m_Cashback As String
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
    ''' <summary>
    ''' Written as CUSTOMER_STREET. m_CustomerStreet writes an element with the same name further
    ''' down. When both are set, the request holds two CUSTOMER_STREET elements, this field's value
    ''' first.
    ''' </summary>
    Private m_Street As String
    Private m_TaxAmt As String
    Private m_Zip As String
    Private m_CustomerIP As String
    Private m_CustomerPhone As String
    Private m_IssueNumber As String
    Private m_StartDate As String
    Private m_PurchaseID As String
    Private m_CashierNum As String
    Private m_ForceFlag As String
    ''' <summary>
    ''' Sent as PRESENT_FLAG through the CardPresent property. For SETTLE, LOCAL_SETTLE and INQUIRY,
    ''' BuildRitaXML empties the field before the common elements are written, so those requests
    ''' never carry it.
    ''' </summary>
    Private m_PresentFlag As String
    Private m_EstimatedGratuity As String
    Private m_Quasicash As String
    Private m_BusinessDate As String
    Private m_CardIDCode As String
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
    ''' <summary>
    ''' Written as PT_TRN_TYPE. m_PhoneNumberType writes an element with the same name later in the
    ''' request, so setting both produces two PT_TRN_TYPE elements, this one first.
    ''' </summary>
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
    Private m_RBCustomerID As String = String.Empty
    Private m_RBContractID As String = String.Empty
    Private m_RBAccount As String = String.Empty
    Private m_RBEmail As String = String.Empty
    Private m_OrigPurchData As String = String.Empty
    Private m_CTroutD As String = String.Empty
    Private m_EmpNum As String
    Private m_TranSeqFlag As String
    Private m_TotalNumberCards As String
    Private m_GiftSeqNum As String
    Private m_GiftTranID As String
    Private m_CDD As String
    Private m_GiftSecurityCode As String
    Private m_LaneNum As String
    Private m_ClerkNum As String
    Private m_TransactionCode As String
    Private m_OrigSeqNum As String
    Private m_TotalNumCards As String
    ''' <summary>
    ''' Held as Object while the ServerID property takes and returns String. The property converts
    ''' on each get and set, and Clear() stores String.Empty here.
    ''' </summary>
    Private m_ServerID As Object
    Private m_RefTroutD As String
    ''' <summary>
    ''' Sent as PARTIAL_REDEMPTION_FLAG. Clear resets this field in its response section, so it is
    ''' the one request field that Clear(True) also empties.
    ''' </summary>
    Private m_PartialRedemptionFlag As String = String.Empty
    Private m_EchoBack As String = String.Empty
    Private m_LocalLockID As String = String.Empty
    Private m_Escheatable As String = String.Empty
    Private m_TargetEMBNum As String = String.Empty
    Private m_ProductCode5 As String = String.Empty
    Private m_ProductCode4 As String = String.Empty
    Private m_ProductCode3 As String = String.Empty
    Private m_ProductCode2 As String = String.Empty
    Private m_ProductCode1 As String = String.Empty
    Private m_User1 As String = String.Empty
    Private m_User2 As String = String.Empty
    Private m_CardCost As String = String.Empty
    Private m_ClerkID As String = String.Empty
    Private m_VSPTrans As String = String.Empty
    Private m_BillPay As String = String.Empty
    Private m_EBTType As String
    Private m_EBTVoucherNum As String

    ''' <summary>
    ''' The five amounts are sent as AMOUNT_HEALTHCARE, AMOUNT_PRESCRIPTION, AMOUNT_VISION,
    ''' AMOUNT_CLINIC and AMOUNT_DENTAL. All of them depend on m_Amount_Healthcare, as the gate in
    ''' BuildRitaXML shows.
    ''' </summary>
    Private m_Amount_Clinic As String = String.Empty
    Private m_Amount_Dental As String = String.Empty
    Private m_Amount_Healthcare As String = String.Empty
    Private m_Amount_Prescription As String = String.Empty
    Private m_Amount_Vision As String = String.Empty

    Private m_FirstName As String = String.Empty
    Private m_LastName As String = String.Empty
    Private m_Payee As String = String.Empty

    Private m_CustomerAddress As String = String.Empty
    Private m_CustomerAddress2 As String = String.Empty

    Private m_CustomerAcctType As String = String.Empty

    Private m_ACHType As String = String.Empty

    Private m_CustomerStreet As String = String.Empty
    Private m_CustomerStreet2 As String = String.Empty
    Private m_Suffix As String = String.Empty

    Private m_PhoneNumberType As String = String.Empty

    Private m_CustomerIDType As String = String.Empty
    Private m_CustomerIDNum As String = String.Empty
    Private m_CustomerIDDay As String = String.Empty
    Private m_CustomerIDMonth As String = String.Empty
    Private m_CustomerIDYear As String = String.Empty

    Private m_CheckNum As String = String.Empty

    Private m_ABANUm As String = String.Empty

    Private m_SaleType As String = String.Empty

    Private m_OtherName As String = String.Empty

    Private m_CustomerCountry As String = String.Empty

    Private m_Surcharge As String
    Private m_KeyPointer As String
    Private m_DebitType As String
    Private m_MACBlock As String
    Private m_MimeType As String
    Private m_SignatureData As String


    ''' <summary>
    ''' SerialNum goes out as SERIAL_NUM and DeviceType as DEVTYPE. DeviceKey is written as
    ''' DEVICEKEY in the common block and again by the SETUP_REQUEST_V2 branch. Clear() does not
    ''' reset m_DeviceKey, so a key stays in place across requests on the same instance.
    ''' </summary>
    Private m_SerialNum As String
    Private m_DeviceType As String
    Private m_DeviceKey As String

    ''' <summary>
    ''' Parallel lists of extra element names and values. Index i of one list pairs with index i of
    ''' the other. SetOtherNVP appends to both, BuildRitaXML writes them after every fixed element
    ''' and then empties both, and Clear() empties them too.
    ''' </summary>
    Private m_XMLTag As New ArrayList
    Private m_Value As New ArrayList

    Private m_DCCIndicator As String = String.Empty
    Private m_DCCCustomerCurrency As String = String.Empty
    Private m_DCCExponent As String = String.Empty
    Private m_DCCRate As String = String.Empty
    Private m_DCCCustomerAmount As String = String.Empty

    ''' <summary>
    ''' Sent as MODIFIER. ParseRitaXML also checks it: "DCC_UPDATE" together with Action "INQUIRY"
    ''' sends the reply to ParseDCCInquiryResults. Like Action, it has to survive until the reply is
    ''' parsed.
    ''' </summary>
    Private m_Modifier As String = String.Empty
    ''' <summary>
    ''' Count of queued extra pairs and the bound of BuildRitaXML's loop over them. SetOtherNVP
    ''' raises it by one for each pair it adds to both lists, so it keeps pace with both list
    ''' counts; BuildRitaXML and Clear() set it back to zero.
    ''' </summary>
    Private i_OtherNVPIndex As Integer = 0
    ''' <summary>
    ''' When True, BuildRitaXML appends dot sentinel lines to the request and each parser strips
    ''' trailing dots and line breaks before reading. Neither form of Clear resets it, so it acts as
    ''' a setting for the whole instance.
    ''' </summary>
    Private b_UseTIMPassthrough As Boolean

    ''' <summary>
    ''' Response fields are written only by the three parsers and emptied by Clear, including
    ''' Clear(True). A parse overwrites a field only when its element arrives, so a reply that omits
    ''' an element leaves the previous reply's value in place unless Clear(True) ran in between.
    ''' </summary>
    Private m_RespTroutD As String
    Private m_RespCTroutD As String
    Private m_RespResult As String
    Private m_RespAuth As String
    Private m_RespReference As String
    Private m_RespTicket As String
    Private m_RespInterSeqNum As String
    Private m_RespText As String
    Private m_RespResultCode As String
    Private m_RespTermStatus As String
    Private m_RespTransSeqNum As String
    Private m_RespNetID As String
    Private m_RespTraceCode As String
    Private m_RespAVSCode As String
    Private m_RespTBatch As String
    Private m_RespTraceNum As String
    Private m_RespProcessorResponseCode As String
    Private m_RespCommercialType As String
    Private m_RespCVV2 As String
    ''' <summary>
    ''' Written as PAYMENT_TYPE only in the batch branch, the TKENQ and TKREGENQ branch and the
    ''' default branch of BuildRitaXML. Neither form of Clear resets it, so a value set for one
    ''' request is sent again on later requests that reach those branches.
    ''' </summary>
    Private m_CommandType As String
    Private m_RespBatchTraceID As String
    Private m_RespPaymentMedia As String
    Private m_RespBatchNum As String
    Private m_RespBatchBalance As String
    Private m_RespBatchCount As String
    Private m_RespBatchSeqNum As String
    Private m_RespBatchTransSeqFirst As String
    Private m_RespBatchTransSeqLast As String
    Private m_RespErrorSeqNum As String
    Private m_RespPyRespCode As String
    Private m_RespAvailBalance As String
    Private m_RespApprovedAmount As String
    Private m_RespDiffDueAmount As String
    Private m_RespOrigTransAmount As String
    Private m_RespAuthrespCode As String
    Private m_RespLCLTransDate As String
    Private m_RespLCLTransTime As String
    Private m_RespTransDate As String
    Private m_RespTransTime As String
    Private m_RespAcctCurrencyCode As String
    Private m_RespAcctNum As String
    Private m_RespTransAmount As String
    Private m_RespTraceAuditNum As String
    Private m_RespCardBal As String
    Private m_RespInvNum As String
    Private m_RespStoreDivNum As String
    Private m_RespTransCurrencyCode As String
    Private m_RespRemainingBalance As String
    Private m_RespTransConversionRate As String
    Private m_RespSVSMerchNum As String
    Private m_RespProcessingCode As String
    Private m_RespTransactionCode As String
    Private m_RespAmountBalance As String
    Private m_RespCashBenefitsAvailBalance As String
    Private m_RespFoodStampAvailBalance As String
    Private m_RespAuthAmount As String
    Private m_RespEchoDeclineCode As String
    Private m_RespMACData As String
    Private m_RespTPK As String
    Private m_RespMACBlock As String
    Private m_RespKeyPointer As String
    Private m_RespTAK As String
    Private m_RespForceKeyLoad As String
    Private m_RespDCCMerchantCurrency As String = String.Empty
    Private m_RespDCCCustomerCurrency As String = String.Empty
    Private m_RespDCCExponent As String = String.Empty
    Private m_RespDCCRate As String = String.Empty
    Private m_RespDCCCustomerAmount As String = String.Empty
    ''' <summary>
    ''' Filled only by ParseDCCInquiryResults, as one framed string that holds every
    ''' DCC_UPDATE_ELEMENT of the reply.
    ''' </summary>
    Private m_RespDCCUpdateDetail As String = String.Empty
    Private m_RespRewardReceiptText As String = String.Empty
    Private m_RespRewardID As String = String.Empty
    Private m_RespRewardAmount As String = String.Empty
    ''' <summary>
    ''' Filled only by ParseSettleResults. It is the only place a SETTLE reply's batch and credit
    ''' data ends up, because that parser does not set the single-value batch properties.
    ''' </summary>
    Private m_RespSettlementDetail As String
    Private m_RespDeviceKey As String = String.Empty
    Private m_RespClientID As String = String.Empty
    Private m_RespStatus As String = String.Empty
    Private m_RespTerminalName As String = String.Empty

    Private m_LP_BusinessDate As String = String.Empty
    Private m_LP_MasterKey As String = String.Empty
    Private m_LP_MasterResellerID As String = String.Empty
    Private m_LP_TokenGroupID As String = String.Empty
    Private m_LP_CODT As String = String.Empty
    Private m_LP_MaxRec As String = String.Empty
    ''' <summary>
    ''' These six fields feed only BuildSearchFields, so they are sent only when Action is
    ''' LPTKSEARCH. They appear as children of a SEARCHFIELDS element, never at the top level of
    ''' TRANSACTION.
    ''' </summary>
    Private m_LP_SF_DateType As String = String.Empty
    Private m_LP_SF_ClientID As String = String.Empty
    Private m_LP_SF_Reseller As String = String.Empty
    Private m_LP_SF_FromDate As String = String.Empty
    Private m_LP_SF_ThruDate As String = String.Empty
    Private m_LP_SF_MinTKCount As String = String.Empty
    Private m_StoreID As String = String.Empty
    Private m_Resp_StoreID As String = String.Empty
    Private m_Offline As String = String.Empty

    Private m_LOY_TokenID As String = String.Empty
    Private m_Resp_LOY_TokenID As String = String.Empty

    Private m_Resp_LP_Token As String = String.Empty
    Private m_Resp_LP_VSP_TRXID As String = String.Empty
    Private m_Resp_LP_VSP_CODE As String = String.Empty
    Private m_Resp_LP_VSP_RESULTDESC As String = String.Empty
    Private m_Resp_Resync_Key As String = String.Empty
    ''' <summary>
    ''' ParseRitaXML sets this to False before it dispatches and to True on a DUP_TROUTD element.
    ''' Settle and DCC replies therefore always leave it False.
    ''' </summary>
    Private m_Resp_IsDuplicate As Boolean = False
    Private m_Resp_PreviousBalance As String = String.Empty
    Private m_Resp_LocalLockAmount As String = String.Empty
    Private m_PartialAuth As String = String.Empty

    ''' <summary>
    ''' Changing Action after BuildRitaXML but before ParseRitaXML changes which parser reads the
    ''' reply, because dispatch uses the current value and not the one that was sent.
    ''' </summary>
    Public Property Action() As String
        Get
            Return m_Action
        End Get
        Set(ByVal Value As String)
            m_Action = Value
        End Set
    End Property

    ''' <summary>
    ''' USER_ID and USER_PW, written right after COMMAND. They are passed on unchanged; nothing here
    ''' checks their length or format.
    ''' </summary>
    Public Property UserID() As String
        Get
            Return m_UserID
        End Get
        Set(ByVal Value As String)
            m_UserID = Value
        End Set
    End Property

    Public Property UserPW() As String
        Get
            Return m_UserPW
        End Get
        Set(ByVal Value As String)
            m_UserPW = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as MERCHANTKEY, after the two transaction references TROUTD and CTROUTD.
    ''' </summary>
    Public Property MerchantKey() As String
        Get
            Return m_MerchantKey
        End Get
        Set(ByVal Value As String)
            m_MerchantKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CLERK_ID. This is separate from ClerkNum, which goes out as CLERK_NUMBER; both can
    ''' appear in the same request.
    ''' </summary>
    Public Property ClerkID() As String
        Get
            Return m_ClerkID
        End Get
        Set(ByVal Value As String)
            m_ClerkID = Value
        End Set
    End Property

    ''' <summary>
    ''' VSPTrans is sent as VSP_BP and Billpay as BILLPAY, next to each other near the end of the
    ''' fixed elements.
    ''' </summary>
    Public Property VSPTrans() As String
        Get
            Return m_VSPTrans
        End Get
        Set(ByVal Value As String)
            m_VSPTrans = Value
        End Set
    End Property

    Public Property Billpay() As String
        Get
            Return m_BillPay
        End Get
        Set(ByVal Value As String)
            m_BillPay = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CARD_COST, after USER_1 and USER_2.
    ''' </summary>
    Public Property CardCost() As String
        Get
            Return m_CardCost
        End Get
        Set(ByVal Value As String)
            m_CardCost = Value
        End Set
    End Property

    ''' <summary>
    ''' User1 and User2 go out as USER_1 and then USER_2, whatever order the caller sets them in.
    ''' </summary>
    Public Property User2() As String
        Get
            Return m_User2
        End Get
        Set(ByVal Value As String)
            m_User2 = Value
        End Set
    End Property

    Public Property User1() As String
        Get
            Return m_User1
        End Get
        Set(ByVal Value As String)
            m_User1 = Value
        End Set
    End Property

    ''' <summary>
    ''' ProductCode1 to ProductCode5 become elements named PRODUCT_DATA:n:PRODUCT_CODE, with n being
    ''' the property's digit. They are written from 5 down to 1, and only the non-empty ones are
    ''' sent.
    ''' </summary>
    Public Property ProductCode1() As String
        Get
            Return m_ProductCode1
        End Get
        Set(ByVal Value As String)
            m_ProductCode1 = Value
        End Set
    End Property

    Public Property ProductCode2() As String
        Get
            Return m_ProductCode2
        End Get
        Set(ByVal Value As String)
            m_ProductCode2 = Value
        End Set
    End Property

    Public Property ProductCode3() As String
        Get
            Return m_ProductCode3
        End Get
        Set(ByVal Value As String)
            m_ProductCode3 = Value
        End Set
    End Property

    Public Property ProductCode4() As String
        Get
            Return m_ProductCode4
        End Get
        Set(ByVal Value As String)
            m_ProductCode4 = Value
        End Set
    End Property

    Public Property ProductCode5() As String
        Get
            Return m_ProductCode5
        End Get
        Set(ByVal Value As String)
            m_ProductCode5 = Value
        End Set
    End Property

    ''' <summary>
    ''' TargetEMBNum, Escheatable, LocalLockID and EchoBack go out as TARGET_EMB_NUM, ESCHEATABLE,
    ''' LOCAL_LOCK_ID and ECHO_BACK. They all start as String.Empty and Clear() resets them.
    ''' </summary>
    Public Property TargetEMBNum() As String
        Get
            Return m_TargetEMBNum
        End Get
        Set(ByVal Value As String)
            m_TargetEMBNum = Value
        End Set
    End Property

    Public Property Escheatable() As String
        Get
            Return m_Escheatable
        End Get
        Set(ByVal Value As String)
            m_Escheatable = Value
        End Set
    End Property

    ''' <summary>
    ''' The reply's LOCAL_LOCK_AMOUNT is read back through LocalLockAmount; this property only holds
    ''' the outgoing LOCAL_LOCK_ID.
    ''' </summary>
    Public Property LocalLockID() As String
        Get
            Return m_LocalLockID
        End Get
        Set(ByVal Value As String)
            m_LocalLockID = Value
        End Set
    End Property

    Public Property EchoBack() As String
        Get
            Return m_EchoBack
        End Get
        Set(ByVal Value As String)
            m_EchoBack = Value
        End Set
    End Property

    Public Property ClientID() As String
        Get
            Return m_ClientID
        End Get
        Set(ByVal Value As String)
            m_ClientID = Value
        End Set
    End Property

    Public Property OfflineManagerID() As String
        Get
            Return m_OfflineManagerID
        End Get
        Set(ByVal Value As String)
            m_OfflineManagerID = Value
        End Set
    End Property

    Public Property OfflineManagerPW() As String
        Get
            Return m_OfflineManagerPW
        End Get
        Set(ByVal Value As String)
            m_OfflineManagerPW = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TRACK_DATA exactly as given. IDT_TD goes out under its own name right after it.
    ''' </summary>
    Public Property Track() As String
        Get
            Return m_Track
        End Get
        Set(ByVal Value As String)
            m_Track = Value
        End Set
    End Property

    Public Property IDT_TD() As String
        Get
            Return m_IDT_TD
        End Get
        Set(ByVal Value As String)
            m_IDT_TD = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as ACCT_NUM. The reply's ACCT_NUM or DUP_ACCT_NUM fills RespAcctNum and leaves this
    ''' value unchanged.
    ''' </summary>
    Public Property Card() As String
        Get
            Return m_Card
        End Get
        Set(ByVal Value As String)
            m_Card = Value
        End Set
    End Property

    Public Property ExpDate() As String
        Get
            Return m_ExpDate
        End Get
        Set(ByVal Value As String)
            m_ExpDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TRANS_AMOUNT with no parsing or formatting, so the caller supplies the exact text
    ''' the receiver expects. The reply's TRANS_AMOUNT lands in RespTransAmount.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return m_Amount
        End Get
        Set(ByVal Value As String)
            m_Amount = Value
        End Set
    End Property

    Public Property Ticket() As String
        Get
            Return m_Ticket
        End Get
        Set(ByVal Value As String)
            m_Ticket = Value
        End Set
    End Property

    ''' <summary>
    ''' TroutD goes out as TROUTD and CTroutD as CTROUTD. The reply's TROUTD, DUP_TROUTD and CTROUTD
    ''' fill RespTroutD and RespCTroutD instead.
    ''' </summary>
    Public Property TroutD() As String
        Get
            Return m_TroutD
        End Get
        Set(ByVal Value As String)
            m_TroutD = Value
        End Set
    End Property

    Public Property CTroutD() As String
        Get
            Return m_CTroutD
        End Get
        Set(ByVal Value As String)
            m_CTroutD = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CARDHOLDER, between TRANS_AMOUNT and INVOICE.
    ''' </summary>
    Public Property Member() As String
        Get
            Return m_Member
        End Get
        Set(ByVal Value As String)
            m_Member = Value
        End Set
    End Property

    ''' <summary>
    ''' PinBlock goes out as PIN_BLOCK and KSN as KEY_SERIAL_NUMBER. The serial number is written
    ''' before the block.
    ''' </summary>
    Public Property PinBlock() As String
        Get
            Return m_PinBlock
        End Get
        Set(ByVal Value As String)
            m_PinBlock = Value
        End Set
    End Property

    Public Property KSN() As String
        Get
            Return m_KSN
        End Get
        Set(ByVal Value As String)
            m_KSN = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CASHBACK_AMNT, as the first element after EXP_YEAR.
    ''' </summary>
    Public Property Cashback() As String
        Get
            Return m_Cashback
        End Get
        Set(ByVal Value As String)
            m_Cashback = Value
        End Set
    End Property

    ''' <summary>
    ''' The charge description and descriptions 1 to 4 map to AMX_CHARGE_DESCRIPTION and
    ''' AMX_DESCRIPTION_1 to _4. Each is tested on its own, so any subset can be sent.
    ''' </summary>
    Public Property AmxChargeDescription() As String
        Get
            Return m_AmxChargeDescription
        End Get
        Set(ByVal Value As String)
            m_AmxChargeDescription = Value
        End Set
    End Property

    Public Property AmxDescription1() As String
        Get
            Return m_AmxDescription1
        End Get
        Set(ByVal Value As String)
            m_AmxDescription1 = Value
        End Set
    End Property

    Public Property AmxDescription2() As String
        Get
            Return m_AmxDescription2
        End Get
        Set(ByVal Value As String)
            m_AmxDescription2 = Value
        End Set
    End Property

    Public Property AmxDescription3() As String
        Get
            Return m_AmxDescription3
        End Get
        Set(ByVal Value As String)
            m_AmxDescription3 = Value
        End Set
    End Property

    Public Property AmxDescription4() As String
        Get
            Return m_AmxDescription4
        End Get
        Set(ByVal Value As String)
            m_AmxDescription4 = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as AUTH_CODE. The reply's AUTH_CODE or DUP_AUTH_CODE fills RespAuth, not this property.
    ''' </summary>
    Public Property AuthCode() As String
        Get
            Return m_AuthCode
        End Get
        Set(ByVal Value As String)
            m_AuthCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CUSTOMER_CODE.
    ''' </summary>
    Public Property CustCode() As String
        Get
            Return m_CustCode
        End Get
        Set(ByVal Value As String)
            m_CustCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CVV2. The reply's CVV2_CODE element is read into RespCVV2.
    ''' </summary>
    Public Property CVV2() As String
        Get
            Return m_CVV2
        End Get
        Set(ByVal Value As String)
            m_CVV2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as DEST_ZIP_CODE. The customer's own ZIP goes through the Zip property as CUSTOMER_ZIP.
    ''' </summary>
    Public Property DestZipCode() As String
        Get
            Return m_DestZipCode
        End Get
        Set(ByVal Value As String)
            m_DestZipCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TIP_AMOUNT. The estimated tip is a separate property, written as TIP_AMOUNT_EST.
    ''' </summary>
    Public Property GratuityAmount() As String
        Get
            Return m_GratuityAmount
        End Get
        Set(ByVal Value As String)
            m_GratuityAmount = Value
        End Set
    End Property

    Public Property ItemID() As String
        Get
            Return m_ItemID
        End Get
        Set(ByVal Value As String)
            m_ItemID = Value
        End Set
    End Property

    ''' <summary>
    ''' MCSC and MCSN are sent under those same names, one after the other.
    ''' </summary>
    Public Property MCSC() As String
        Get
            Return m_MCSC
        End Get
        Set(ByVal Value As String)
            m_MCSC = Value
        End Set
    End Property

    Public Property MCSN() As String
        Get
            Return m_MCSN
        End Get
        Set(ByVal Value As String)
            m_MCSN = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as MULTI_FLAG.
    ''' </summary>
    Public Property Multi() As String
        Get
            Return m_Multi
        End Get
        Set(ByVal Value As String)
            m_Multi = Value
        End Set
    End Property

    Public Property Street() As String
        Get
            Return m_Street
        End Get
        Set(ByVal Value As String)
            m_Street = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TAX_AMOUNT, between CUSTOMER_STREET and CUSTOMER_ZIP.
    ''' </summary>
    Public Property TaxAmt() As String
        Get
            Return m_TaxAmt
        End Get
        Set(ByVal Value As String)
            m_TaxAmt = Value
        End Set
    End Property

    Public Property Zip() As String
        Get
            Return m_Zip
        End Get
        Set(ByVal Value As String)
            m_Zip = Value
        End Set
    End Property

    ''' <summary>
    ''' After a build for SETTLE, LOCAL_SETTLE or INQUIRY this reads back empty, because that build
    ''' clears the field behind it.
    ''' </summary>
    Public Property CardPresent() As String
        Get
            Return m_PresentFlag
        End Get
        Set(ByVal Value As String)
            m_PresentFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' CustomerIPAddress goes out as CUSTOMER_IP_ADDRESS and CustomerPhone as CUSTOMER_PHONE.
    ''' </summary>
    Public Property CustomerIPAddress() As String
        Get
            Return m_CustomerIP
        End Get
        Set(ByVal Value As String)
            m_CustomerIP = Value
        End Set
    End Property

    Public Property CustomerPhone() As String
        Get
            Return m_CustomerPhone
        End Get
        Set(ByVal Value As String)
            m_CustomerPhone = Value
        End Set
    End Property

    ''' <summary>
    ''' IssueNumber goes out as ISSUENUMBER and StartDate as STARTDATE, both without underscores,
    ''' unlike most tags here.
    ''' </summary>
    Public Property IssueNumber() As String
        Get
            Return m_IssueNumber
        End Get
        Set(ByVal Value As String)
            m_IssueNumber = Value
        End Set
    End Property


    Public Property StartDate() As String
        Get
            Return m_StartDate
        End Get
        Set(ByVal Value As String)
            m_StartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as PURCHASE_ID; CashierNum follows as CASHIER_NUM.
    ''' </summary>
    Public Property PurchaseID() As String
        Get
            Return m_PurchaseID
        End Get
        Set(ByVal Value As String)
            m_PurchaseID = Value
        End Set
    End Property

    Public Property CashierNum() As String
        Get
            Return m_CashierNum
        End Get
        Set(ByVal Value As String)
            m_CashierNum = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as FORCE_FLAG.
    ''' </summary>
    Public Property Force() As String
        Get
            Return m_ForceFlag
        End Get
        Set(ByVal Value As String)
            m_ForceFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TIP_AMOUNT_EST, right after FORCE_FLAG.
    ''' </summary>
    Public Property EstGratuityAmount() As String
        Get
            Return m_EstimatedGratuity
        End Get
        Set(ByVal Value As String)
            m_EstimatedGratuity = Value
        End Set
    End Property

    Public Property Quasicash() As String
        Get
            Return m_Quasicash
        End Get
        Set(ByVal Value As String)
            m_Quasicash = Value
        End Set
    End Property

    ''' <summary>
    ''' BusinessDate goes out as BUSINESS_DATE; LPBusinessDate is a separate field sent as LP_BUS_DT
    ''' near the end of the request.
    ''' </summary>
    Public Property BusinessDate() As String
        Get
            Return m_BusinessDate
        End Get
        Set(ByVal Value As String)
            m_BusinessDate = Value
        End Set
    End Property

    Public Property LPBusinessDate() As String
        Get
            Return m_LP_BusinessDate
        End Get
        Set(ByVal Value As String)
            m_LP_BusinessDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as MKEY. Together with LossPreventionMasterResellerID it decides whether TKENQ,
    ''' TKREGENQ and LPTKSEARCH requests replace the client ID with "x": both must be non-empty.
    ''' </summary>
    Public Property LossPreventionMasterKey() As String
        Get
            Return m_LP_MasterKey
        End Get
        Set(ByVal Value As String)
            m_LP_MasterKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as RESELLERID directly under TRANSACTION. It is a different value from
    ''' LossPreventionSFReseller, which is sent as RESELLERID inside SEARCHFIELDS.
    ''' </summary>
    Public Property LossPreventionMasterResellerID() As String
        Get
            Return m_LP_MasterResellerID
        End Get
        Set(ByVal Value As String)
            m_LP_MasterResellerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TKCODT; LossPreventionMaxRecords follows as MAX_NUM_RECORDS_RETURNED.
    ''' </summary>
    Public Property LossPreventionCutOffDate() As String
        Get
            Return m_LP_CODT
        End Get
        Set(ByVal Value As String)
            m_LP_CODT = Value
        End Set
    End Property

    Public Property LossPreventionMaxRecords() As String
        Get
            Return m_LP_MaxRec
        End Get
        Set(ByVal Value As String)
            m_LP_MaxRec = Value
        End Set
    End Property

    ''' <summary>
    ''' The SF properties map into SEARCHFIELDS as MINTKCOUNT, THRUDATE, FROMDATE, RESELLERID,
    ''' CLIENT_ID and DATETYPE. Their order in the request is fixed by BuildSearchFields, not by the
    ''' order in which they are set.
    ''' </summary>
    Public Property LossPreventionSFMinTKCount() As String
        Get
            Return m_LP_SF_MinTKCount
        End Get
        Set(ByVal Value As String)
            m_LP_SF_MinTKCount = Value
        End Set
    End Property

    Public Property LossPreventionSFThruDate() As String
        Get
            Return m_LP_SF_ThruDate
        End Get
        Set(ByVal Value As String)
            m_LP_SF_ThruDate = Value
        End Set
    End Property

    Public Property LossPreventionSFFromDate() As String
        Get
            Return m_LP_SF_FromDate
        End Get
        Set(ByVal Value As String)
            m_LP_SF_FromDate = Value
        End Set
    End Property

    Public Property LossPreventionSFReseller() As String
        Get
            Return m_LP_SF_Reseller
        End Get
        Set(ByVal Value As String)
            m_LP_SF_Reseller = Value
        End Set
    End Property

    Public Property LossPreventionSFClientID() As String
        Get
            Return m_LP_SF_ClientID
        End Get
        Set(ByVal Value As String)
            m_LP_SF_ClientID = Value
        End Set
    End Property

    Public Property LossPreventionSFDateType() As String
        Get
            Return m_LP_SF_DateType
        End Get
        Set(ByVal Value As String)
            m_LP_SF_DateType = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as GRPAUTHID, after RESELLERID.
    ''' </summary>
    Public Property LossPreventionTokenGroupID() As String
        Get
            Return m_LP_TokenGroupID
        End Get
        Set(ByVal Value As String)
            m_LP_TokenGroupID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as LTY_TOKEN_ID. The reply's element of the same name fills RespLoyaltyTokenID.
    ''' </summary>
    Public Property LoyaltyTokenID() As String
        Get
            Return m_LOY_TokenID
        End Get
        Set(ByVal value As String)
            m_LOY_TokenID = value
        End Set
    End Property

    ''' <summary>
    ''' StoreID goes out as STORE_ID and Offline as OFFLINE; these are the last fixed elements
    ''' before the extra pairs.
    ''' </summary>
    Public Property StoreID() As String
        Get
            Return m_StoreID
        End Get
        Set(ByVal Value As String)
            m_StoreID = Value
        End Set
    End Property

    Public Property Offline() As String
        Get
            Return m_Offline
        End Get
        Set(ByVal Value As String)
            m_Offline = Value
        End Set
    End Property


    'Response Properties Get only

    Public ReadOnly Property PreviousBalance() As String
        Get
            ' Comes from the reply's PREVIOUS_BALANCE element, read only by the general parser.
            Return m_Resp_PreviousBalance
        End Get
    End Property

    ''' <summary>
    ''' Comes from the reply's LOCAL_LOCK_AMOUNT element.
    ''' </summary>
    Public ReadOnly Property LocalLockAmount() As String
        Get
            Return m_Resp_LocalLockAmount
        End Get
    End Property


    ''' <summary>
    ''' LPToken, LPVSPTRXID and LPVSPCode come from the reply's LPTOKEN, VSP_TRXID and VSP_CODE
    ''' elements.
    ''' </summary>
    Public ReadOnly Property LPToken() As String
        Get
            Return m_Resp_LP_Token
        End Get
    End Property
    Public ReadOnly Property LPVSPTRXID() As String
        Get
            Return m_Resp_LP_VSP_TRXID
        End Get
    End Property
    Public ReadOnly Property LPVSPCode() As String
        Get
            Return m_Resp_LP_VSP_CODE
        End Get

    End Property

    ''' <summary>
    ''' Comes from the reply's RESYNC_KEY element.
    ''' </summary>
    Public ReadOnly Property ResyncKey() As String
        Get
            Return m_Resp_Resync_Key
        End Get
    End Property

    Public ReadOnly Property IsDuplicate() As Boolean
        Get
            Return m_Resp_IsDuplicate
        End Get
    End Property

    ''' <summary>
    ''' Comes from the reply's VSP_RESULTDESC element.
    ''' </summary>
    Public ReadOnly Property LPVSPResultDesc() As String
        Get
            Return m_Resp_LP_VSP_RESULTDESC
        End Get
    End Property

    ''' <summary>
    ''' Sent as CARD_ID_CODE.
    ''' </summary>
    Public Property CardIDCode() As String
        Get
            Return m_CardIDCode
        End Get
        Set(ByVal Value As String)
            m_CardIDCode = Value
        End Set
    End Property

    ''' <summary>
    ''' COL1 to COL3 are sent under those same names, in numeric order.
    ''' </summary>
    Public Property COL1() As String
        Get
            Return m_Col1
        End Get
        Set(ByVal Value As String)
            m_Col1 = Value
        End Set
    End Property

    Public Property COL2() As String
        Get
            Return m_Col2
        End Get
        Set(ByVal Value As String)
            m_Col2 = Value
        End Set
    End Property

    Public Property COL3() As String
        Get
            Return m_Col3
        End Get
        Set(ByVal Value As String)
            m_Col3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as BATCH_TRACE_ID. The reply's BATCH_TRACE_ID fills RespBatchTraceID, but only through
    ''' the general parser.
    ''' </summary>
    Public Property BatchTraceID() As String
        Get
            Return m_BatchTraceID
        End Get
        Set(ByVal Value As String)
            m_BatchTraceID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CV_RESP_TYPE.
    ''' </summary>
    Public Property CVV2RespType() As String
        Get
            Return m_CVV2RespType
        End Get
        Set(ByVal Value As String)
            m_CVV2RespType = Value
        End Set
    End Property

    ''' <summary>
    ''' CustomerCity and CustomerState go out as CUSTOMER_CITY and CUSTOMER_STATE.
    ''' </summary>
    Public Property CustomerCity() As String
        Get
            Return m_CustomerCity
        End Get
        Set(ByVal Value As String)
            m_CustomerCity = Value
        End Set
    End Property

    Public Property CustomerState() As String
        Get
            Return m_CustomerState
        End Get
        Set(ByVal Value As String)
            m_CustomerState = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CUSTOMER_LASTNAME after CUSTOMER_FIRSTNAME. The unrelated LastName property sends
    ''' LASTNAME.
    ''' </summary>
    Public Property CustomerLastName() As String
        Get
            Return m_CustomerLastName
        End Get
        Set(ByVal Value As String)
            m_CustomerLastName = Value
        End Set
    End Property

    Public Property CustomerFirstName() As String
        Get
            Return m_CustomerFirstName
        End Get
        Set(ByVal Value As String)
            m_CustomerFirstName = Value
        End Set
    End Property

    ''' <summary>
    ''' StatementDescription, StatementInfo and StatmentName map to STMT_DESC, STMT_INFO and
    ''' STMT_NAME.
    ''' </summary>
    Public Property StatementDescription() As String
        Get
            Return m_StatementDesc
        End Get
        Set(ByVal Value As String)
            m_StatementDesc = Value
        End Set
    End Property

    Public Property StatementInfo() As String
        Get
            Return m_StatementInfo
        End Get
        Set(ByVal Value As String)
            m_StatementInfo = Value
        End Set
    End Property

    Public Property StatmentName() As String
        Get
            Return m_StatementName
        End Get
        Set(ByVal Value As String)
            m_StatementName = Value
        End Set
    End Property

    Public Property PhoneType() As String
        Get
            Return m_PhoneType
        End Get
        Set(ByVal Value As String)
            m_PhoneType = Value
        End Set
    End Property

    ''' <summary>
    ''' The four POS properties go out as POS_AUTH_SRC, POS_CAPABILITY, POS_CARD_ID and
    ''' POS_ENTRY_MODE, in that order.
    ''' </summary>
    Public Property POSAuthSrc() As String
        Get
            Return m_POSAuthSrc
        End Get
        Set(ByVal Value As String)
            m_POSAuthSrc = Value
        End Set
    End Property

    Public Property POSCapability() As String
        Get
            Return m_POSCapability
        End Get
        Set(ByVal Value As String)
            m_POSCapability = Value
        End Set
    End Property

    Public Property POSCardID() As String
        Get
            Return m_POSCardID
        End Get
        Set(ByVal Value As String)
            m_POSCardID = Value
        End Set
    End Property

    Public Property POSEntryMode() As String
        Get
            Return m_POSEntryMode
        End Get
        Set(ByVal Value As String)
            m_POSEntryMode = Value
        End Set
    End Property

    ''' <summary>
    ''' PostType goes out as POST_TYPE and ReturnACI as RETURN_ACI.
    ''' </summary>
    Public Property PostType() As String
        Get
            Return m_PostType
        End Get
        Set(ByVal Value As String)
            m_PostType = Value
        End Set
    End Property

    Public Property ReturnACI() As String
        Get
            Return m_ReturnACI
        End Get
        Set(ByVal Value As String)
            m_ReturnACI = Value
        End Set
    End Property

    ''' <summary>
    ''' ValidCode, Installment and Recurring map to VALID_CODE, INSTALLMENT and RECURRING.
    ''' </summary>
    Public Property ValidCode() As String
        Get
            Return m_ValidCode
        End Get
        Set(ByVal Value As String)
            m_ValidCode = Value
        End Set
    End Property

    Public Property Installment() As String
        Get
            Return m_Installment
        End Get
        Set(ByVal Value As String)
            m_Installment = Value
        End Set
    End Property

    Public Property Recurring() As String
        Get
            Return m_Recurring
        End Get
        Set(ByVal Value As String)
            m_Recurring = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as REF_TROUTD, separate from the TROUTD element that TroutD fills.
    ''' </summary>
    Public Property RefTroutD() As String
        Get
            Return m_RefTroutD
        End Get
        Set(ByVal Value As String)
            m_RefTroutD = Value
        End Set
    End Property

    ''' <summary>
    ''' ECommGoodsInd, BankNetDate and MCC map to ECOMM_GOODS_IND, BANKNET_DATE and MCC.
    ''' </summary>
    Public Property ECommGoodsInd() As String
        Get
            Return m_EcommGoodsInd
        End Get
        Set(ByVal Value As String)
            m_EcommGoodsInd = Value
        End Set
    End Property

    Public Property BankNetDate() As String
        Get
            Return m_BankNetDate
        End Get
        Set(ByVal Value As String)
            m_BankNetDate = Value
        End Set
    End Property

    Public Property MCC() As String
        Get
            Return m_MCC
        End Get
        Set(ByVal Value As String)
            m_MCC = Value
        End Set
    End Property

    '********************************************
    'UK Smartpay Specific - Hotel Properties
    Public Property ShiftID() As String
        Get
            Return m_ShiftID
        End Get
        Set(ByVal Value As String)
            m_ShiftID = Value
        End Set
    End Property

    Public Property BeverageAmount() As String
        Get
            Return m_BeverageAmount
        End Get
        Set(ByVal Value As String)
            m_BeverageAmount = Value
        End Set
    End Property

    '********************************************

    Public Property CommandType() As String
        Get
            Return m_CommandType
        End Get
        Set(ByVal Value As String)
            m_CommandType = Value
        End Set
    End Property

    ''' <summary>
    ''' EmpNum goes out as EMP_NUM and TranSeqFlag as TRAN_SEQ_FLAG.
    ''' </summary>
    Public Property EmpNum() As String
        Get
            Return m_EmpNum
        End Get
        Set(ByVal Value As String)
            m_EmpNum = Value
        End Set
    End Property

    Public Property TranSeqFlag() As String
        Get
            Return m_TranSeqFlag
        End Get
        Set(ByVal Value As String)
            m_TranSeqFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' The gift properties map to GIFT_SEQ_NUM, TOT_NUM_CARDS, GIFT_TRAN_ID, CDD_DATA and
    ''' GIFT_SECURITY_CODE, written in that order.
    ''' </summary>
    Public Property GiftSeqNum() As String
        Get
            Return m_GiftSeqNum
        End Get
        Set(ByVal Value As String)
            m_GiftSeqNum = Value
        End Set
    End Property

    Public Property TotalNumCards() As String
        Get
            Return m_TotalNumCards
        End Get
        Set(ByVal Value As String)
            m_TotalNumCards = Value
        End Set
    End Property

    Public Property GiftTranID() As String
        Get
            Return m_GiftTranID
        End Get
        Set(ByVal Value As String)
            m_GiftTranID = Value
        End Set
    End Property

    Public Property CDD() As String
        Get
            Return m_CDD
        End Get
        Set(ByVal Value As String)
            m_CDD = Value
        End Set
    End Property

    Public Property GiftSecurityCode() As String
        Get
            Return m_GiftSecurityCode
        End Get
        Set(ByVal Value As String)
            m_GiftSecurityCode = Value
        End Set
    End Property

    ''' <summary>
    ''' LaneNum goes out as LANE_NUMBER and ClerkNum as CLERK_NUMBER.
    ''' </summary>
    Public Property LaneNum() As String
        Get
            Return m_LaneNum
        End Get
        Set(ByVal Value As String)
            m_LaneNum = Value
        End Set
    End Property

    Public Property ClerkNum() As String
        Get
            Return m_ClerkNum
        End Get
        Set(ByVal Value As String)
            m_ClerkNum = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TRANSACTION_CODE. The reply's TRANSACTION_CODE fills RespTransactionCode.
    ''' </summary>
    Public Property TransactionCode() As String
        Get
            Return m_TransactionCode
        End Get
        Set(ByVal Value As String)
            m_TransactionCode = Value
        End Set
    End Property

    Public Property OrigPurchData() As String
        Get
            Return m_OrigPurchData
        End Get
        Set(ByVal Value As String)
            m_OrigPurchData = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as ORIG_SEQ_NUM; OrigPurchData is sent as ORIG_PURCH_DATA, earlier in the request.
    ''' </summary>
    Public Property OrigSeqNum() As String
        Get
            Return m_OrigSeqNum
        End Get
        Set(ByVal Value As String)
            m_OrigSeqNum = Value
        End Set
    End Property
    ''' <summary>
    ''' EBTType goes out as EBT_TYPE and EBTVoucherNum as EBT_VOUCHER_NUM.
    ''' </summary>
    Public Property EBTType() As String
        Get
            Return m_EBTType
        End Get
        Set(ByVal Value As String)
            m_EBTType = Value
        End Set
    End Property

    Public Property EBTVoucherNum() As String
        Get
            Return m_EBTVoucherNum
        End Get
        Set(ByVal Value As String)
            m_EBTVoucherNum = Value
        End Set
    End Property

    Public Property ServerID() As String
        Get
            Return m_ServerID
        End Get
        Set(ByVal Value As String)
            m_ServerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Surcharge, KeyPointer, DebitType and MACBlock map to SURCHARGE_AMOUNT, KEY_POINTER,
    ''' DEBIT_TYPE and MAC_BLOCK.
    ''' </summary>
    Public Property Surcharge() As String
        Get
            Return m_Surcharge
        End Get
        Set(ByVal Value As String)
            m_Surcharge = Value
        End Set
    End Property

    Public Property KeyPointer() As String
        Get
            Return m_KeyPointer
        End Get
        Set(ByVal Value As String)
            m_KeyPointer = Value
        End Set
    End Property

    Public Property DebitType() As String
        Get
            Return m_DebitType
        End Get
        Set(ByVal Value As String)
            m_DebitType = Value
        End Set
    End Property

    Public Property MACBlock() As String
        Get
            Return m_MACBlock
        End Get
        Set(ByVal Value As String)
            m_MACBlock = Value
        End Set
    End Property

    ''' <summary>
    ''' Set this before BuildRitaXML and leave it unchanged until the reply is parsed, because the
    ''' parsers strip the trailing sentinel characters only while it is True.
    ''' </summary>
    Public Property UseTIMPassthrough() As Boolean
        Get
            Return b_UseTIMPassthrough
        End Get
        Set(ByVal Value As Boolean)
            b_UseTIMPassthrough = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as MIMETYPE, right after SIGNATUREDATA from SignatureData.
    ''' </summary>
    Public Property MimeType() As String
        Get
            Return m_MimeType
        End Get
        Set(ByVal Value As String)
            m_MimeType = Value
        End Set
    End Property

    Public Property Modifier() As String
        Get
            Return m_Modifier
        End Get
        Set(ByVal Value As String)
            m_Modifier = Value
        End Set
    End Property

    Public Property SignatureData() As String
        Get
            Return m_SignatureData
        End Get
        Set(ByVal Value As String)
            m_SignatureData = Value
        End Set
    End Property

    ''' <summary>
    ''' The four RB properties are sent as RBCONTRACT_ID, RBCUSTOMER_ID, RBACCOUNT and RBEMAIL, with
    ''' the contract ID before the customer ID.
    ''' </summary>
    Public Property RBCustomerID() As String
        Get
            Return m_RBCustomerID
        End Get
        Set(ByVal Value As String)
            m_RBCustomerID = Value
        End Set
    End Property

    Public Property RBContractID() As String
        Get
            Return m_RBContractID
        End Get
        Set(ByVal Value As String)
            m_RBContractID = Value
        End Set
    End Property

    Public Property RBAccount() As String
        Get
            Return m_RBAccount
        End Get
        Set(ByVal Value As String)
            m_RBAccount = Value
        End Set
    End Property

    Public Property RBEmail() As String
        Get
            Return m_RBEmail
        End Get
        Set(ByVal Value As String)
            m_RBEmail = Value
        End Set
    End Property

    Public Property SerialNum() As String
        Get
            Return m_SerialNum
        End Get
        Set(ByVal Value As String)
            m_SerialNum = Value
        End Set
    End Property

    Public Property DeviceType() As String
        Get
            Return m_DeviceType
        End Get
        Set(ByVal Value As String)
            m_DeviceType = Value
        End Set
    End Property

    Public Property DeviceKey() As String
        Get
            Return m_DeviceKey
        End Get
        Set(ByVal Value As String)
            m_DeviceKey = Value
        End Set
    End Property

    ''' <summary>
    ''' FirstName, LastName and Payee map to FIRSTNAME, LASTNAME and PAYEE. LASTNAME is written
    ''' before FIRSTNAME.
    ''' </summary>
    Public Property FirstName() As String
        Get
            Return m_FirstName
        End Get
        Set(ByVal Value As String)
            m_FirstName = Value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return m_LastName
        End Get
        Set(ByVal Value As String)
            m_LastName = Value
        End Set
    End Property

    Public Property Payee() As String
        Get
            Return m_Payee
        End Get
        Set(ByVal Value As String)
            m_Payee = Value
        End Set
    End Property

    ''' <summary>
    ''' CustomerAddress and CustomerAddress2 go out as CUSTOMER_ADDRESS and CUSTOMER_ADDRESS2.
    ''' </summary>
    Public Property CustomerAddress() As String
        Get
            Return m_CustomerAddress
        End Get
        Set(ByVal Value As String)
            m_CustomerAddress = Value
        End Set
    End Property

    Public Property CustomerAddress2() As String
        Get
            Return m_CustomerAddress2
        End Get
        Set(ByVal Value As String)
            m_CustomerAddress2 = Value
        End Set
    End Property


    ''' <summary>
    ''' Sent as CUSTOMER_ACCT_TYPE; ACHType follows as ACH_TYPE.
    ''' </summary>
    Public Property CustomerAcctType() As String
        Get
            Return m_CustomerAcctType
        End Get
        Set(ByVal Value As String)
            m_CustomerAcctType = Value
        End Set
    End Property


    Public Property ACHType() As String
        Get
            Return m_ACHType
        End Get
        Set(ByVal Value As String)
            m_ACHType = Value
        End Set
    End Property

    Public Property CustomerStreet() As String
        Get
            Return m_CustomerStreet
        End Get
        Set(ByVal Value As String)
            m_CustomerStreet = Value
        End Set
    End Property

    Public Property CustomerStreet2() As String
        Get
            Return m_CustomerStreet2
        End Get
        Set(ByVal Value As String)
            m_CustomerStreet2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as SUFFIX, after CUSTOMER_STREET2.
    ''' </summary>
    Public Property Suffix() As String
        Get
            Return m_Suffix
        End Get
        Set(ByVal Value As String)
            m_Suffix = Value
        End Set
    End Property

    Public Property PhoneNumberType() As String
        Get
            Return m_PhoneNumberType
        End Get
        Set(ByVal Value As String)
            m_PhoneNumberType = Value
        End Set
    End Property

    ''' <summary>
    ''' The identity properties map to CUSTOMER_ID_TYPE, CUSTOMER_ID_NUM, CUSTOMER_ID_DD,
    ''' CUSTOMER_ID_MM and CUSTOMER_ID_YY. Each is sent as given, with no date check.
    ''' </summary>
    Public Property CustomerIDType() As String
        Get
            Return m_CustomerIDType
        End Get
        Set(ByVal Value As String)
            m_CustomerIDType = Value
        End Set
    End Property

    Public Property CustomerIDNum() As String
        Get
            Return m_CustomerIDNum
        End Get
        Set(ByVal Value As String)
            m_CustomerIDNum = Value
        End Set
    End Property

    Public Property CustomerIDDay() As String
        Get
            Return m_CustomerIDDay
        End Get
        Set(ByVal Value As String)
            m_CustomerIDDay = Value
        End Set
    End Property

    Public Property CustomerIDMonth() As String
        Get
            Return m_CustomerIDMonth
        End Get
        Set(ByVal Value As String)
            m_CustomerIDMonth = Value
        End Set
    End Property

    Public Property CustomerIDYear() As String
        Get
            Return m_CustomerIDYear
        End Get
        Set(ByVal Value As String)
            m_CustomerIDYear = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CHECK_NUM. ABANum is written before it as ABA_NUM.
    ''' </summary>
    Public Property CheckNum() As String
        Get
            Return m_CheckNum
        End Get
        Set(ByVal Value As String)
            m_CheckNum = Value
        End Set
    End Property

    Public Property ABANum() As String
        Get
            Return m_ABANUm
        End Get
        Set(ByVal Value As String)
            m_ABANUm = Value
        End Set
    End Property

    ''' <summary>
    ''' The DCC request properties map to DCC_IND, DCC_CUSTOMER_CURRENCY, DCC_EXPONENT, DCC_RATE and
    ''' DCC_CUSTOMER_AMOUNT, written just before MODIFIER.
    ''' </summary>
    Public Property DCCIndicator() As String
        Get
            Return m_DCCIndicator
        End Get
        Set(ByVal Value As String)
            m_DCCIndicator = Value
        End Set
    End Property

    Public Property DCCCustomerCurrency() As String
        Get
            Return m_DCCCustomerCurrency
        End Get
        Set(ByVal Value As String)
            m_DCCCustomerCurrency = Value
        End Set
    End Property

    Public Property DCCExponent() As String
        Get
            Return m_DCCExponent
        End Get
        Set(ByVal Value As String)
            m_DCCExponent = Value
        End Set
    End Property

    Public Property DCCRate() As String
        Get
            Return m_DCCRate
        End Get
        Set(ByVal Value As String)
            m_DCCRate = Value
        End Set
    End Property

    Public Property DCCCustomerAmount() As String
        Get
            Return m_DCCCustomerAmount
        End Get
        Set(ByVal Value As String)
            m_DCCCustomerAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' SaleType, OtherName and CustomerCountry map to SALE_TYPE, OTHERNAME and CUSTOMER_COUNTRY.
    ''' </summary>
    Public Property SaleType() As String
        Get
            Return m_SaleType
        End Get
        Set(ByVal Value As String)
            m_SaleType = Value
        End Set
    End Property

    Public Property OtherName() As String
        Get
            Return m_OtherName
        End Get
        Set(ByVal Value As String)
            m_OtherName = Value
        End Set
    End Property

    Public Property CustomerCountry() As String
        Get
            Return m_CustomerCountry
        End Get
        Set(ByVal Value As String)
            m_CustomerCountry = Value
        End Set
    End Property

    Public Property PartialRedemptionFlag() As String
        Get
            Return m_PartialRedemptionFlag
        End Get
        Set(ByVal Value As String)
            m_PartialRedemptionFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to a positive number is what allows any of the other four amount properties to
    ''' be sent.
    ''' </summary>
    Public Property AmountHealthCare() As String
        Get
            Return m_Amount_Healthcare
        End Get
        Set(ByVal Value As String)
            m_Amount_Healthcare = Value

        End Set
    End Property

    Public Property AmountPrescription() As String
        Get
            Return m_Amount_Prescription
        End Get
        Set(ByVal Value As String)
            m_Amount_Prescription = Value
        End Set
    End Property

    Public Property AmountVision() As String
        Get
            Return m_Amount_Vision
        End Get
        Set(ByVal Value As String)
            m_Amount_Vision = Value
        End Set
    End Property

    Public Property AmountClinic() As String
        Get
            Return m_Amount_Clinic
        End Get
        Set(ByVal Value As String)
            m_Amount_Clinic = Value
        End Set
    End Property


    Public Property AmountDental() As String
        Get
            Return m_Amount_Dental
        End Get
        Set(ByVal Value As String)
            m_Amount_Dental = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as PARTIAL_AUTH, after CLERK_ID.
    ''' </summary>
    Public Property PartialAuth() As String
        Get
            Return m_PartialAuth
        End Get
        Set(ByVal Value As String)
            m_PartialAuth = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled from TROUTD or DUP_TROUTD by the general parser. If both appear, the one later in the
    ''' reply wins.
    ''' </summary>
    Public ReadOnly Property RespTroutD() As String
        Get
            Return m_RespTroutD
        End Get
    End Property

    Public ReadOnly Property RespCTroutD() As String
        Get
            Return m_RespCTroutD
        End Get
    End Property

    ''' <summary>
    ''' Filled from AUTH_CODE or DUP_AUTH_CODE; the later element in the reply wins.
    ''' </summary>
    Public ReadOnly Property RespAuth() As String
        Get
            Return m_RespAuth
        End Get
    End Property

    Public ReadOnly Property RespResult() As String
        Get
            Return m_RespResult
        End Get
    End Property

    Public ReadOnly Property RespReference() As String
        Get
            Return m_RespReference
        End Get
    End Property

    ''' <summary>
    ''' Filled from INVOICE or DUP_INVOICE. INV_NUM is a separate element and goes to RespInvNum.
    ''' </summary>
    Public ReadOnly Property RespTicket() As String
        Get
            Return m_RespTicket
        End Get
    End Property

    ''' <summary>
    ''' Filled by the general and DCC parsers. The settle parser keeps INTRN_SEQ_NUM in a local and
    ''' puts it only into RespSettlementDetail.
    ''' </summary>
    Public ReadOnly Property RespInterSeqNum() As String
        Get
            Return m_RespInterSeqNum
        End Get
    End Property

    Public ReadOnly Property RespText() As String
        Get
            Return m_RespText
        End Get
    End Property

    ''' <summary>
    ''' Filled from RESULT_CODE by the general parser. The DCC parser takes it only from before the
    ''' first DCC_UPDATE_ELEMENT, and the settle parser never sets it.
    ''' </summary>
    Public ReadOnly Property RespResultCode() As String
        Get
            Return m_RespResultCode
        End Get
    End Property

    ''' <summary>
    ''' Filled from TERMINATION_STATUS by the general and DCC parsers.
    ''' </summary>
    Public ReadOnly Property RespTermStatus() As String
        Get
            Return m_RespTermStatus
        End Get
    End Property

    Public ReadOnly Property RespTransSeqNum() As String
        Get
            Return m_RespTransSeqNum
        End Get
    End Property

    Public ReadOnly Property RespNetID() As String
        Get
            Return m_RespNetID
        End Get
    End Property

    Public ReadOnly Property RespTraceCode() As String
        Get
            Return m_RespTraceCode
        End Get
    End Property

    Public ReadOnly Property RespBatchTraceID() As String
        Get
            Return m_RespBatchTraceID
        End Get
    End Property

    ''' <summary>
    ''' Filled from PAYMENT_MEDIA or DUP_PAYMENT_MEDIA; the later element wins.
    ''' </summary>
    Public ReadOnly Property RespPaymentMedia() As String
        Get
            Return m_RespPaymentMedia
        End Get
    End Property

    Public ReadOnly Property RespBatchNum() As String
        Get
            Return m_RespBatchNum
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's AVS_CODE element.
    ''' </summary>
    Public ReadOnly Property RespAVS() As String
        Get
            Return m_RespAVSCode
        End Get
    End Property

    Public ReadOnly Property RespTBatch() As String
        Get
            Return m_RespTBatch
        End Get
    End Property

    Public ReadOnly Property RespTraceNum() As String
        Get
            Return m_RespTraceNum
        End Get
    End Property

    ''' <summary>
    ''' Filled from PROC_RESP_CODE, not from any element named RESP_CODE.
    ''' </summary>
    Public ReadOnly Property RespRespCode() As String
        Get
            Return m_RespProcessorResponseCode
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's CMRCL_TYPE element.
    ''' </summary>
    Public ReadOnly Property RespResponseCommercialCardType() As String
        Get
            Return m_RespCommercialType
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's CVV2_CODE element.
    ''' </summary>
    Public ReadOnly Property RespCVV2() As String
        Get
            Return m_RespCVV2
        End Get
    End Property

    ''' <summary>
    ''' The batch values here are filled only by the general parser, which handles LOCAL_SETTLE and
    ''' plain INQUIRY replies. A SETTLE reply instead carries them inside RespSettlementDetail.
    ''' </summary>
    Public ReadOnly Property RespBatchBalance() As String
        Get
            Return m_RespBatchBalance
        End Get
    End Property

    Public ReadOnly Property RespBatchCount() As String
        Get
            Return m_RespBatchCount
        End Get
    End Property

    ''' <summary>
    ''' RespTransSeqFirst and RespTransSeqLast come from TRANS_SEQ_FIRST and TRANS_SEQ_LAST.
    ''' </summary>
    Public ReadOnly Property RespTransSeqFirst() As String
        Get
            Return m_RespBatchTransSeqFirst
        End Get
    End Property

    Public ReadOnly Property RespTransSeqLast() As String
        Get
            Return m_RespBatchTransSeqLast
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's ERR_SEQ_NUM element.
    ''' </summary>
    Public ReadOnly Property RespErrSeqNum() As String
        Get
            Return m_RespErrorSeqNum
        End Get
    End Property

    Public ReadOnly Property RespPyRespCode() As String
        Get
            Return m_RespPyRespCode
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's AVAIL_BALANCE element.
    ''' </summary>
    Public ReadOnly Property RespAvailBalance() As String
        Get
            Return m_RespAvailBalance
        End Get
    End Property

    ''' <summary>
    ''' Filled from APPROVED_AMOUNT or DUP_APPROVED_AMOUNT; the later element wins.
    ''' </summary>
    Public ReadOnly Property RespApprovedAmount() As String
        Get
            Return m_RespApprovedAmount
        End Get
    End Property

    ''' <summary>
    ''' Filled from DIFF_AMOUNT_DUE or DUP_DIFF_AMOUNT_DUE; the later element wins.
    ''' </summary>
    Public ReadOnly Property RespDiffDueAmount() As String
        Get
            Return m_RespDiffDueAmount
        End Get
    End Property


    ''' <summary>
    ''' Filled from the reply's AUTH_AMOUNT element.
    ''' </summary>
    Public ReadOnly Property RespAuthAmount() As String
        Get
            Return m_RespAuthAmount
        End Get
    End Property

    Public ReadOnly Property RespOrigTransAmount() As String
        Get
            Return m_RespOrigTransAmount
        End Get
    End Property

    ''' <summary>
    ''' Filled from AUTHRESPCODE, which is distinct from RESULT_CODE and PROC_RESP_CODE.
    ''' </summary>
    Public ReadOnly Property RespAuthRespCode() As String
        Get
            Return m_RespAuthrespCode
        End Get
    End Property

    Public ReadOnly Property RespLCLTransDate() As String
        Get
            Return m_RespLCLTransDate
        End Get
    End Property

    Public ReadOnly Property RespLCLTransTime() As String
        Get
            Return m_RespLCLTransTime
        End Get
    End Property

    ''' <summary>
    ''' RespTransDate and RespTransTime take TRANS_DATE or TRANS_TIME and their DUP_ forms.
    ''' LCL_TRANS_DATE and LCL_TRANS_TIME feed the separate LCL properties.
    ''' </summary>
    Public ReadOnly Property RespTransDate() As String
        Get
            Return m_RespTransDate
        End Get
    End Property

    Public ReadOnly Property RespTransTime() As String
        Get
            Return m_RespTransTime
        End Get
    End Property

    Public ReadOnly Property RespAcctCurrencyCode() As String
        Get
            Return m_RespAcctCurrencyCode
        End Get
    End Property

    ''' <summary>
    ''' Filled from ACCT_NUM or DUP_ACCT_NUM in the reply, whatever Card held in the request.
    ''' </summary>
    Public ReadOnly Property RespAcctNum() As String
        Get
            Return m_RespAcctNum
        End Get
    End Property

    Public ReadOnly Property RespTransAmount() As String
        Get
            Return m_RespTransAmount
        End Get
    End Property

    ''' <summary>
    ''' Filled from TRANS_AUDIT_NUM, despite the property's Trace name.
    ''' </summary>
    Public ReadOnly Property RespTraceAuditNum() As String
        Get
            Return m_RespTraceAuditNum
        End Get
    End Property

    ''' <summary>
    ''' Filled from CARD_BAL; AMOUNT_BALANCE and REMAINING_BALANCE feed their own properties.
    ''' </summary>
    Public ReadOnly Property RespCardBal() As String
        Get
            Return m_RespCardBal
        End Get
    End Property

    Public ReadOnly Property RespInvNum() As String
        Get
            Return m_RespInvNum
        End Get
    End Property

    Public ReadOnly Property RespStoreDivNum() As String
        Get
            Return m_RespStoreDivNum
        End Get
    End Property

    Public ReadOnly Property RespTransCurrencyCode() As String
        Get
            Return m_RespTransCurrencyCode
        End Get
    End Property

    Public ReadOnly Property RespRemainingBalance() As String
        Get
            Return m_RespRemainingBalance
        End Get
    End Property

    Public ReadOnly Property RespTransConversionRate() As String
        Get
            Return m_RespTransConversionRate
        End Get
    End Property

    Public ReadOnly Property RespSVSMerchNum() As String
        Get
            Return m_RespSVSMerchNum
        End Get
    End Property

    Public ReadOnly Property RespProcessingCode() As String
        Get
            Return m_RespProcessingCode
        End Get
    End Property

    Public ReadOnly Property RespTransactionCode() As String
        Get
            Return m_RespTransactionCode
        End Get
    End Property

    Public ReadOnly Property RespAmountBalance() As String
        Get
            Return m_RespAmountBalance
        End Get
    End Property

    ''' <summary>
    ''' Filled from FS_AVAIL_BALANCE; CB_AVAIL_BALANCE below fills RespCashBenefitsAvailBalance.
    ''' </summary>
    Public ReadOnly Property RespFoodStampAvailBalance() As String
        Get
            Return m_RespFoodStampAvailBalance
        End Get
    End Property

    Public ReadOnly Property RespCashBenefitsAvailBalance() As String
        Get
            Return m_RespCashBenefitsAvailBalance
        End Get
    End Property
    ''' <summary>
    ''' MAC_DATA, TPK, MAC_BLOCK, KEY_POINTER, TAK and FORCE_KEY_LOAD fill these six properties,
    ''' each passed on as received text.
    ''' </summary>
    Public ReadOnly Property RespMACData() As String
        Get
            Return m_RespMACData
        End Get
    End Property

    Public ReadOnly Property RespTPK() As String
        Get
            Return m_RespTPK
        End Get
    End Property

    Public ReadOnly Property RespMACBlock() As String
        Get
            Return m_RespMACBlock
        End Get
    End Property

    Public ReadOnly Property RespKeyPointer() As String
        Get
            Return m_RespKeyPointer
        End Get
    End Property

    Public ReadOnly Property RespTAK() As String
        Get
            Return m_RespTAK
        End Get
    End Property

    Public ReadOnly Property RespForceKeyLoad() As String
        Get
            Return m_RespForceKeyLoad
        End Get
    End Property

    ''' <summary>
    ''' A single string from ParseSettleResults: STX, a top-level section, a GS-led credit section,
    ''' a GS-led exception section, then ETX. The settle parser shows the exact field order.
    ''' </summary>
    Public ReadOnly Property RespSettlementDetail() As String
        Get
            Return m_RespSettlementDetail
        End Get
    End Property

    ''' <summary>
    ''' The general parser fills these single DCC values from their DCC_ elements. A DCC_UPDATE
    ''' inquiry reply instead goes to RespDCCUpdateDetail and leaves these unchanged.
    ''' </summary>
    Public ReadOnly Property RespDCCMerchantCurrency() As String
        Get
            Return m_RespDCCMerchantCurrency
        End Get
    End Property

    Public ReadOnly Property RespDCCCustomerCurrency() As String
        Get
            Return m_RespDCCCustomerCurrency
        End Get
    End Property

    Public ReadOnly Property RespDCCExponent() As String
        Get
            Return m_RespDCCExponent
        End Get
    End Property

    Public ReadOnly Property RespDCCRate() As String
        Get
            Return m_RespDCCRate
        End Get
    End Property

    Public ReadOnly Property RespDCCCustomerAmount() As String
        Get
            Return m_RespDCCCustomerAmount
        End Get
    End Property

    ''' <summary>
    ''' A single string: STX, the element count, then for each element an RS and three FS-separated
    ''' values, then ETX.
    ''' </summary>
    Public ReadOnly Property RespDCCUpdateDetail() As String
        Get
            Return m_RespDCCUpdateDetail
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's ECHO_DECLINE_CODE element.
    ''' </summary>
    Public ReadOnly Property RespEchoDeclineCode() As String
        Get
            Return m_RespEchoDeclineCode
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's DEVICEKEY element. It is separate from the DeviceKey request
    ''' property, which the parser leaves unchanged.
    ''' </summary>
    Public ReadOnly Property RespDeviceKey() As String
        Get
            Return m_RespDeviceKey
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's CLIENT_ID element, which may differ from the "x" that token requests
    ''' send.
    ''' </summary>
    Public ReadOnly Property RespClientID() As String
        Get
            Return m_RespClientID
        End Get
    End Property

    ''' <summary>
    ''' RespStatus and RespTerminalName come from STATUS and TERMINAL_NAME.
    ''' </summary>
    Public ReadOnly Property RespStatus() As String
        Get
            Return m_RespStatus
        End Get
    End Property

    Public ReadOnly Property RespTerminalName() As String
        Get
            Return m_RespTerminalName
        End Get
    End Property

    ''' <summary>
    ''' The three reward properties come from REWARD_RECEIPT_TEXT, REWARD_ID and REWARD_AMOUNT.
    ''' </summary>
    Public ReadOnly Property RespRewardReceiptText() As String
        Get
            Return m_RespRewardReceiptText
        End Get
    End Property

    Public ReadOnly Property RespRewardID() As String
        Get
            Return m_RespRewardID
        End Get
    End Property

    Public ReadOnly Property RespRewardAmount() As String
        Get
            Return m_RespRewardAmount
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's LTY_TOKEN_ID element.
    ''' </summary>
    Public ReadOnly Property RespLoyaltyTokenID() As String
        Get
            Return m_Resp_LOY_TokenID
        End Get
    End Property

    ''' <summary>
    ''' Filled from the reply's STORE_ID element, separate from the StoreID request property.
    ''' </summary>
    Public ReadOnly Property RespStoreID() As String
        Get
            Return m_Resp_StoreID
        End Get
    End Property


    ''' <summary>
    ''' Builds the SEARCHFIELDS fragment for LPTKSEARCH requests as XML text. It uses one child
    ''' element for each non-empty SF field and returns Nothing when there is none.
    ''' </summary>
    Private Function BuildSearchFields() As String
        objLog.LogText("RIPC.BuildSearchFields", 1, 1, "Building RiTA/IPC Search Fields")
        ' Stays Nothing when no search field is set or when building throws. The caller tests with
        ' IsNullOrEmpty, so both cases simply leave SEARCHFIELDS out.
        Dim sSearchFields As String = Nothing
        Dim xmlDoc As XmlDocument
        Dim xmlSF As XmlElement
        Dim xmlEl As XmlElement = Nothing

        Try

            ' A separate XmlDocument builds the fragment so that InnerText escapes characters such
            ' as "&" and "<" in the values. That matters because BuildRitaXML inserts the result
            ' with WriteRaw, which writes text without escaping it.
            xmlDoc = New XmlDocument
            xmlSF = xmlDoc.CreateElement("SEARCHFIELDS")

            ' Children are appended in a fixed order: DATETYPE, CLIENT_ID, RESELLERID, FROMDATE,
            ' THRUDATE, MINTKCOUNT. Absent fields leave no empty element behind.
            If Not String.IsNullOrEmpty(m_LP_SF_DateType) Then
                xmlEl = xmlDoc.CreateElement("DATETYPE")
                xmlEl.InnerText = m_LP_SF_DateType
                xmlSF.AppendChild(xmlEl)
            End If

            If Not String.IsNullOrEmpty(m_LP_SF_ClientID) Then
                xmlEl = xmlDoc.CreateElement("CLIENT_ID")
                xmlEl.InnerText = m_LP_SF_ClientID
                xmlSF.AppendChild(xmlEl)
            End If

            If Not String.IsNullOrEmpty(m_LP_SF_Reseller) Then
                xmlEl = xmlDoc.CreateElement("RESELLERID")
                xmlEl.InnerText = m_LP_SF_Reseller
                xmlSF.AppendChild(xmlEl)
            End If

            If Not String.IsNullOrEmpty(m_LP_SF_FromDate) Then
                xmlEl = xmlDoc.CreateElement("FROMDATE")
                xmlEl.InnerText = m_LP_SF_FromDate
                xmlSF.AppendChild(xmlEl)
            End If

            If Not String.IsNullOrEmpty(m_LP_SF_ThruDate) Then
                xmlEl = xmlDoc.CreateElement("THRUDATE")
                xmlEl.InnerText = m_LP_SF_ThruDate
                xmlSF.AppendChild(xmlEl)
            End If

            If Not String.IsNullOrEmpty(m_LP_SF_MinTKCount) Then
                xmlEl = xmlDoc.CreateElement("MINTKCOUNT")
                xmlEl.InnerText = m_LP_SF_MinTKCount
                xmlSF.AppendChild(xmlEl)
            End If

            ' With only FromDate "A" and ThruDate "B" set, the result is
            ' "<SEARCHFIELDS><FROMDATE>A</FROMDATE><THRUDATE>B</THRUDATE></SEARCHFIELDS>". With
            ' none set, the root is never attached and the result stays Nothing.
            If xmlSF.HasChildNodes Then
                xmlDoc.AppendChild(xmlSF)
                sSearchFields = xmlDoc.InnerXml
            End If

        Catch ex As Exception
            ' The error is only logged. The Globals error fields are not touched, and the request
            ' is still built without search fields.
            objLog.LogText("RIPC.BuildSearchFields", 0, 0, "Exception: " & ex.Message)
        End Try

        objLog.LogText("RIPC.BuildSearchFields", 1, 1, "Building RiTA/IPC Search Fields")

        Return sSearchFields
    End Function

    ''' <summary>
    ''' Serialises the request fields into one TRANSACTION element and returns it as text.
    ''' FUNCTION_TYPE, and sometimes PAYMENT_TYPE, come first, chosen from Action. Every non-empty
    ''' field follows in a fixed order, then any SetOtherNVP pairs. On any exception it sets
    ''' g_ErrorCode 20, drops the queued pairs and returns "0", so callers must test for "0" before
    ''' sending.
    ''' </summary>
    Public Function BuildRitaXML() As String

        objLog.LogText("RIPC.BuildXML", 1, 1, "Building RiTA/IPC XMl Request")


        Dim sXMLText As String
        Dim iCount As Integer


        ' The writer fills an in-memory stream that is read back as a string after the Try.
        ' WriteStartDocument is never called, so the output has no XML declaration and starts with
        ' the TRANSACTION start tag.
        Dim mStream As New MemoryStream()
        Dim xmlTextWriter As New XmlTextWriter(mStream, Encoding.UTF8)
        iCount = 0
        Dim sExpDateYear As String
        Dim sExpDateMonth As String
        Dim sSearchFields As String

        Try
            sExpDateYear = String.Empty
            sExpDateMonth = String.Empty
            sSearchFields = Nothing

            ' This is the only place the expiry is split. An exception from Substring here is
            ' caught by the same handler as any writing failure, so a short expiry also yields
            ' "0".
            If Not String.IsNullOrEmpty(m_ExpDate) Then
                objLog.LogText("RIPC.BuildXML", 2, 2, "ExpDate.len" & m_ExpDate.Length.ToString)
                sExpDateMonth = m_ExpDate.Substring(0, 2)
                sExpDateYear = m_ExpDate.Substring(2, 2)
            End If

            With xmlTextWriter
                ' Everything written below is a direct child of this element, except the children
                ' inside a raw SEARCHFIELDS fragment.
                .WriteStartElement("TRANSACTION")

                ' Batch actions get FUNCTION_TYPE BATCH plus PAYMENT_TYPE from CommandType.
                ' LOCAL_SETTLE and INQUIRY share this branch with SETTLE, although only SETTLE
                ' replies later go to the settle parser.
                If m_Action = "SETTLE" Or m_Action = "LOCAL_SETTLE" Or m_Action = "INQUIRY" Then
                    .WriteElementString("FUNCTION_TYPE", "BATCH")
                    .WriteElementString("PAYMENT_TYPE", m_CommandType)
                    ' The field itself is emptied, not just skipped in the output. A later build
                    ' on the same instance for a card action also omits PRESENT_FLAG unless
                    ' CardPresent is set again.
                    m_PresentFlag = String.Empty 'Sending the card present to a Settle is meaningless
                Else
                    ' SETUP_REQUEST_V2 gets FUNCTION_TYPE ADMIN and no PAYMENT_TYPE.
                    If m_Action = "SETUP_REQUEST_V2" Then

                        .WriteElementString("FUNCTION_TYPE", "ADMIN")
                        ' Written even when the key is empty, which gives an empty DEVICEKEY
                        ' element. A non-empty key is written a second time by the common
                        ' DEVICEKEY line further down.
                        .WriteElementString("DEVICEKEY", m_DeviceKey)

                    Else
                        ' TKREG gets FUNCTION_TYPE PAYMENT without PAYMENT_TYPE, and its client ID
                        ' is replaced whatever the loss-prevention fields hold.
                        If m_Action = "TKREG" Then
                            .WriteElementString("FUNCTION_TYPE", "PAYMENT")

                            'The Token Registration message does not go to the correct link field.  For hashing purposes, you must set the Client ID node
                            'value to a space (instead of its actual value) to send the correct header information to the processor.
                            'Do not pass a Client ID node value in the XML request for Token Expiration because the algorithm will not generate the correct hash value in the header.
                            'In the link-specific file, the Client ID will be queried from the <TID> node value during terminal setup and then inserted into the <CLIENTID> node value in the XML request.
                            m_ClientID = "x"

                        Else
                            ' TKEXP gets FUNCTION_TYPE REPORT and the same unconditional "x"
                            ' client ID as TKREG.
                            If m_Action = "TKEXP" Then
                                .WriteElementString("FUNCTION_TYPE", "REPORT")

                                'The Token Expiration message does not go to the correct link field.  For hashing purposes, you must set the Client ID node
                                'value to a space (instead of its actual value) to send the correct header information to the processor.
                                m_ClientID = "x"

                            Else
                                ' LAST_TRAN gets FUNCTION_TYPE REPORT and keeps the caller's
                                ' client ID.
                                If m_Action = "LAST_TRAN" Then
                                    .WriteElementString("FUNCTION_TYPE", "REPORT")
                                Else
                                    ' Token enquiries get FUNCTION_TYPE PAYMENT and PAYMENT_TYPE,
                                    ' like ordinary payments.
                                    If m_Action = "TKENQ" Or m_Action = "TKREGENQ" Then
                                        .WriteElementString("FUNCTION_TYPE", "PAYMENT")
                                        .WriteElementString("PAYMENT_TYPE", m_CommandType)
                                        ' True only when both values are non-empty. With a master
                                        ' key set but the reseller ID empty, the Or yields True,
                                        ' Not makes it False, and the real client ID is sent.
                                        If Not (String.IsNullOrEmpty(m_LP_MasterKey) Or String.IsNullOrEmpty(m_LP_MasterResellerID)) Then
                                            m_ClientID = "x"
                                        End If
                                    Else
                                        ' LPTKSEARCH is the only action that uses the SF fields.
                                        ' It gets FUNCTION_TYPE REPORT and the same conditional
                                        ' client ID replacement.
                                        If m_Action = "LPTKSEARCH" Then
                                            'Updates for LP
                                            sSearchFields = BuildSearchFields()


                                            ' The fragment goes in before FUNCTION_TYPE, so
                                            ' SEARCHFIELDS is the first child of TRANSACTION for
                                            ' this action. WriteRaw copies it without checking.
                                            If Not String.IsNullOrEmpty(sSearchFields) Then .WriteRaw(sSearchFields)
                                            .WriteElementString("FUNCTION_TYPE", "REPORT")
                                            If Not (String.IsNullOrEmpty(m_LP_MasterKey) Or String.IsNullOrEmpty(m_LP_MasterResellerID)) Then
                                                m_ClientID = "x"
                                            End If

                                        Else
                                            ' Every other action takes this branch, including an
                                            ' empty or unrecognised one. It gets FUNCTION_TYPE
                                            ' PAYMENT and PAYMENT_TYPE.
                                            .WriteElementString("FUNCTION_TYPE", "PAYMENT")
                                            .WriteElementString("PAYMENT_TYPE", m_CommandType)
                                        End If
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

                ' From here the order of elements is fixed by the order of these lines, not by the
                ' order in which properties were set. An action-specific change to m_ClientID
                ' above is already in place when CLIENT_ID is written below.
                If m_Action <> String.Empty Then .WriteElementString("COMMAND", m_Action)
                If m_UserID <> String.Empty Then .WriteElementString("USER_ID", m_UserID)
                If m_UserPW <> String.Empty Then .WriteElementString("USER_PW", m_UserPW)
                If m_ClientID <> String.Empty Then .WriteElementString("CLIENT_ID", m_ClientID)
                If m_OfflineManagerID <> String.Empty Then .WriteElementString("OFFLINE_MANAGER_ID", m_OfflineManagerID)
                If m_OfflineManagerPW <> String.Empty Then .WriteElementString("OFFLINE_MANAGER_PWD", m_OfflineManagerPW)
                If m_TroutD <> String.Empty Then .WriteElementString("TROUTD", m_TroutD)
                If m_CTroutD <> String.Empty Then .WriteElementString("CTROUTD", m_CTroutD)
                If m_MerchantKey <> String.Empty Then .WriteElementString("MERCHANTKEY", m_MerchantKey)
                If m_KSN <> String.Empty Then .WriteElementString("KEY_SERIAL_NUMBER", m_KSN)
                If m_PinBlock <> String.Empty Then .WriteElementString("PIN_BLOCK", m_PinBlock)
                If m_Track <> String.Empty Then .WriteElementString("TRACK_DATA", m_Track)
                If m_IDT_TD <> String.Empty Then .WriteElementString("IDT_TD", m_IDT_TD)
                If m_Amount <> String.Empty Then .WriteElementString("TRANS_AMOUNT", m_Amount)
                If m_Member <> String.Empty Then .WriteElementString("CARDHOLDER", m_Member)
                If m_Ticket <> String.Empty Then .WriteElementString("INVOICE", m_Ticket)
                If m_Ticket <> String.Empty Then .WriteElementString("TICKET_NUM", m_Ticket)
                If m_Card <> String.Empty Then .WriteElementString("ACCT_NUM", m_Card)
                ' These locals hold the month and year split from the expiry at the start. An
                ' empty expiry leaves both as String.Empty, so neither element is sent.
                If sExpDateMonth <> String.Empty Then .WriteElementString("EXP_MONTH", sExpDateMonth)
                If sExpDateYear <> String.Empty Then .WriteElementString("EXP_YEAR", sExpDateYear)

                If m_Cashback <> String.Empty Then .WriteElementString("CASHBACK_AMNT", m_Cashback)
                If m_AmxChargeDescription <> String.Empty Then .WriteElementString("AMX_CHARGE_DESCRIPTION", m_AmxChargeDescription)
                If m_AmxDescription1 <> String.Empty Then .WriteElementString("AMX_DESCRIPTION_1", m_AmxDescription1)
                If m_AmxDescription2 <> String.Empty Then .WriteElementString("AMX_DESCRIPTION_2", m_AmxDescription2)
                If m_AmxDescription3 <> String.Empty Then .WriteElementString("AMX_DESCRIPTION_3", m_AmxDescription3)
                If m_AmxDescription4 <> String.Empty Then .WriteElementString("AMX_DESCRIPTION_4", m_AmxDescription4)
                If m_AuthCode <> String.Empty Then .WriteElementString("AUTH_CODE", m_AuthCode)
                If m_CustCode <> String.Empty Then .WriteElementString("CUSTOMER_CODE", m_CustCode)
                If m_CVV2 <> String.Empty Then .WriteElementString("CVV2", m_CVV2)
                If m_DestZipCode <> String.Empty Then .WriteElementString("DEST_ZIP_CODE", m_DestZipCode)
                If m_GratuityAmount <> String.Empty Then .WriteElementString("TIP_AMOUNT", m_GratuityAmount)
                If m_ItemID <> String.Empty Then .WriteElementString("ITEM_ID", m_ItemID)
                If m_MCSC <> String.Empty Then .WriteElementString("MCSC", m_MCSC)
                If m_MCSN <> String.Empty Then .WriteElementString("MCSN", m_MCSN)
                If m_Multi <> String.Empty Then .WriteElementString("MULTI_FLAG", m_Multi)
                If m_Street <> String.Empty Then .WriteElementString("CUSTOMER_STREET", m_Street)
                If m_TaxAmt <> String.Empty Then .WriteElementString("TAX_AMOUNT", m_TaxAmt)
                If m_Zip <> String.Empty Then .WriteElementString("CUSTOMER_ZIP", m_Zip)
                ' Reads the field after the batch branch may have emptied it, so batch requests
                ' never carry PRESENT_FLAG.
                If m_PresentFlag <> String.Empty Then .WriteElementString("PRESENT_FLAG", m_PresentFlag)
                If m_CustomerIP <> String.Empty Then .WriteElementString("CUSTOMER_IP_ADDRESS", m_CustomerIP)
                If m_CustomerPhone <> String.Empty Then .WriteElementString("CUSTOMER_PHONE", m_CustomerPhone)
                If m_IssueNumber <> String.Empty Then .WriteElementString("ISSUENUMBER", m_IssueNumber)
                If m_StartDate <> String.Empty Then .WriteElementString("STARTDATE", m_StartDate)
                If m_PurchaseID <> String.Empty Then .WriteElementString("PURCHASE_ID", m_PurchaseID)
                If m_CashierNum <> String.Empty Then .WriteElementString("CASHIER_NUM", m_CashierNum)
                If m_ForceFlag <> String.Empty Then .WriteElementString("FORCE_FLAG", m_ForceFlag)
                If m_EstimatedGratuity <> String.Empty Then .WriteElementString("TIP_AMOUNT_EST", m_EstimatedGratuity)
                If m_Quasicash <> String.Empty Then .WriteElementString("QUASICASH", m_Quasicash)
                If m_BusinessDate <> String.Empty Then .WriteElementString("BUSINESS_DATE", m_BusinessDate)
                If m_CardIDCode <> String.Empty Then .WriteElementString("CARD_ID_CODE", m_CardIDCode)

                If m_OrigPurchData <> String.Empty Then .WriteElementString("ORIG_PURCH_DATA", m_OrigPurchData)


                If m_Col1 <> String.Empty Then .WriteElementString("COL1", m_Col1)
                If m_Col2 <> String.Empty Then .WriteElementString("COL2", m_Col2)
                If m_Col3 <> String.Empty Then .WriteElementString("COL3", m_Col3)
                If m_BatchTraceID <> String.Empty Then .WriteElementString("BATCH_TRACE_ID", m_BatchTraceID)
                If m_CVV2RespType <> String.Empty Then .WriteElementString("CV_RESP_TYPE", m_CVV2RespType)
                If m_CustomerCity <> String.Empty Then .WriteElementString("CUSTOMER_CITY", m_CustomerCity)
                If m_CustomerState <> String.Empty Then .WriteElementString("CUSTOMER_STATE", m_CustomerState)
                If m_CustomerFirstName <> String.Empty Then .WriteElementString("CUSTOMER_FIRSTNAME", m_CustomerFirstName)
                If m_CustomerLastName <> String.Empty Then .WriteElementString("CUSTOMER_LASTNAME", m_CustomerLastName)
                If m_StatementDesc <> String.Empty Then .WriteElementString("STMT_DESC", m_StatementDesc)
                If m_StatementInfo <> String.Empty Then .WriteElementString("STMT_INFO", m_StatementInfo)
                If m_StatementName <> String.Empty Then .WriteElementString("STMT_NAME", m_StatementName)
                If m_PhoneType <> String.Empty Then .WriteElementString("PT_TRN_TYPE", m_PhoneType)
                If m_ShiftID <> String.Empty Then .WriteElementString("SHIFT_ID", m_ShiftID)
                If m_BeverageAmount <> String.Empty Then .WriteElementString("BEVERAGE_AMOUNT", m_BeverageAmount)
                If m_POSAuthSrc <> String.Empty Then .WriteElementString("POS_AUTH_SRC", m_POSAuthSrc)
                If m_POSCapability <> String.Empty Then .WriteElementString("POS_CAPABILITY", m_POSCapability)
                If m_POSCardID <> String.Empty Then .WriteElementString("POS_CARD_ID", m_POSCardID)
                If m_POSEntryMode <> String.Empty Then .WriteElementString("POS_ENTRY_MODE", m_POSEntryMode)
                If m_PostType <> String.Empty Then .WriteElementString("POST_TYPE", m_PostType)
                If m_ReturnACI <> String.Empty Then .WriteElementString("RETURN_ACI", m_ReturnACI)
                If m_ValidCode <> String.Empty Then .WriteElementString("VALID_CODE", m_ValidCode)
                If m_Installment <> String.Empty Then .WriteElementString("INSTALLMENT", m_Installment)
                If m_Recurring <> String.Empty Then .WriteElementString("RECURRING", m_Recurring)
                If m_EcommGoodsInd <> String.Empty Then .WriteElementString("ECOMM_GOODS_IND", m_EcommGoodsInd)
                If m_BankNetDate <> String.Empty Then .WriteElementString("BANKNET_DATE", m_BankNetDate)
                If m_MCC <> String.Empty Then .WriteElementString("MCC", m_MCC)
                If Not m_ServerID = String.Empty Then .WriteElementString("SERVER_ID", m_ServerID)
                If m_RefTroutD <> String.Empty Then .WriteElementString("REF_TROUTD", m_RefTroutD)
                If m_EmpNum <> String.Empty Then .WriteElementString("EMP_NUM", m_EmpNum)
                If m_TranSeqFlag <> String.Empty Then .WriteElementString("TRAN_SEQ_FLAG", m_TranSeqFlag)

                If m_GiftSeqNum <> String.Empty Then .WriteElementString("GIFT_SEQ_NUM", m_GiftSeqNum)
                If m_TotalNumCards <> String.Empty Then .WriteElementString("TOT_NUM_CARDS", m_TotalNumCards)
                If m_GiftTranID <> String.Empty Then .WriteElementString("GIFT_TRAN_ID", m_GiftTranID)
                If m_CDD <> String.Empty Then .WriteElementString("CDD_DATA", m_CDD)
                If m_GiftSecurityCode <> String.Empty Then .WriteElementString("GIFT_SECURITY_CODE", m_GiftSecurityCode)

                If m_LaneNum <> String.Empty Then .WriteElementString("LANE_NUMBER", m_LaneNum)
                If m_ClerkNum <> String.Empty Then .WriteElementString("CLERK_NUMBER", m_ClerkNum)
                If m_TransactionCode <> String.Empty Then .WriteElementString("TRANSACTION_CODE", m_TransactionCode)
                If m_OrigSeqNum <> String.Empty Then .WriteElementString("ORIG_SEQ_NUM", m_OrigSeqNum)

                If m_PartialRedemptionFlag <> String.Empty Then .WriteElementString("PARTIAL_REDEMPTION_FLAG", m_PartialRedemptionFlag)
                If m_EchoBack <> String.Empty Then .WriteElementString("ECHO_BACK", m_EchoBack)

                If m_LocalLockID <> String.Empty Then .WriteElementString("LOCAL_LOCK_ID", m_LocalLockID)
                If m_Escheatable <> String.Empty Then .WriteElementString("ESCHEATABLE", m_Escheatable)
                If m_TargetEMBNum <> String.Empty Then .WriteElementString("TARGET_EMB_NUM", m_TargetEMBNum)


                ' Written in reverse numeric order, PRODUCT_DATA:5 first. A receiver that depends
                ' on element order sees 5, 4, 3, 2, 1.
                If m_ProductCode5 <> String.Empty Then .WriteElementString("PRODUCT_DATA:5:PRODUCT_CODE", m_ProductCode5)
                If m_ProductCode4 <> String.Empty Then .WriteElementString("PRODUCT_DATA:4:PRODUCT_CODE", m_ProductCode4)
                If m_ProductCode3 <> String.Empty Then .WriteElementString("PRODUCT_DATA:3:PRODUCT_CODE", m_ProductCode3)
                If m_ProductCode2 <> String.Empty Then .WriteElementString("PRODUCT_DATA:2:PRODUCT_CODE", m_ProductCode2)
                If m_ProductCode1 <> String.Empty Then .WriteElementString("PRODUCT_DATA:1:PRODUCT_CODE", m_ProductCode1)

                If m_User1 <> String.Empty Then .WriteElementString("USER_1", m_User1)
                If m_User2 <> String.Empty Then .WriteElementString("USER_2", m_User2)
                If m_CardCost <> String.Empty Then .WriteElementString("CARD_COST", m_CardCost)
                If m_ClerkID <> String.Empty Then .WriteElementString("CLERK_ID", m_ClerkID)
                If m_PartialAuth <> String.Empty Then .WriteElementString("PARTIAL_AUTH", m_PartialAuth)

                If m_VSPTrans <> String.Empty Then .WriteElementString("VSP_BP", m_VSPTrans)
                If m_BillPay <> String.Empty Then .WriteElementString("BILLPAY", m_BillPay)

                ' Val reads the leading number of the text and gives 0 for empty or non-numeric
                ' text. "25.00" gives 25 and lets the five amounts through. "0", "" or "n/a" give
                ' 0 and suppress all five, prescription to dental included. "1,250.00" gives 1,
                ' because Val stops at the comma, and still passes.
                If Val(m_Amount_Healthcare) > 0 Then
                    If Not String.IsNullOrEmpty(m_Amount_Healthcare) Then .WriteElementString("AMOUNT_HEALTHCARE", m_Amount_Healthcare)
                    If Not String.IsNullOrEmpty(m_Amount_Prescription) Then .WriteElementString("AMOUNT_PRESCRIPTION", m_Amount_Prescription)
                    If Not String.IsNullOrEmpty(m_Amount_Vision) Then .WriteElementString("AMOUNT_VISION", m_Amount_Vision)
                    If Not String.IsNullOrEmpty(m_Amount_Clinic) Then .WriteElementString("AMOUNT_CLINIC", m_Amount_Clinic)
                    If Not String.IsNullOrEmpty(m_Amount_Dental) Then .WriteElementString("AMOUNT_DENTAL", m_Amount_Dental)


                End If

                If m_EBTType <> String.Empty Then .WriteElementString("EBT_TYPE", m_EBTType)
                If m_EBTVoucherNum <> String.Empty Then .WriteElementString("EBT_VOUCHER_NUM", m_EBTVoucherNum)
                If m_Surcharge <> String.Empty Then .WriteElementString("SURCHARGE_AMOUNT", m_Surcharge)
                If m_KeyPointer <> String.Empty Then .WriteElementString("KEY_POINTER", m_KeyPointer)

                If m_DebitType <> String.Empty Then .WriteElementString("DEBIT_TYPE", m_DebitType)
                If m_MACBlock <> String.Empty Then .WriteElementString("MAC_BLOCK", m_MACBlock)

                If m_SignatureData <> String.Empty Then .WriteElementString("SIGNATUREDATA", m_SignatureData)
                If m_MimeType <> String.Empty Then .WriteElementString("MIMETYPE", m_MimeType)

                ' The RB elements go out in the order contract, customer, account, email.
                If m_RBContractID <> String.Empty Then .WriteElementString("RBCONTRACT_ID", m_RBContractID)
                If m_RBCustomerID <> String.Empty Then .WriteElementString("RBCUSTOMER_ID", m_RBCustomerID)
                If m_RBAccount <> String.Empty Then .WriteElementString("RBACCOUNT", m_RBAccount)
                If m_RBEmail <> String.Empty Then .WriteElementString("RBEMAIL", m_RBEmail)
                If m_SerialNum <> String.Empty Then .WriteElementString("SERIAL_NUM", m_SerialNum)
                If m_DeviceType <> String.Empty Then .WriteElementString("DEVTYPE", m_DeviceType)
                ' For SETUP_REQUEST_V2 this is the second DEVICEKEY in the request whenever the
                ' key is set.
                If m_DeviceKey <> String.Empty Then .WriteElementString("DEVICEKEY", m_DeviceKey)
                If m_ABANUm <> String.Empty Then .WriteElementString("ABA_NUM", m_ABANUm)
                If m_CheckNum <> String.Empty Then .WriteElementString("CHECK_NUM", m_CheckNum)
                If m_LastName <> String.Empty Then .WriteElementString("LASTNAME", m_LastName)
                If m_FirstName <> String.Empty Then .WriteElementString("FIRSTNAME", m_FirstName)
                If m_Payee <> String.Empty Then .WriteElementString("PAYEE", m_Payee)

                If m_CustomerAddress <> String.Empty Then .WriteElementString("CUSTOMER_ADDRESS", m_CustomerAddress)
                If m_CustomerAddress2 <> String.Empty Then .WriteElementString("CUSTOMER_ADDRESS2", m_CustomerAddress2)

                If m_CustomerAcctType <> String.Empty Then .WriteElementString("CUSTOMER_ACCT_TYPE", m_CustomerAcctType)

                If m_ACHType <> String.Empty Then .WriteElementString("ACH_TYPE", m_ACHType)


                ' A second CUSTOMER_STREET, after the one from Street, whenever both properties
                ' are set.
                If m_CustomerStreet <> String.Empty Then .WriteElementString("CUSTOMER_STREET", m_CustomerStreet)
                If m_CustomerStreet2 <> String.Empty Then .WriteElementString("CUSTOMER_STREET2", m_CustomerStreet2)
                If m_Suffix <> String.Empty Then .WriteElementString("SUFFIX", m_Suffix)

                ' A second PT_TRN_TYPE, after the one from PhoneType, whenever both are set.
                If m_PhoneNumberType <> String.Empty Then .WriteElementString("PT_TRN_TYPE", m_PhoneNumberType)

                If m_CustomerIDType <> String.Empty Then .WriteElementString("CUSTOMER_ID_TYPE", m_CustomerIDType)
                If m_CustomerIDNum <> String.Empty Then .WriteElementString("CUSTOMER_ID_NUM", m_CustomerIDNum)
                If m_CustomerIDDay <> String.Empty Then .WriteElementString("CUSTOMER_ID_DD", m_CustomerIDDay)
                If m_CustomerIDMonth <> String.Empty Then .WriteElementString("CUSTOMER_ID_MM", m_CustomerIDMonth)
                If m_CustomerIDYear <> String.Empty Then .WriteElementString("CUSTOMER_ID_YY", m_CustomerIDYear)

                If m_SaleType <> String.Empty Then .WriteElementString("SALE_TYPE", m_SaleType)

                If m_OtherName <> String.Empty Then .WriteElementString("OTHERNAME", m_OtherName)
                If m_CustomerCountry <> String.Empty Then .WriteElementString("CUSTOMER_COUNTRY", m_CustomerCountry)
                If m_DCCIndicator <> String.Empty Then .WriteElementString("DCC_IND", m_DCCIndicator)
                If m_DCCCustomerCurrency <> String.Empty Then .WriteElementString("DCC_CUSTOMER_CURRENCY", m_DCCCustomerCurrency)
                If m_DCCExponent <> String.Empty Then .WriteElementString("DCC_EXPONENT", m_DCCExponent)
                If m_DCCRate <> String.Empty Then .WriteElementString("DCC_RATE", m_DCCRate)
                If m_DCCCustomerAmount <> String.Empty Then .WriteElementString("DCC_CUSTOMER_AMOUNT", m_DCCCustomerAmount)
                If m_Modifier <> String.Empty Then .WriteElementString("MODIFIER", m_Modifier)

                If m_LP_BusinessDate <> String.Empty Then .WriteElementString("LP_BUS_DT", m_LP_BusinessDate)
                ' MKEY and the top-level RESELLERID come from the master fields. The search-filter
                ' reseller goes only into SEARCHFIELDS.
                If m_LP_MasterKey <> String.Empty Then .WriteElementString("MKEY", m_LP_MasterKey)
                If m_LP_MasterResellerID <> String.Empty Then .WriteElementString("RESELLERID", m_LP_MasterResellerID)
                If m_LP_TokenGroupID <> String.Empty Then .WriteElementString("GRPAUTHID", m_LP_TokenGroupID)
                If m_LP_CODT <> String.Empty Then .WriteElementString("TKCODT", m_LP_CODT)
                If m_LP_MaxRec <> String.Empty Then .WriteElementString("MAX_NUM_RECORDS_RETURNED", m_LP_MaxRec)

                If m_LOY_TokenID <> String.Empty Then .WriteElementString("LTY_TOKEN_ID", m_LOY_TokenID)
                If m_StoreID <> String.Empty Then .WriteElementString("STORE_ID", m_StoreID)
                If m_Offline <> String.Empty Then .WriteElementString("OFFLINE", m_Offline)

                ' Extra pairs come last, after every fixed element, in the order SetOtherNVP
                ' received them. A tag that repeats a fixed element name gives two elements of
                ' that name.
                If i_OtherNVPIndex > 0 Then

                    objLog.LogText("RIPC.BuildXML", 2, 2, "i_OtherNVPIndex:" & i_OtherNVPIndex.ToString)
                    objLog.LogText("RIPC.BuildXML", 2, 2, "m_XMLTag.Count:" & m_XMLTag.Count)
                    objLog.LogText("RIPC.BuildXML", 2, 2, "m_Value.Count:" & m_Value.Count)

                    For iCount = 0 To i_OtherNVPIndex - 1
                        objLog.LogText("RIPC.BuildXML", 2, 2, "i:" & iCount.ToString)
                        ' SetOtherNVP adds to both lists and the index together, so these branches
                        ' only log a mismatch. If one ever occurred, the Item call below would
                        ' throw and the Catch would return "0".
                        If iCount >= m_XMLTag.Count Then
                            objLog.LogText("RIPC.BuildXML", 2, 2, "Index exceeds tag count")
                        ElseIf iCount >= m_Value.Count Then
                            objLog.LogText("RIPC.BuildXML", 2, 2, "No value for tag: " & m_XMLTag.Item(iCount).ToString)
                        End If
                        ' The tag text becomes the element name as given. A name that is not a
                        ' valid XML name makes WriteElementString throw, and the whole build
                        ' returns "0".
                        .WriteElementString(m_XMLTag.Item(iCount).ToString, m_Value.Item(iCount).ToString)
                    Next
                End If

                ' Queued pairs are used once. After a successful build they are gone, so a resend
                ' of the same request must queue them again with SetOtherNVP before calling
                ' BuildRitaXML.
                i_OtherNVPIndex = 0
                m_XMLTag.Clear()
                m_Value.Clear()

                ' Closes TRANSACTION and flushes the writer into the memory stream. Without the
                ' flush, the read below could get a partial document.
                .WriteEndElement()
                .Flush()

            End With
        Catch ex As Exception
            ' Error code 20 is shared with the parse failures, so only g_ErrorDesc tells a build
            ' failure from a parse failure.
            Globals.g_ErrorCode = 20
            Globals.g_ErrorDesc = "RiTA/IPCharge/PAYware Build Message Failure"
            objLog.LogText("RIPC.BuildXML", 0, 0, "Exception: " & ex.Message)

            ' The failure path also drops the queued pairs, so a retry after fixing the input
            ' needs its SetOtherNVP calls again.
            i_OtherNVPIndex = 0
            m_XMLTag.Clear()
            m_Value.Clear()

            ' The marker for failure. No partial XML is returned.
            Return "0"
        End Try


        ' Rewinds to the start of the stream so the reader sees everything the writer flushed.
        mStream.Position = 0
        Dim sr As New StreamReader(mStream)
        sXMLText = sr.ReadToEnd
        mStream.Close()

        objLog.LogText("RIPC.BuildXML", 2, 2, "RiTA/IPC Message Built")

        ' With passthrough on, the XML is followed by CRLF, ".", CRLF, "..", CRLF. A request
        ' "<TRANSACTION>…</TRANSACTION>" therefore ends in four extra lines' worth of line breaks
        ' and dots.
        If b_UseTIMPassthrough Then
            objLog.LogText("RIPC.BuildXML", 1, 1, "Using TIM Passthrough.  Adding ending sentinals to message")
            Return sXMLText & vbCrLf & "." & vbCrLf & ".." & vbCrLf
        Else
            Return sXMLText
        End If

    End Function

    ''' <summary>
    ''' Reads a reply into the Resp fields and returns True on success. SETTLE replies go to
    ''' ParseSettleResults and DCC_UPDATE inquiries to ParseDCCInquiryResults. Any other reply is
    ''' scanned node by node, and each known element name copies its text into one field. It does
    ''' not clear earlier values first; only IsDuplicate is reset. Malformed XML or a reader error
    ''' returns False with the message in g_ErrorDesc.
    ''' </summary>
    Public Function ParseRitaXML(XMLStream As String) As Boolean

        objLog.LogText("RIPC.Parse", 2, 2, "Parsing RiTA/IPC Request")

        If b_UseTIMPassthrough Then
            ' Removes any trailing run of line breaks and dots; inside the character class the dot
            ' is a literal. A reply ending "</RESPONSE>\r\n.\r\n..\r\n" becomes one ending
            ' "</RESPONSE>". The other two parsers run the same replacement again, which changes
            ' nothing once the tail is gone.
            XMLStream = Regex.Replace(XMLStream, "[\n\r.]*$", "")

        End If

        Dim StrRead As New StringReader(XMLStream)
        Dim XMLTextReader As New XmlTextReader(StrRead)

        Dim r As System.Xml.XmlTextReader
        Dim sNode As String

        ' Reset before the dispatch below, so settle and DCC replies, which never touch the flag,
        ' always report False.
        m_Resp_IsDuplicate = False

        ' Only the exact action SETTLE takes this route. LOCAL_SETTLE and INQUIRY replies go
        ' through the general parser and fill the single batch properties instead.
        If m_Action = "SETTLE" Then
            Return ParseSettleResults(XMLStream)
        End If
        ' Both conditions are needed: a DCC_UPDATE modifier with any other action still uses the
        ' general parser.
        If m_Modifier = "DCC_UPDATE" And m_Action = "INQUIRY" Then
            Return ParseDCCInquiryResults(XMLStream)
        End If

        Try

            r = XMLTextReader
            ' With whitespace dropped, an element holding only spaces or line breaks has no text
            ' node, so its case reads the closing tag and stores an empty string.
            r.WhitespaceHandling = WhitespaceHandling.None
            ' Without a resolver, the reader fetches no external DTD or entity that the reply
            ' might reference.
            r.XmlResolver = Nothing

            Do While r.Read
                ' LocalName leaves out any namespace prefix, so "x:TROUTD" matches the TROUTD
                ' case.
                sNode = r.LocalName


                ' Only start tags with content are considered. Text, end tags and unknown elements
                ' pass through the loop unmatched. An unknown element's text node has an empty
                ' LocalName, so it matches no case.
                If r.NodeType = XmlNodeType.Element AndAlso Not r.IsEmptyElement Then
                    ' Matching uses the element name alone, not where the element sits, so the
                    ' same name nested anywhere in the reply fills the same field. Later
                    ' occurrences overwrite earlier ones.
                    Select Case sNode
                        Case "TROUTD"
                            ' Each case steps one node forward onto the element's text and stores
                            ' its Value. For an element written open and closed with nothing between
                            ' the stored value is an empty string; a self-closed one is skipped, as
                            ' that step would land on the next element.
                            ' Only the first text node is taken, so a value split by a comment or
                            ' a CDATA section keeps only its first part.
                            r.Read()
                            ' After this step the reader is on the text node, so the loop's next
                            ' Read lands on the closing tag, which matches nothing.
                            m_RespTroutD = r.Value
                        ' The duplicate form fills the same field as TROUTD and also marks the
                        ' reply as a duplicate. Other DUP_ elements fill their fields without
                        ' setting the flag.
                        Case "DUP_TROUTD"
                            r.Read()
                            m_RespTroutD = r.Value
                            m_Resp_IsDuplicate = True
                        Case "CTROUTD"
                            r.Read()
                            m_RespCTroutD = r.Value
                        Case "RESULT"
                            r.Read()
                            m_RespResult = r.Value
                        Case "RESULT_CODE"
                            r.Read()
                            m_RespResultCode = r.Value
                        Case "AUTH_CODE"
                            r.Read()
                            m_RespAuth = r.Value
                        Case "DUP_AUTH_CODE"
                            r.Read()
                            m_RespAuth = r.Value
                        Case "REFERENCE"
                            r.Read()
                            m_RespReference = r.Value
                        Case "INVOICE"
                            r.Read()
                            m_RespTicket = r.Value
                        Case "DUP_INVOICE"
                            r.Read()
                            m_RespTicket = r.Value
                        Case "INTRN_SEQ_NUM"
                            r.Read()
                            m_RespInterSeqNum = r.Value
                        Case "RESPONSE_TEXT"
                            r.Read()
                            m_RespText = r.Value
                        Case "TERMINATION_STATUS"
                            r.Read()
                            m_RespTermStatus = r.Value
                        Case "INTRN_SEQ_NUM"
                            r.Read()
                            m_RespInterSeqNum = r.Value
                        Case "TRANS_SEQ_NUM"
                            r.Read()
                            m_RespTransSeqNum = r.Value
                        Case "NET_ID"
                            r.Read()
                            m_RespNetID = r.Value
                        Case "TRACE_CODE"
                            r.Read()
                            m_RespTraceCode = r.Value
                        Case "AVS_CODE"
                            r.Read()
                            m_RespAVSCode = r.Value
                        Case "TBATCH"
                            r.Read()
                            m_RespTBatch = r.Value
                        Case "TRACE_NUMBER"
                            r.Read()
                            m_RespTraceNum = r.Value
                        Case "PROC_RESP_CODE"
                            r.Read()
                            m_RespProcessorResponseCode = r.Value
                        Case "CMRCL_TYPE"
                            r.Read()
                            m_RespCommercialType = r.Value
                        Case "CVV2_CODE"
                            r.Read()
                            m_RespCVV2 = r.Value
                        Case "NET_ID"
                            r.Read()
                            m_RespNetID = r.Value
                        Case "BATCH_TRACE_ID"
                            r.Read()
                            m_RespBatchTraceID = r.Value
                        Case "PAYMENT_MEDIA"
                            r.Read()
                            m_RespPaymentMedia = r.Value
                        Case "DUP_PAYMENT_MEDIA"
                            r.Read()
                            m_RespPaymentMedia = r.Value
                        Case "BATCH_NUM"
                            r.Read()
                            m_RespBatchNum = r.Value
                        Case "BATCH_BALANCE"
                            r.Read()
                            m_RespBatchBalance = r.Value
                        Case "BATCH_COUNT"
                            r.Read()
                            m_RespBatchCount = r.Value
                        Case "TRANS_SEQ_FIRST"
                            r.Read()
                            m_RespBatchTransSeqFirst = r.Value
                        Case "TRANS_SEQ_LAST"
                            r.Read()
                            m_RespBatchTransSeqLast = r.Value
                        Case "ERR_SEQ_NUM"
                            r.Read()
                            m_RespErrorSeqNum = r.Value
                        Case "PY_RESP_CODE"
                            r.Read()
                            m_RespPyRespCode = r.Value
                        Case "AVAIL_BALANCE"
                            r.Read()
                            m_RespAvailBalance = r.Value
                        Case "APPROVED_AMOUNT"
                            r.Read()
                            m_RespApprovedAmount = r.Value
                        Case "DUP_APPROVED_AMOUNT"
                            r.Read()
                            m_RespApprovedAmount = r.Value
                        Case "DIFF_AMOUNT_DUE"
                            r.Read()
                            m_RespDiffDueAmount = r.Value
                        Case "DUP_DIFF_AMOUNT_DUE"
                            r.Read()
                            m_RespDiffDueAmount = r.Value
                        Case "ORIG_TRANS_AMOUNT"
                            r.Read()
                            m_RespOrigTransAmount = r.Value
                        Case "AUTHRESPCODE"
                            r.Read()
                            m_RespAuthrespCode = r.Value
                        Case "LCL_TRANS_DATE"
                            r.Read()
                            m_RespLCLTransDate = r.Value
                        Case "LCL_TRANS_TIME"
                            r.Read()
                            m_RespLCLTransTime = r.Value
                        ' DUP_TRANS_DATE and DUP_TRANS_TIME share fields with TRANS_DATE and
                        ' TRANS_TIME, so whichever pair comes later in the reply is kept.
                        Case "DUP_TRANS_DATE"
                            r.Read()
                            m_RespTransDate = r.Value
                        Case "DUP_TRANS_TIME"
                            r.Read()
                            m_RespTransTime = r.Value
                        Case "TRANS_DATE"
                            r.Read()
                            m_RespTransDate = r.Value
                        Case "TRANS_TIME"
                            r.Read()
                            m_RespTransTime = r.Value
                        Case "ACCT_CURRENCY_CODE"
                            r.Read()
                            m_RespAcctCurrencyCode = r.Value
                        Case "ACCT_NUM"
                            r.Read()
                            m_RespAcctNum = r.Value
                        Case "DUP_ACCT_NUM"
                            r.Read()
                            m_RespAcctNum = r.Value
                        Case "TRANS_AMOUNT"
                            r.Read()
                            m_RespTransAmount = r.Value
                        Case "TRANS_AUDIT_NUM"
                            r.Read()
                            m_RespTraceAuditNum = r.Value
                        Case "CARD_BAL"
                            r.Read()
                            m_RespCardBal = r.Value
                        Case "INV_NUM"
                            r.Read()
                            m_RespInvNum = r.Value
                        Case "STORE_DIV_NUM"
                            r.Read()
                            m_RespStoreDivNum = r.Value
                        Case "TRANS_CURRENCY_CODE"
                            r.Read()
                            m_RespTransCurrencyCode = r.Value
                        Case "REMAINING_BALANCE"
                            r.Read()
                            m_RespRemainingBalance = r.Value
                        Case "TRANS_CONVERSION_RATE"
                            r.Read()
                            m_RespTransConversionRate = r.Value
                        Case "SVS_MERCH_NUM"
                            r.Read()
                            m_RespSVSMerchNum = r.Value
                        Case "PROCESSING_CODE"
                            r.Read()
                            m_RespProcessingCode = r.Value
                        Case "TRANSACTION_CODE"
                            r.Read()
                            m_RespTransactionCode = r.Value
                        Case "AMOUNT_BALANCE"
                            r.Read()
                            m_RespAmountBalance = r.Value
                        Case "FS_AVAIL_BALANCE"
                            r.Read()
                            m_RespFoodStampAvailBalance = r.Value
                        Case "CB_AVAIL_BALANCE"
                            r.Read()
                            m_RespCashBenefitsAvailBalance = r.Value

                        Case "MAC_DATA"
                            r.Read()
                            m_RespMACData = r.Value
                        Case "TPK"
                            r.Read()
                            m_RespTPK = r.Value
                        Case "MAC_BLOCK"
                            r.Read()
                            m_RespMACBlock = r.Value
                        Case "KEY_POINTER"
                            r.Read()
                            m_RespKeyPointer = r.Value
                        Case "TAK"
                            r.Read()
                            m_RespTAK = r.Value
                        Case "FORCE_KEY_LOAD"
                            r.Read()
                            m_RespForceKeyLoad = r.Value
                        Case "DCC_MERCHANT_CURRENCY"
                            r.Read()
                            m_RespDCCMerchantCurrency = r.Value
                        Case "DCC_CUSTOMER_CURRENCY"
                            r.Read()
                            m_RespDCCCustomerCurrency = r.Value
                        Case "DCC_EXPONENT"
                            r.Read()
                            m_RespDCCExponent = r.Value
                        Case "DCC_RATE"
                            r.Read()
                            m_RespDCCRate = r.Value
                        Case "DCC_CUSTOMER_AMOUNT"
                            r.Read()
                            m_RespDCCCustomerAmount = r.Value
                        Case "AUTH_AMOUNT"
                            r.Read()
                            m_RespAuthAmount = r.Value
                        Case "ECHO_DECLINE_CODE"
                            r.Read()
                            m_RespEchoDeclineCode = r.Value

                            '**************************************************
                        Case "DEVICEKEY"
                            r.Read()
                            m_RespDeviceKey = r.Value
                        ' CLIENT_ID in a reply fills RespClientID only; the request's m_ClientID
                        ' stays as it was.
                        Case "CLIENT_ID"
                            r.Read()
                            m_RespClientID = r.Value
                        Case "STATUS"
                            r.Read()
                            m_RespStatus = r.Value
                        Case "TERMINAL_NAME"
                            r.Read()
                            m_RespTerminalName = r.Value
                            'LP
                        Case "VSP_TRXID"
                            ' The VSP and LPTOKEN elements fill the loss-prevention response
                            ' fields read through the LP properties.
                            r.Read()
                            m_Resp_LP_VSP_TRXID = r.Value
                        Case "VSP_CODE"
                            r.Read()
                            m_Resp_LP_VSP_CODE = r.Value
                        Case "VSP_RESULTDESC"
                            r.Read()
                            m_Resp_LP_VSP_RESULTDESC = r.Value
                        Case "LPTOKEN"
                            r.Read()
                            m_Resp_LP_Token = r.Value
                        Case "PREVIOUS_BALANCE"
                            r.Read()
                            m_Resp_PreviousBalance = r.Value
                        Case "LOCAL_LOCK_AMOUNT"
                            r.Read()
                            m_Resp_LocalLockAmount = r.Value
                        Case "RESYNC_KEY"
                            r.Read()
                            m_Resp_Resync_Key = r.Value
                        Case "REWARD_RECEIPT_TEXT"
                            r.Read()
                            m_RespRewardReceiptText = r.Value
                        Case "REWARD_ID"
                            r.Read()
                            m_RespRewardID = r.Value
                        Case "REWARD_AMOUNT"
                            r.Read()
                            m_RespRewardAmount = r.Value
                            '**************************************************
                        Case "LTY_TOKEN_ID"
                            r.Read()
                            m_Resp_LOY_TokenID = r.Value
                        Case "STORE_ID"
                            r.Read()
                            m_Resp_StoreID = r.Value


                    End Select
                    If r.NodeType = XmlNodeType.EndElement Then
                        If sNode = "RESPONSE" Then Exit Do
                    End If
                End If


            Loop

        Catch ex As Exception

            ' Fields assigned before the failure keep their new values, so after a False result
            ' the Resp properties may mix this reply with earlier ones.
            Globals.g_ErrorCode = 20
            Globals.g_ErrorDesc = ex.Message
            objLog.LogText("RIPC.ParseXML", 0, 0, "Exception: " & ex.Message)

            Return False
        End Try

        objLog.LogText("RIPC.Parse", 2, 2, "RiTA/IPC XML Response Parsed")

        ' Returns True even when no known element was found, for example for an empty RESPONSE
        ' element.
        Return True

    End Function


    ''' <summary>
    ''' Packs a SETTLE reply into m_RespSettlementDetail as STX, top-level fields, GS-led credit
    ''' records, GS-led exception records and ETX. The number of credit and exception records is
    ''' counted from the raw text first and used both to size the arrays and as the count written
    ''' into the string. Per-record values are stored by the index of the enclosing element. On
    ''' failure it returns False and leaves m_RespSettlementDetail as it was.
    ''' </summary>
    Private Function ParseSettleResults(XMLStream As String) As Boolean
        Dim StrRead As StringReader
        Dim XMLTextReader As XmlTextReader

        ' ASCII control characters used as delimiters: 2 (STX) opens the string, 3 (ETX) closes
        ' it, 28 (FS) separates fields, 29 (GS) starts a section and 30 (RS) starts a record.
        Dim sFrame As String = Chr(2)
        Dim sSRS As String = Chr(30)
        Dim sGS As String = Chr(29)
        Dim sETX As String = Chr(3)
        Dim sFS As String = Chr(28)

        Dim sTopLevel As String = String.Empty
        Dim sDetailLevel As String
        Dim sSettleExceptionString As String

        Dim iCreditCount As Integer
        ' Counting happens on the text before any parsing. NumOccurrences matches the literal
        ' start tag without attributes or spaces, regardless of case.
        iCreditCount = NumOccurrences(XMLStream, "<CREDIT_ELEMENT>")

        Dim iSettleExceptionCount As Integer
        iSettleExceptionCount = NumOccurrences(XMLStream, "<SETTLE_EXCEPTION_DETAIL>")

        Dim iCount As Integer
        Dim sNode As String

        ' Dim with a bound of n gives slots 0 to n, so credit records use slots 1 to n. Slot 0
        ' absorbs values that appear before the first CREDIT_ELEMENT and is never written out. A
        ' reply with more credit elements than counted overruns the array, and the Catch returns
        ' False.
        Dim sCreditString(iCreditCount) As String
        Dim sCreditResponse(iCreditCount) As String
        Dim sResultText(iCreditCount) As String
        Dim sMessage(iCreditCount) As String
        Dim sCount(iCreditCount) As String
        Dim sNetAmount(iCreditCount) As String
        Dim sBatchSeqNum(iCreditCount) As String

        Dim sTransSeqNumFirst(iCreditCount) As String
        Dim sTransSeqNumLast(iCreditCount) As String

        Dim sResponse As String = String.Empty
        Dim sResult As String = String.Empty


        ' Exception arrays follow the same layout: slots 1 to n hold records, and slot 0 catches
        ' SEQ_NUM or REASON seen before the first SETTLE_EXCEPTION_DETAIL.
        Dim sSettleException(iSettleExceptionCount) As String
        Dim sSeqNum(iSettleExceptionCount) As String
        Dim sReason(iSettleExceptionCount) As String


        Dim sRespTerminationStatus As String = String.Empty
        Dim sRespIntSeqNum As String = String.Empty


        iCount = 0

        ' Set at the first CREDIT_ELEMENT and never cleared. Every RESULT and RESULT_CODE after
        ' that point, even one outside the credit list, goes into the current credit slot instead
        ' of the top level.
        Dim bCreditSection As Boolean
        bCreditSection = False
        Dim iSettleExceptionSection As Integer
        iSettleExceptionSection = 0


        objLog.LogText("RIPC.ParseSR", 2, 2, "Parsing RiTA/IPC Settle Request")

        'Here is where you remove .. from message..
        If b_UseTIMPassthrough Then
            ' The reply has already passed through the same strip in ParseRitaXML, so this pass
            ' finds no trailing dots or line breaks left to remove.
            XMLStream = Regex.Replace(XMLStream, "[\n\r.]*$", "")
        End If

        StrRead = New StringReader(XMLStream)
        XMLTextReader = New XmlTextReader(StrRead)

        iCount = 0

        Try
            With XMLTextReader
                .WhitespaceHandling = WhitespaceHandling.None
                .XmlResolver = Nothing

                Do While .Read
                    sNode = .LocalName

                    Select Case .NodeType
                        Case Is = XmlNodeType.Element
                            Select Case sNode
                                Case "TERMINATION_STATUS"
                                    .Read()
                                    sRespTerminationStatus = .Value
                                ' Before the first credit element RESULT_CODE is top-level data;
                                ' after it, the value belongs to the current credit record.
                                Case "RESULT_CODE"
                                    .Read()
                                    If bCreditSection = False Then
                                        sResult = .Value
                                    Else
                                        sResultText(iCount) = .Value
                                    End If

                                Case "INTRN_SEQ_NUM"
                                    .Read()
                                    sRespIntSeqNum = .Value
                                Case "RESULT"
                                    .Read()
                                    If bCreditSection = False Then
                                        sResponse = .Value
                                    Else
                                        sCreditResponse(iCount) = .Value
                                    End If
                                ' Each credit element moves the slot index on by one before its
                                ' children are read, so the first element's fields land in slot 1.
                                Case "CREDIT_ELEMENT"
                                    bCreditSection = True
                                    iCount = iCount + 1

                                ' Each exception detail likewise moves its own index on,
                                ' independent of the credit index.
                                Case "SETTLE_EXCEPTION_DETAIL"
                                    iSettleExceptionSection = iSettleExceptionSection + 1
                                Case "TRANS_SEQ_FIRST"
                                    .Read()
                                    sTransSeqNumFirst(iCount) = .Value
                                Case "TRANS_SEQ_LAST"
                                    .Read()
                                    sTransSeqNumLast(iCount) = .Value
                                Case "RESPONSE_TEXT"
                                    .Read()
                                    sMessage(iCount) = .Value
                                Case "TRANS_SEQ_FIRST"
                                    .Read()
                                    sTransSeqNumFirst(iCount) = .Value
                                Case "BATCH_BALANCE"
                                    .Read()
                                    sNetAmount(iCount) = .Value
                                Case "BATCH_COUNT"
                                    .Read()
                                    sCount(iCount) = .Value
                                Case "BATCH_SEQ_NUM"
                                    .Read()
                                    sBatchSeqNum(iCount) = .Value
                                ' SEQ_NUM and REASON are stored by the exception index, so they
                                ' belong to the most recent SETTLE_EXCEPTION_DETAIL.
                                Case "SEQ_NUM"
                                    .Read()
                                    sSeqNum(iSettleExceptionSection) = .Value
                                Case "REASON"
                                    .Read()
                                    sReason(iSettleExceptionSection) = .Value

                            End Select

                            Select Case .NodeType
                                Case Is = XmlNodeType.EndElement
                                    If sNode = "RESPONSE" Then Exit Do
                            End Select
                    End Select
                Loop

                ' The top-level section is INTRN_SEQ_NUM, TERMINATION_STATUS, RESULT_CODE and
                ' RESULT, joined by FS in that order. Missing elements leave empty fields but keep
                ' every separator.
                sTopLevel = sRespIntSeqNum & sFS & sRespTerminationStatus & sFS & sResult & sFS & sResponse

                ' The credit section starts with GS and the counted number. Each record follows as
                ' RS plus nine FS-separated slots: batch seq, RESULT, RESULT_CODE, RESPONSE_TEXT,
                ' an always-empty slot, BATCH_COUNT, BATCH_BALANCE, TRANS_SEQ_FIRST and
                ' TRANS_SEQ_LAST. With no credit elements the section is just GS and "0".
                sDetailLevel = sGS & iCreditCount.ToString
                If (iCreditCount <> 0) Then
                    For iCount = 1 To iCreditCount
                        sCreditString(iCount) = sSRS & sBatchSeqNum(iCount) & sFS & sCreditResponse(iCount) & sFS & sResultText(iCount) & sFS & sMessage(iCount) & sFS & sFS & sCount(iCount) & sFS & sNetAmount(iCount) & sFS & sTransSeqNumFirst(iCount) & sFS & sTransSeqNumLast(iCount)

                        sDetailLevel = sDetailLevel & sCreditString(iCount)
                    Next iCount
                End If

                ' With one credit record and no exceptions, a reply holding INTRN_SEQ_NUM 9,
                ' TERMINATION_STATUS S, RESULT_CODE 5 and RESULT R gives STX 9 FS S FS 5 FS R,
                ' then GS 1 RS followed by that record, then GS 0 ETX.
                sSettleExceptionString = sGS & iSettleExceptionCount.ToString
                If (iSettleExceptionCount <> 0) Then
                    For iCount = 1 To iSettleExceptionCount
                        If iSettleExceptionCount = 0 Then Exit For

                        sSettleException(iCount) = sSRS & sSeqNum(iCount) & sFS & sReason(iCount)
                        sSettleExceptionString = sSettleExceptionString & sSettleException(iCount)

                    Next iCount
                End If

                'Form final reply message and set to ResponseSettlementDetail Property (m_RespSettlementDetail)
                m_RespSettlementDetail = sFrame & sTopLevel & sDetailLevel & sSettleExceptionString & sETX

                ' Only reached after the whole string has been built, so a failure anywhere above
                ' leaves the previous detail string in place.
                ParseSettleResults = True


            End With

        Catch ex As Exception
            ' Error code 20 and the exception message go to the Globals fields, as in the general
            ' parser.
            Globals.g_ErrorCode = 20
            Globals.g_ErrorDesc = ex.Message
            objLog.LogText("RIPC.ParseSR", 0, 0, "Exception: " & ex.Message)
            ParseSettleResults = False
        End Try
    End Function

    ''' <summary>
    ''' Packs a DCC_UPDATE inquiry reply into m_RespDCCUpdateDetail and copies the top-level status
    ''' fields into their Resp properties. Each DCC_UPDATE_ELEMENT becomes one record of three
    ''' values. The record count comes from a text count of the start tag, done before parsing.
    ''' </summary>
    Private Function ParseDCCInquiryResults(XMLStream As String) As Boolean
        Dim StrRead As StringReader
        Dim XMLTextReader As XmlTextReader

        Dim sFrame As String = Chr(2)
        Dim sSRS As String = Chr(30)
        Dim sGS As String = Chr(29)
        Dim sETX As String = Chr(3)
        Dim sFS As String = Chr(28)

        Dim sDetailLevel As String
        Dim iCount As Integer

        Dim iDCCInquiryCount As Integer
        ' Used both to size the arrays and as the leading count in the output. A reply with more
        ' elements than counted overruns the arrays and returns False.
        iDCCInquiryCount = NumOccurrences(XMLStream, "<DCC_UPDATE_ELEMENT>")

        Dim sNode As String

        ' Slots 1 to n hold records. Slot 0 takes DCC values seen before the first
        ' DCC_UPDATE_ELEMENT and is never written out.
        Dim sDCCInquiryString(iDCCInquiryCount) As String

        Dim sDCCExponent(iDCCInquiryCount) As String
        Dim sDCCRate(iDCCInquiryCount) As String
        Dim sDCCCustomerAmount(iDCCInquiryCount) As String

        iCount = 0

        Dim bDCCInquirySection As Boolean
        bDCCInquirySection = False

        objLog.LogText("RIPC.ParseSR", 2, 2, "Parsing RiTA/IPC Settle Request")

        'Here is where you remove .. from message..
        If b_UseTIMPassthrough Then
            XMLStream = Regex.Replace(XMLStream, "[\n\r.]*$", "")
        End If

        StrRead = New StringReader(XMLStream)
        XMLTextReader = New XmlTextReader(StrRead)

        Try

            With XMLTextReader
                .WhitespaceHandling = WhitespaceHandling.None
                .XmlResolver = Nothing

                Do While .Read

                    sNode = .LocalName

                    If .NodeType = XmlNodeType.Element Then
                        Select Case sNode
                            ' TERMINATION_STATUS and INTRN_SEQ_NUM are taken wherever they appear;
                            ' the last occurrence wins.
                            Case "TERMINATION_STATUS"
                                .Read()
                                m_RespTermStatus = .Value
                            ' RESULT_CODE, RESULT and RESPONSE_TEXT count only before the first
                            ' DCC_UPDATE_ELEMENT. Copies inside the records are read and
                            ' discarded.
                            Case "RESULT_CODE"
                                .Read()
                                If bDCCInquirySection = False Then
                                    m_RespResultCode = .Value
                                End If
                            Case "INTRN_SEQ_NUM"
                                .Read()
                                m_RespInterSeqNum = .Value
                            Case "RESULT"
                                .Read()
                                If bDCCInquirySection = False Then
                                    m_RespResult = .Value
                                End If
                            Case "RESPONSE_TEXT"
                                .Read()
                                If bDCCInquirySection = False Then
                                    m_RespText = .Value
                                End If
                            ' Moves to the next record slot before that element's children arrive,
                            ' so the first record fills slot 1.
                            Case "DCC_UPDATE_ELEMENT"
                                bDCCInquirySection = True
                                iCount = iCount + 1
                            Case "DCC_EXPONENT"
                                .Read()
                                sDCCExponent(iCount) = .Value
                            Case "DCC_RATE"
                                .Read()
                                sDCCRate(iCount) = .Value
                            ' The third value of each record is read from DCC_CUSTOMER_CURRENCY.
                            ' No case here reads a DCC_CUSTOMER_AMOUNT element.
                            Case "DCC_CUSTOMER_CURRENCY"
                                .Read()
                                sDCCCustomerAmount(iCount) = .Value

                        End Select

                        If .NodeType = XmlNodeType.EndElement Then
                            If sNode = "RESPONSE" Then Exit Do
                        End If
                    End If
                Loop

                ' Unlike the settle string, the detail begins with the bare count and no GS before
                ' it.
                sDetailLevel = iDCCInquiryCount.ToString

                If (iDCCInquiryCount <> 0) Then
                    For iCount = 1 To iDCCInquiryCount
                        ' Each record is RS, exponent, FS, rate, FS, third value. With two
                        ' elements the final string reads STX 2 RS e1 FS r1 FS c1 RS e2 FS r2 FS
                        ' c2 ETX.
                        sDCCInquiryString(iCount) = sSRS & sDCCExponent(iCount) & sFS & sDCCRate(iCount) & sFS & sDCCCustomerAmount(iCount)
                        sDetailLevel = sDetailLevel & sDCCInquiryString(iCount)
                    Next iCount
                End If

                'Form final reply message and set to ResponseDCCUpdateDetail Property (m_RespDCCUpdateDetail)
                m_RespDCCUpdateDetail = sFrame & sDetailLevel & sETX

                ' Set only after the detail string has been built, so a failure above leaves the
                ' previous DCC detail in place.
                ParseDCCInquiryResults = True


            End With

        Catch ex As Exception
            ' The same error reporting as the settle parser: code 20 and the exception message.
            Globals.g_ErrorCode = 20
            Globals.g_ErrorDesc = ex.Message
            objLog.LogText("RIPC.ParseSR", 0, 0, "Exception: " & ex.Message)
            ParseDCCInquiryResults = False
        End Try
    End Function

    ''' <summary>
    ''' Counts the non-overlapping matches of LookFor in StrToCheck, ignoring case. LookFor is used
    ''' as a regular expression, not as plain text, so characters such as ".", "(" or "*" change
    ''' what matches. "&lt;CREDIT_ELEMENT&gt;" has none and matches literally; counting it in
    ''' "&lt;credit_element&gt;&lt;CREDIT_ELEMENT&gt;" gives 2.
    ''' </summary>
    Public Function NumOccurrences(StrToCheck As String, LookFor As String) As Integer
        'This function counts the number of occurrences
        'of a string within a other string

        Dim regexObj As Regex
        ' A new Regex is built on every call; an invalid pattern throws ArgumentException here.
        regexObj = New Regex(LookFor, RegexOptions.IgnoreCase)

        NumOccurrences = regexObj.Matches(StrToCheck).Count

    End Function


    ''' <summary>
    ''' A full reset: response fields, Globals error fields, and most request fields and queued
    ''' pairs.
    ''' </summary>
    Public Sub Clear()
        Clear(False)
    End Sub

    ''' <summary>
    ''' Always empties every response field and the Globals error code and description. With
    ''' respOnly True it stops there, keeping the request and its Action and Modifier so the next
    ''' parse still dispatches correctly. With respOnly False it goes on to empty the request
    ''' fields, except m_CommandType, m_DeviceKey and b_UseTIMPassthrough, which keep their values.
    ''' </summary>
    Public Sub Clear(respOnly As Boolean)


        objLog.LogText("RIPC.Clear", 2, 2, "Clearing RiTA/IPC Properties")

        objLog.LogText("RIPC.Clear", 2, 2, "Clear response data only?: " & respOnly.ToString)

        'Clear response properties only
        'Command Specific Responses
        'OK
        m_Resp_StoreID = String.Empty
        m_Resp_LOY_TokenID = String.Empty
        'LP
        m_Resp_LP_Token = String.Empty
        m_Resp_LP_VSP_CODE = String.Empty
        m_Resp_LP_VSP_RESULTDESC = String.Empty
        m_Resp_LP_VSP_TRXID = String.Empty
        'Standard Responses
        m_RespCTroutD = String.Empty
        m_RespTroutD = String.Empty
        m_RespResult = String.Empty
        m_RespAuth = String.Empty
        m_RespReference = String.Empty
        m_RespTicket = String.Empty
        m_RespInterSeqNum = String.Empty
        m_RespText = String.Empty
        m_RespResultCode = String.Empty
        m_RespTermStatus = String.Empty
        m_RespTransSeqNum = String.Empty
        m_RespNetID = String.Empty
        m_RespTraceCode = String.Empty
        m_RespAVSCode = String.Empty
        m_RespTBatch = String.Empty
        m_RespTraceNum = String.Empty
        m_RespProcessorResponseCode = String.Empty
        m_RespCommercialType = String.Empty
        m_RespCVV2 = String.Empty
        m_RespBatchTraceID = String.Empty
        m_RespPaymentMedia = String.Empty
        m_RespBatchNum = String.Empty
        m_RespBatchBalance = String.Empty
        m_RespBatchCount = String.Empty
        m_RespBatchTransSeqFirst = String.Empty
        m_RespBatchTransSeqLast = String.Empty
        m_RespErrorSeqNum = String.Empty
        m_RespSettlementDetail = String.Empty
        m_RespPyRespCode = String.Empty
        m_RespAvailBalance = String.Empty
        m_RespApprovedAmount = String.Empty
        m_RespDiffDueAmount = String.Empty
        m_RespOrigTransAmount = String.Empty
        m_RespAuthrespCode = String.Empty
        m_RespLCLTransDate = String.Empty
        m_RespLCLTransTime = String.Empty
        m_RespTransDate = String.Empty
        m_RespTransTime = String.Empty
        m_RespAcctCurrencyCode = String.Empty
        m_RespAcctNum = String.Empty
        m_RespTransAmount = String.Empty
        m_RespTraceAuditNum = String.Empty
        m_RespCardBal = String.Empty
        m_RespInvNum = String.Empty
        m_RespStoreDivNum = String.Empty
        m_RespTransCurrencyCode = String.Empty
        m_RespRemainingBalance = String.Empty
        m_RespTransConversionRate = String.Empty
        m_RespSVSMerchNum = String.Empty
        m_RespProcessingCode = String.Empty
        m_RespTransactionCode = String.Empty
        m_RespAmountBalance = String.Empty
        m_RespFoodStampAvailBalance = String.Empty
        m_RespCashBenefitsAvailBalance = String.Empty

        m_RespMACData = String.Empty
        m_RespTPK = String.Empty
        m_RespMACBlock = String.Empty
        m_RespKeyPointer = String.Empty
        m_RespTAK = String.Empty
        m_RespForceKeyLoad = String.Empty

        m_RespDCCMerchantCurrency = String.Empty
        m_RespDCCCustomerCurrency = String.Empty
        m_RespDCCExponent = String.Empty
        m_RespDCCRate = String.Empty
        m_RespDCCCustomerAmount = String.Empty
        m_RespDCCUpdateDetail = String.Empty

        m_RespAuthAmount = String.Empty
        m_RespEchoDeclineCode = String.Empty


        '**************************************************
        m_RespDeviceKey = String.Empty
        m_RespTerminalName = String.Empty
        m_RespStatus = String.Empty
        m_RespClientID = String.Empty
        ' A request field reset in the response section, so Clear(True) also removes
        ' PARTIAL_REDEMPTION_FLAG from the next build.
        m_PartialRedemptionFlag = String.Empty
        m_Resp_PreviousBalance = String.Empty
        m_Resp_LocalLockAmount = String.Empty
        m_Resp_Resync_Key = String.Empty
        ' Also reset at the start of every ParseRitaXML, so this matters only for reads made
        ' before the next parse.
        m_Resp_IsDuplicate = False

        'Reward Responses
        m_RespRewardReceiptText = String.Empty
        m_RespRewardID = String.Empty
        m_RespRewardAmount = String.Empty


        'Global Response Variables
        'Error Code
        Globals.g_ErrorCode = 0
        'Error Description
        Globals.g_ErrorDesc = String.Empty

        'Clear All Private variables

        If respOnly Then Exit Sub

        ' Emptying Action and Modifier here means a reply parsed after Clear() goes through the
        ' general parser whatever it contains.
        m_Action = String.Empty
        m_UserID = String.Empty
        m_UserPW = String.Empty
        ' Undoes any "x" that a token build put into the client ID.
        m_ClientID = String.Empty
        m_OfflineManagerID = String.Empty
        m_OfflineManagerPW = String.Empty
        m_MerchantKey = String.Empty
        m_Card = String.Empty
        m_ExpDate = String.Empty
        m_Amount = String.Empty
        m_Ticket = String.Empty
        m_TroutD = String.Empty
        m_CTroutD = String.Empty
        m_Member = String.Empty
        m_Track = String.Empty
        m_IDT_TD = String.Empty
        m_PinBlock = String.Empty
        m_KSN = String.Empty
        m_Cashback = String.Empty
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
        m_Street = String.Empty
        m_TaxAmt = String.Empty
        m_Zip = String.Empty
        m_CustomerIP = String.Empty
        m_CustomerPhone = String.Empty
        m_IssueNumber = String.Empty
        m_StartDate = String.Empty
        m_PurchaseID = String.Empty
        m_CashierNum = String.Empty
        m_ForceFlag = String.Empty
        ' Makes PRESENT_FLAG absent again until CardPresent is set.
        m_PresentFlag = String.Empty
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
        m_MCC = String.Empty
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
        m_EBTType = String.Empty
        m_EBTVoucherNum = String.Empty
        m_ServerID = String.Empty
        m_Surcharge = String.Empty
        m_KeyPointer = String.Empty
        m_DebitType = String.Empty
        m_MACBlock = String.Empty
        m_RefTroutD = String.Empty
        m_SignatureData = String.Empty
        m_RBCustomerID = String.Empty
        m_RBContractID = String.Empty
        m_RBAccount = String.Empty
        m_RBEmail = String.Empty


        m_OrigPurchData = String.Empty

        'Special RPS Arrays and Variables
        m_XMLTag.Clear()
        ' Pairs queued with SetOtherNVP but not yet built are dropped together with the index.
        m_Value.Clear()
        i_OtherNVPIndex = 0

        'The following are for RiTA only!

        m_VSPTrans = String.Empty
        ' These request fields start as String.Empty and return to it here, matching their
        ' declared initial values.
        m_BillPay = String.Empty

        m_SerialNum = String.Empty
        m_DeviceType = String.Empty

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

        m_CheckNum = String.Empty

        m_ABANUm = String.Empty

        m_DCCIndicator = String.Empty
        m_DCCCustomerCurrency = String.Empty
        m_DCCExponent = String.Empty
        m_DCCRate = String.Empty
        m_DCCCustomerAmount = String.Empty
        m_Modifier = String.Empty

        m_MimeType = String.Empty
        m_CustomerCountry = String.Empty

        m_SaleType = String.Empty

        m_OtherName = String.Empty
        m_PartialAuth = String.Empty
        m_Offline = String.Empty

        m_Amount_Healthcare = String.Empty
        m_Amount_Prescription = String.Empty
        m_Amount_Vision = String.Empty
        m_Amount_Clinic = String.Empty
        m_Amount_Dental = String.Empty

        'LP
        m_LP_BusinessDate = String.Empty
        ' Clearing the master key and reseller ID turns off the conditional client ID replacement
        ' for token enquiries and searches.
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
        ' The last request field reset. The response fields for the loyalty token and store ID
        ' were cleared at the top.
        m_StoreID = String.Empty


    End Sub


    ''' <summary>
    ''' Queues one extra element for the next BuildRitaXML call, after every fixed element. Calls
    ''' add in order and allow duplicate names. The queue is emptied by the next build, whether it
    ''' succeeds or fails, and by Clear(); Clear(True) keeps it. Neither name nor value is checked
    ''' here, so an invalid element name only fails later, when the build returns "0".
    ''' </summary>
    Public Sub SetOtherNVP(XMLTag As String, Value As String)
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "Enter")
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "XMLTag: " & XMLTag)
        ' Only the value's length is logged, not its text; Len gives 0 for Nothing.
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "Value Len: " & Len(Value))

        ' Adds to both lists together so that index i of each still describes the same pair.
        m_XMLTag.Add(XMLTag)
        m_Value.Add(Value)
        ' Raising the index in the same call keeps it equal to both list counts, which the build
        ' loop relies on for its bound.
        i_OtherNVPIndex = i_OtherNVPIndex + 1

        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "m_XMLTag Count: " & m_XMLTag.Count)
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "m_Value Count: " & m_Value.Count)
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "i_OtherNVPIndex: " & i_OtherNVPIndex)
        objLog.LogText("RitaAPI.SetOtherNVP", 2, 2, "Exit")
    End Sub
End Class
End Namespace
'*******************************************************************************
' END FILE: RitaAPI.vb
'*******************************************************************************
