Option Strict On

Imports System.Globalization
Imports SIM.BELTERIX.Configuration

Namespace SIM
Partial Public Class Charge

	''' <summary>
	''' Full card number as held by this class. Callers outside it read it only through GetCard,
	''' which returns it whole or passes it through MaskedCard, depending on two Config checks.
	''' </summary>
	Private m_Card$
	''' <summary>
	''' Port setting read by ValidateCommuncationData. Under IP comm for PCCharge or RiTA_PAYware,
	''' and under TIM passthrough for IPCharge, an empty or Nothing port fails validation.
	''' </summary>
	Private m_Port$
	''' <summary>
	''' Baud setting read by ValidateDeviceData. It must be non-empty, along with m_DataBits and
	''' m_Parity, for the listed Verifone pad models.
	''' </summary>
	Private m_Baud$
	''' <summary>
	''' Cashback amount returned unchanged by GetEnteredCashBack. Its string form is whatever was
	''' stored, with no formatting or engine lookup on the way out.
	''' </summary>
	Private m_EnteredCashback$

    ''' <summary>
    ''' Used only in VerifyProcessorData for the three loss prevention inquiry commands. Together
    ''' with m_LP_MasterResellerID it can stand in for a missing client ID, but only when both are
    ''' non-empty.
    ''' </summary>
    Private m_LP_MasterKey$

#Region "--- Properties ---"

    ''' <summary>
    ''' Sends one receipt line to the pad per call. The text is passed as given, with no wrapping,
    ''' trimming or line-ending handling in this method.
    ''' </summary>
    Public Sub PrintReceipt(ByVal ReceiptLine As String)
        ' The pad is reset after every printed line, so printing several lines resets it between
        ' each one.
        PinPad.PrintData(ReceiptLine)
        Me.PinPad.ResetPinPad("", 1)
    End Sub
    ''' <summary>
    ''' Has no state of its own and forwards the pad's flag, so the result changes only as PinPad
    ''' changes it.
    ''' </summary>
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Return Me.PinPad.IsInitialized
        End Get
    End Property

    ''' <summary>
    ''' The engine test runs on every call against the current m_PaymentEngine. If the engine is
    ''' changed after a transaction, the getter reads the other response object, not the one that
    ''' answered.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetTroutD() As String
        ' In the engine-switched getters, PCCharge reads PCC and every other engine, IPCharge and
        ' RiTA_PAYware alike, reads RiTA. Getters without this test read their one object whatever
        ' the engine is.
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetTroutD = PCC.RespTroutD
        Else
            GetTroutD = RiTA.RespTroutD
        End If
    End Function

    <Ritatoken("Resp")>
    Public Function GetCTroutD() As String
        ' Only IPCharge yields a value here. PCCharge and RiTA_PAYware both get an empty string,
        ' unlike the other switched getters, which send every non-PCCharge engine to RiTA.
        If Me.m_PaymentEngine = PaymentSoftware.IPCharge Then
            GetCTroutD = RiTA.RespCTroutD
        Else
            GetCTroutD = ""
        End If
    End Function

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetResult() As String
        ' Reads the same two fields as GetBatchResult, so under either engine the two methods
        ' return identical text.
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetResult = PCC.RespResult
        Else
            GetResult = RiTA.RespResult
        End If
    End Function

    ''' <summary>
    ''' Unlike most getters here, the result starts as String.Empty and is overwritten only in the
    ''' PCCharge branch.
    ''' </summary>
    Public Function GetReceipt() As String

        Dim lstring As String = String.Empty
        ' Only PCCharge supplies receipt text; every other engine gets String.Empty.
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            lstring = PCC.RespReceipt
        End If
        Return lstring
    End Function

    ''' <summary>
    ''' Under PCCharge, GetBatchStatus returns this same PCC.RespAuth field, so a transaction's auth
    ''' code and a batch status share one value.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetAuthCode() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetAuthCode = PCC.RespAuth
        Else
            GetAuthCode = RiTA.RespAuth
        End If
    End Function

    ''' <summary>
    ''' Both branches read the same fields as GetBatchReference, so the transaction and batch
    ''' reference getters always agree.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetReference() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetReference = PCC.RespReference
        Else
            GetReference = RiTA.RespReference
        End If
    End Function


    ''' <summary>
    ''' The $ type character declares a String return, as on the other $-suffixed functions and
    ''' fields in this class.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetTicket$()
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetTicket = PCC.RespTicket
        Else
            GetTicket = RiTA.RespTicket
        End If
    End Function


    ''' <summary>
    ''' Under PCCharge, PCC.RespInterSeqNum is also what GetBatchBalance returns. Under other
    ''' engines, RiTA.RespInterSeqNum is also what GetBatchInternalSettlementNumber returns.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetIntenalSeqNum$()
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetIntenalSeqNum = PCC.RespInterSeqNum
        Else
            GetIntenalSeqNum = RiTA.RespInterSeqNum
        End If
    End Function

    ''' <summary>
    ''' Engine-switched like GetTroutD. Each branch returns the response object's AVS field
    ''' unchanged.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetAVS$()
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetAVS = PCC.RespAVS
        Else
            GetAVS = RiTA.RespAVS
        End If
    End Function

    ''' <summary>
    ''' Engine-switched. The transaction batch value comes from RespTBatch, a different field from
    ''' the RespBatchNum read by GetBatchNumber.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetTBatch$()
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetTBatch = PCC.RespTBatch
        Else
            GetTBatch = RiTA.RespTBatch
        End If
    End Function

    ''' <summary>
    ''' Under PCCharge this and GetResultCode both read PCC.RespRespCode. Under other engines they
    ''' differ: this reads RiTA.RespRespCode, GetResultCode reads RiTA.RespResultCode.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetRespCode() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetRespCode = PCC.RespRespCode
        Else
            GetRespCode = RiTA.RespRespCode
        End If
    End Function

    ''' <summary>
    ''' Engine-switched. Both branches read the commercial card type field of their response object.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Public Function GetResponseCommercialType() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetResponseCommercialType = PCC.RespResponseCommercialCardType
        Else
            GetResponseCommercialType = RiTA.RespResponseCommercialCardType
        End If
    End Function


    ''' <summary>
    ''' Engine-switched. Each branch returns its object's CVV2 result field as text.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetCVV2() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetCVV2 = PCC.RespCVV2
        Else
            GetCVV2 = RiTA.RespCVV2
        End If
    End Function

    ''' <summary>
    ''' This and the getters below that call only RiTA have no engine test. They return RiTA's field
    ''' even while PCCharge is selected.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetResponseText() As String
        GetResponseText = RiTA.RespText
    End Function

    <Ritatoken("Resp")>
    Function GetTermStatus() As String
        GetTermStatus = RiTA.RespTermStatus
    End Function


    <Ritatoken("Resp")>
    Function GetTransSeqNum() As String
        GetTransSeqNum = RiTA.RespTransSeqNum
    End Function


    <Ritatoken("Resp")>
    Function GetTraceCode() As String
        GetTraceCode = RiTA.RespTraceCode
    End Function


    <Ritatoken("Resp")>
    Function GetBatchTraceID() As String
        GetBatchTraceID = RiTA.RespBatchTraceID
    End Function


    ''' <summary>
    ''' Reads RiTA.RespBatchNum with no engine test. Under PCCharge it can differ from
    ''' GetBatchNumber, which then reads PCC.RespBatchNum.
    ''' </summary>
    Function GetBatchNum() As String
        GetBatchNum = RiTA.RespBatchNum
    End Function


    <Ritatoken("Resp")>
    Function GetPaymentMedia() As String
        GetPaymentMedia = RiTA.RespPaymentMedia
    End Function

    ''' <summary>
    ''' This and the next few loss prevention getters read RiTA properties that lack the Resp prefix
    ''' used by the other response fields.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetLPToken() As String
        GetLPToken = RiTA.LPToken
    End Function

    <Ritatoken("Resp")>
    Function GetLPVSPTRXID() As String
        GetLPVSPTRXID = RiTA.LPVSPTRXID
    End Function

    <Ritatoken("Resp")>
    Function GetLPVSPCode() As String
        GetLPVSPCode = RiTA.LPVSPCode
    End Function

    <Ritatoken("Resp")>
    Function GetLPVSPResultDesc() As String
        GetLPVSPResultDesc = RiTA.LPVSPResultDesc
    End Function

    ''' <summary>
    ''' Returns RiTA.ResyncKey as text; nothing here checks or uses the value.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetResyncKey() As String
        GetResyncKey = RiTA.ResyncKey
    End Function

    ''' <summary>
    ''' Balance is returned as RiTA holds it, as a string, with no numeric parsing or formatting.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetPreviousBalance() As String
        GetPreviousBalance = RiTA.PreviousBalance
    End Function

    ''' <summary>
    ''' The only Boolean response getter in this class; every other response value is returned as a
    ''' string.
    ''' </summary>
    <Ritatoken("Resp")>
    Function IsDuplicate() As Boolean
        ' PCCharge never reports a duplicate; only RiTA can set this.
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            IsDuplicate = False
        Else
            IsDuplicate = RiTA.IsDuplicate
        End If

    End Function

    ''' <summary>
    ''' Reward text, ID and amount come from three separate RiTA fields. This class never checks
    ''' them against each other.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetRewardReceiptText() As String
        GetRewardReceiptText = RiTA.RespRewardReceiptText
    End Function

    <Ritatoken("Resp")>
    Function GetRewardID() As String
        GetRewardID = RiTA.RespRewardID
    End Function

    <Ritatoken("Resp")>
    Function GetRewardAmount() As String
        GetRewardAmount = RiTA.RespRewardAmount
    End Function

    ''' <summary>
    ''' Read from RiTA.LocalLockAmount, which, like the LP fields, has no Resp prefix.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetLocalLockAmount() As String
        GetLocalLockAmount = RiTA.LocalLockAmount
    End Function

    ''' <summary>
    ''' This and the getters below that call only PCC read PCC whatever engine is selected, so under
    ''' RiTA-based engines they return PCC's state.
    ''' </summary>
    <Pcctoken("Resp")>
    Public Function GetUser() As String
        GetUser = PCC.RespUser
    End Function

    <Pcctoken("Resp")>
    Function GetMerchant() As String
        GetMerchant = PCC.RespMerchant
    End Function


    ''' <summary>
    ''' Credit and debit available balances come from two separate PCC fields; no engine test.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetCCAvailBalance() As String
        GetCCAvailBalance = PCC.RespCCAvailBalance
    End Function


    <Pcctoken("Resp")>
    Function GetDCAvailBalance() As String
        GetDCAvailBalance = PCC.RespDCAvailBalance
    End Function


    ''' <summary>
    ''' Returns PCC's additional text field unchanged.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetAddText1() As String
        GetAddText1 = PCC.RespAddText1
    End Function

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetRestrictCode() As String
        ' Reads PCC whatever engine is selected.
        GetRestrictCode = PCC.RespRestrictCode
    End Function

    ''' <summary>
    ''' Under PCCharge, PCC.RespTDate also feeds GetBatchError.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetTDate() As String
        GetTDate = PCC.RespTDate
    End Function

    <Pcctoken("Resp")>
    Function GetTitem() As String
        GetTitem = PCC.RespTItem
    End Function

    <Pcctoken("Resp")>
    Function GetTransactionReferenceNumber() As String
        GetTransactionReferenceNumber = PCC.RespTransactionReferenceNumber
    End Function

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetCommandType() As String
        ' This resolves to an overload of GetCommandType that takes a Command and describes
        ' m_Command; it is not a call back into this method.
        GetCommandType = GetCommandType(m_Command)
    End Function

    ''' <summary>
    ''' Uses Return instead of assigning to the function name. Both forms give the same result.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetTraceNumber() As String
        Return PCC.RespTraceNum
    End Function

    ''' <summary>
    ''' Under PCCharge, PCC.RespTransNum is also GetBatchInternalSettlementNumber's value.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetTransNum() As String
        GetTransNum = PCC.RespTransNum
    End Function

    ''' <summary>
    ''' Under PCCharge, PCC.RespTICode is also GetBatchCount's value.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetTICode() As String
        GetTICode = PCC.RespTICode
    End Function

    <Pcctoken("Resp")>
    Function GetIND() As String
        GetIND = PCC.RespIND
    End Function

    <Pcctoken("Resp")>
    Function GetMSI() As String
        GetMSI = PCC.RespMSI
    End Function

    ''' <summary>
    ''' PCC.RespRET is also what GetNumberOfBatches returns, under every engine.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetRET() As String
        GetRET = PCC.RespRET
    End Function

    <Pcctoken("Resp")>
    Function GetPEM() As String
        GetPEM = PCC.RespPEM
    End Function

    <Pcctoken("Resp")>
    Function GetTIM() As String
        GetTIM = PCC.RespTIM
    End Function

    <Pcctoken("Resp")>
    Function GetACI() As String
        GetACI = PCC.RespACI
    End Function

    <Pcctoken("Resp")>
    Function GetREC() As String
        GetREC = PCC.RespREC
    End Function


    ''' <summary>
    ''' The method name differs from the field it reads, RespResponsePurchaseCardType.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetPCard() As String
        GetPCard = PCC.RespResponsePurchaseCardType
    End Function


    ''' <summary>
    ''' Gratuity and estimated gratuity are separate PCC fields, both read without an engine test.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetGratuityAmount() As String
        GetGratuityAmount = PCC.RespGratuityAmount
    End Function


    <Pcctoken("Resp")>
    Function GetEstGratuityAmount() As String
        GetEstGratuityAmount = PCC.RespEstGratuityAmount
    End Function


    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetResultCode() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            ' Under PCCharge this returns the same RespRespCode field as GetRespCode.
            GetResultCode = PCC.RespRespCode
        Else
            GetResultCode = RiTA.RespResultCode
        End If
    End Function

    ''' <summary>
    ''' Reads PCC with no engine test, like the other PCC-only getters around it.
    ''' </summary>
    Function GetNetID() As String
        GetNetID = PCC.RespNetID
    End Function

    ''' <summary>
    ''' This and the next three getters return PCC fields with no engine test.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetAuthSrcCode() As String
        GetAuthSrcCode = PCC.RespAuthSrcCode
    End Function

    <Pcctoken("Resp")>
    Function GetCardIDCode() As String
        GetCardIDCode = PCC.RespCardIDCode
    End Function

    <Pcctoken("Resp")>
    Function GetAcctDataSrc() As String
        GetAcctDataSrc = PCC.RespAcctDataSrc
    End Function

    <Pcctoken("Resp")>
    Function GetECommGoodsInd() As String
        GetECommGoodsInd = PCC.RespECommGoodsInd
    End Function


    ''' <summary>
    ''' Switches on the engine although only the RiTA attribute is applied. Under PCCharge it reads
    ''' PCC.RespResult, the same as GetResult.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetBatchResult() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchResult = PCC.RespResult
        Else
            GetBatchResult = RiTA.RespResult
        End If
    End Function

    ''' <summary>
    ''' First and last sequence values come from two RiTA fields, read without an engine test.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetTransSeqFirst() As String
        GetTransSeqFirst = RiTA.RespTransSeqFirst
    End Function

    <Ritatoken("Resp")>
    Function GetTransSeqLast() As String
        GetTransSeqLast = RiTA.RespTransSeqLast
    End Function

    ''' <summary>
    ''' Under PCCharge the batch getters reuse transaction response fields. Balance is
    ''' RespInterSeqNum, count is RespTICode, settlement number is RespTransNum, error is RespTDate
    ''' and status is RespAuth, and GetNumberOfBatches reads RespRET. Changing any of those PCC
    ''' fields also changes the batch results.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Function GetBatchBalance() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchBalance = PCC.RespInterSeqNum
        Else
            GetBatchBalance = RiTA.RespBatchBalance
        End If

    End Function

    ''' <summary>
    ''' Under PCCharge this batch getter reads a batch-named field, PCC.RespBatchNum, instead of
    ''' reusing a transaction field.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetBatchNumber() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchNumber = PCC.RespBatchNum
        Else
            GetBatchNumber = RiTA.RespBatchNum
        End If
    End Function

    <Ritatoken("Resp"), Pcctoken("Resp")>
    Function GetBatchCount() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchCount = PCC.RespTICode
        Else
            GetBatchCount = RiTA.RespBatchCount
        End If
    End Function

    ''' <summary>
    ''' Under other engines this reads RiTA.RespInterSeqNum, the same value GetIntenalSeqNum
    ''' returns.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Function GetBatchInternalSettlementNumber() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchInternalSettlementNumber = PCC.RespTransNum
        Else
            GetBatchInternalSettlementNumber = RiTA.RespInterSeqNum
        End If

    End Function

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetBatchReference() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchReference = PCC.RespReference
        Else
            GetBatchReference = RiTA.RespReference
        End If
    End Function

    ''' <summary>
    ''' Under other engines the batch error is RiTA.RespErrSeqNum, a field no other getter here
    ''' reads.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetBatchError() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchError = PCC.RespTDate
        Else
            GetBatchError = RiTA.RespErrSeqNum
        End If
    End Function

    ''' <summary>
    ''' Under other engines the status is RiTA.RespResultCode, so it matches GetResultCode.
    ''' </summary>
    <Ritatoken("Resp"), Pcctoken("Resp")>
    Public Function GetBatchStatus() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetBatchStatus = PCC.RespAuth
        Else
            GetBatchStatus = RiTA.RespResultCode
        End If

    End Function

    ''' <summary>
    ''' Has no engine test and no attribute. It returns PCC.RespRET under every engine, the same
    ''' value as GetRET.
    ''' </summary>
    Public Function GetNumberOfBatches() As String
        GetNumberOfBatches = PCC.RespRET
    End Function

    ''' <summary>
    ''' Returns the shared g_ErrorCode. In this file only VerifyAmountFormat's catch sets it, to 20.
    ''' Reading it does not clear it, so a stale code can remain after a later success.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return g_ErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Paired with ErrorCode. VerifyAmountFormat's catch sets it to the exception message.
    ''' </summary>
    Public ReadOnly Property ErrorDescription() As String
        Get
            Return g_ErrorDesc
        End Get
    End Property

    ''' <summary>
    ''' A read-only property named like a method. It returns m_Member unchanged.
    ''' </summary>
    Public ReadOnly Property GetMember() As String
        Get
            GetMember = m_Member
        End Get
    End Property

    ''' <summary>
    ''' Private, so track data goes out only through code inside the class. It is returned with no
    ''' masking, unlike GetCard.
    ''' </summary>
    Private ReadOnly Property GetTrackData() As String
        Get
            GetTrackData = m_Track
        End Get
    End Property

    ''' <summary>
    ''' The expiry date is returned as stored, with no masking or formatting.
    ''' </summary>
    Public ReadOnly Property GetExpDate() As String
        Get
            GetExpDate = m_Expdate
        End Get
    End Property

    Public ReadOnly Property GetCard() As String
        Get
            ' The full number is returned only when Config reports VF brands and the card falls in
            ' an unmasked BIN range. Otherwise the caller gets MaskedCard's output.
            If Config.isVFBrands() AndAlso Config.UnmaskedBinRange(m_Card) Then
                Return m_Card
            Else
                ' Reached when either Config check is False, so a non-VF-brands configuration
                ' always gets masked output.
                Return MaskedCard(m_Card)
            End If
        End Get
    End Property

    Public ReadOnly Property GetXMLResponse() As String
        Get
            ' Both XML properties pass the stored text through objLog.MaskRequest, so
            ' m_XMLResponse and m_XMLRequest never leave through them unmasked.
            GetXMLResponse = objLog.MaskRequest(m_XMLResponse)
        End Get
    End Property

    ''' <summary>
    ''' Uses Return instead of assignment, but masks the same way as GetXMLResponse.
    ''' </summary>
    Public ReadOnly Property GetXMLRequest() As String
        Get
            Return objLog.MaskRequest(m_XMLRequest)
        End Get
    End Property

    ''' <summary>
    ''' This run of count and total-amount getters all read PCC fields without an engine test and
    ''' return them as text.
    ''' </summary>
    Function GetActivationCount() As String
        GetActivationCount = PCC.RespActivationCount
    End Function


    Function GetActivationTotalAmount() As String
        GetActivationTotalAmount = PCC.RespActivationTotalAmount
    End Function

    Function GetAddPointsCount() As String
        GetAddPointsCount = PCC.RespAddPointsCount
    End Function

    Function GetAddPointsTotalAmount() As String
        GetAddPointsTotalAmount = PCC.RespAddPointsTotalAmount
    End Function


    Function GetAddValueCount() As String
        GetAddValueCount = PCC.RespAddValueCount
    End Function

    Function GetAddValueTotalAmount() As String
        GetAddValueTotalAmount = PCC.RespAddValueTotalAmount
    End Function

    ''' <summary>
    ''' Amount due comes straight from PCC, with no engine test and no arithmetic here.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetAmountDue() As String
        GetAmountDue = PCC.RespAmountDue
    End Function

    ''' <summary>
    ''' Switches on the engine although only the PCC attribute is applied. Non-PCCharge engines read
    ''' RiTA.RespAuthAmount.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetAuthAmount() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetAuthAmount = PCC.RespAuthAmount
        Else
            GetAuthAmount = RiTA.RespAuthAmount
        End If
    End Function

    Function GetBalanceTransferCount() As String
        GetBalanceTransferCount = PCC.RespBalanceTransferCount
    End Function

    Function GetBalanceTransferTotalAmount() As String
        GetBalanceTransferTotalAmount = PCC.RespBalanceTransferTotalAmount
    End Function

    Function GetCreditCount() As String
        GetCreditCount = PCC.RespCreditCount
    End Function

    Function GetCreditTotalAmount() As String
        GetCreditTotalAmount = PCC.RespCreditTotalAmount
    End Function


    ''' <summary>
    ''' Gift card balance and gift PIN come from PCC only, with no engine test.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetGiftCardBalance() As String
        GetGiftCardBalance = PCC.RespGiftCardBalance
    End Function

    <Pcctoken("Resp")>
    Function GetGiftPin() As String
        GetGiftPin = PCC.RespGiftPin
    End Function

    Function GetPointsCount() As String
        GetPointsCount = PCC.RespPointsCount
    End Function

    Function GetPointsTotalAmount() As String
        GetPointsTotalAmount = PCC.RespPointsTotalAmount
    End Function

    ''' <summary>
    ''' Processor response code from PCC, separate from RespRespCode read by GetRespCode.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetProcRespCode() As String
        GetProcRespCode = PCC.RespProcRespCode
    End Function

    Function GetSaleCount() As String
        GetSaleCount = PCC.RespSaleCount
    End Function

    Function GetSaleTotalAmount() As String
        GetSaleTotalAmount = PCC.RespSaleTotalAmount
    End Function

    Function GetTipCount() As String
        GetTipCount = PCC.RespTipCount
    End Function

    Function GetTipTotalAmount() As String
        GetTipTotalAmount = PCC.RespTipTotalAmount
    End Function

    ''' <summary>
    ''' A single PCC date-time field, unlike the separate RiTA date and time getters below.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetTransDateTime() As String
        GetTransDateTime = PCC.RespTransDateTime
    End Function

    Function GetVoidBalance() As String
        GetVoidBalance = PCC.RespVoidBalance
    End Function

    Function GetVoidCount() As String
        GetVoidCount = PCC.RespVoidCount
    End Function

    Function GetVoidTotalAmount() As String
        GetVoidTotalAmount = PCC.RespVoidTotalAmount
    End Function

    ''' <summary>
    ''' Returns PCC.RespLevel unchanged.
    ''' </summary>
    <Pcctoken("Resp")>
    Function GetLevel() As String
        GetLevel = PCC.RespLevel
    End Function

    Function GetPreAuthCount() As String
        GetPreAuthCount = PCC.RespPreAuthCount
    End Function

    Function GetPreAuthTotalAmount() As String
        GetPreAuthTotalAmount = PCC.RespPreAuthTotalAmount
    End Function

    Function GetPostAuthTotalAmount() As String
        GetPostAuthTotalAmount = PCC.RespPostAuthTotalAmount
    End Function

    Function GetPostAuthCount() As String
        GetPostAuthCount = PCC.RespPostAuthCount
    End Function

    ''' <summary>
    ''' The issuance, deactivate, balance adjust, merge, lost-stolen, cashout and reactivate pairs
    ''' each read a count and a total from PCC, with no engine test.
    ''' </summary>
    Function GetIssuanceCount() As String
        GetIssuanceCount = PCC.RespIssuanceCount
    End Function

    Function GetIssuanceTotalAmount() As String
        GetIssuanceTotalAmount = PCC.RespIssuanceTotalAmount
    End Function

    Function GetDeactivateCount() As String
        GetDeactivateCount = PCC.RespDeactivateCount
    End Function

    Function GetDeactivateTotalAmount() As String
        GetDeactivateTotalAmount = PCC.RespDeactivateTotalAmount
    End Function

    Function GetBalanceAdjustCount() As String
        GetBalanceAdjustCount = PCC.RespBalanceAdjustCount
    End Function

    Function GetBalanceAdjustTotalAmount() As String
        GetBalanceAdjustTotalAmount = PCC.RespBalanceAdjustTotalAmount
    End Function


    Function GetBalanceMergeCount() As String
        GetBalanceMergeCount = PCC.RespBalanceMergeCount
    End Function

    Function GetBalanceMergeTotalAmount() As String
        GetBalanceMergeTotalAmount = PCC.RespBalanceMergeTotalAmount
    End Function


    Function GetReportLostStolenCount() As String
        GetReportLostStolenCount = PCC.RespReportLostStolenCount
    End Function

    Function GetReportLostStolenTotalAmount() As String
        GetReportLostStolenTotalAmount = PCC.RespReportLostStolenTotalAmount
    End Function

    Function GetCashoutCount() As String
        GetCashoutCount = PCC.RespCashoutCount
    End Function

    Function GetCashoutTotalAmount() As String
        GetCashoutTotalAmount = PCC.RespCashoutTotalAmount
    End Function

    Function GetReactivateCount() As String
        GetReactivateCount = PCC.RespReactivateCount
    End Function

    Function GetReactivateTotalAmount() As String
        GetReactivateTotalAmount = PCC.RespReactivateTotalAmount
    End Function

    ''' <summary>
    ''' This run of RiTA getters returns response fields unchanged and does not look at
    ''' m_PaymentEngine.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetPyRespCode() As String
        GetPyRespCode = RiTA.RespPyRespCode
    End Function

    <Ritatoken("Resp")>
    Function GetAvailBalance() As String
        GetAvailBalance = RiTA.RespAvailBalance
    End Function

    <Ritatoken("Resp")>
    Function GetApprovedAmount() As String
        GetApprovedAmount = RiTA.RespApprovedAmount
    End Function

    <Ritatoken("Resp")>
    Function GetDiffDueAmount() As String
        GetDiffDueAmount = RiTA.RespDiffDueAmount
    End Function

    <Ritatoken("Resp")>
    Function GetOrigTransAmount() As String
        GetOrigTransAmount = RiTA.RespOrigTransAmount
    End Function

    <Ritatoken("Resp")>
    Function GetAuthRespCode() As String
        GetAuthRespCode = RiTA.RespAuthRespCode
    End Function

    ''' <summary>
    ''' Local date and time are separate fields from the RespTransDate and RespTransTime read just
    ''' below. The class never combines or converts them.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetLCLTransDate() As String
        GetLCLTransDate = RiTA.RespLCLTransDate
    End Function

    <Ritatoken("Resp")>
    Function GetLCLTransTime() As String
        GetLCLTransTime = RiTA.RespLCLTransTime
    End Function

    <Ritatoken("Resp")>
    Function GetTransDate() As String
        GetTransDate = RiTA.RespTransDate
    End Function

    <Ritatoken("Resp")>
    Function GetTransTime() As String
        GetTransTime = RiTA.RespTransTime
    End Function

    <Ritatoken("Resp")>
    Function GetAcctCurrencyCode() As String
        GetAcctCurrencyCode = RiTA.RespAcctCurrencyCode
    End Function

    ''' <summary>
    ''' Returns RiTA.RespAcctNum as held. Unlike GetCard, this getter applies no masking.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetAcctNum() As String
        GetAcctNum = RiTA.RespAcctNum
    End Function

    <Ritatoken("Resp")>
    Function GetTransAmount() As String
        GetTransAmount = RiTA.RespTransAmount
    End Function

    <Ritatoken("Resp")>
    Function GetTraceAuditNum() As String
        GetTraceAuditNum = RiTA.RespTraceAuditNum
    End Function

    <Ritatoken("Resp")>
    Function GetCardBal() As String
        GetCardBal = RiTA.RespCardBal
    End Function

    <Ritatoken("Resp")>
    Function GetInvNum() As String
        GetInvNum = RiTA.RespInvNum
    End Function

    <Ritatoken("Resp")>
    Function GetStoreDivNum() As String
        GetStoreDivNum = RiTA.RespStoreDivNum
    End Function

    <Ritatoken("Resp")>
    Function GetTransCurrencyCode() As String
        GetTransCurrencyCode = RiTA.RespTransCurrencyCode
    End Function

    ''' <summary>
    ''' Remaining balance, card balance and available balance are three distinct RiTA fields, each
    ''' with its own getter.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetRemainingBalance() As String
        GetRemainingBalance = RiTA.RespRemainingBalance
    End Function

    ''' <summary>
    ''' This and the next four getters read RiTA with no engine test and no attribute.
    ''' </summary>
    Function GetTransConversionRate() As String
        GetTransConversionRate = RiTA.RespTransConversionRate
    End Function

    Function GetSVSMerchNum() As String
        GetSVSMerchNum = RiTA.RespSVSMerchNum
    End Function

    Function GetProcessingCode() As String
        GetProcessingCode = RiTA.RespProcessingCode
    End Function

    Function GetTransactionCode() As String
        GetTransactionCode = RiTA.RespTransactionCode
    End Function

    Function GetAmountBalance() As String
        GetAmountBalance = RiTA.RespAmountBalance
    End Function

    ''' <summary>
    ''' One of the few switched getters outside the core transaction set. Both engines supply a food
    ''' stamp balance field.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetFoodStampAvailBalance() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetFoodStampAvailBalance = PCC.RespFoodStampAvailBalance
        Else
            GetFoodStampAvailBalance = RiTA.RespFoodStampAvailBalance
        End If
    End Function

    ''' <summary>
    ''' Switched the same way as GetFoodStampAvailBalance.
    ''' </summary>
    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetCashBenefitsAvailBalance() As String
        If Me.m_PaymentEngine = PaymentSoftware.PCCharge Then
            GetCashBenefitsAvailBalance = PCC.RespCashBenefitsAvailBalance
        Else
            GetCashBenefitsAvailBalance = RiTA.RespCashBenefitsAvailBalance
        End If
    End Function

    ''' <summary>
    ''' Forwards to PinPad on each read. The signature data is not cached in this class.
    ''' </summary>
    Public ReadOnly Property GetSignatureData() As String
        Get
            GetSignatureData = Me.PinPad.GetSignatureData
        End Get
    End Property

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetEnteredCashBack() As String
        ' Returns the value stored in m_EnteredCashback, not a field of the PCC or RiTA response.
        ' The same holds for the tip amount below.
        GetEnteredCashBack = m_EnteredCashback
    End Function

    <Ritatoken("Resp"), Pcctoken("Resp")>
    Function GetEnteredTipAmount() As String
        GetEnteredTipAmount = m_EnteredTipAmount
    End Function

    <Pcctoken("Resp"), Ritatoken("Resp")>
    Function GetNewTotalAmount() As String
        ' The total is formatted to two decimals, so 12.5 becomes "12.50". For a numeric total
        ' this custom format uses the current culture's separator, giving "12,50" under a comma
        ' culture.
        GetNewTotalAmount = CalculateTransactionTotal().ToString("0.00")
    End Function

    ''' <summary>
    ''' Returns the settlement detail text as RiTA holds it, with no parsing.
    ''' </summary>
    Function GetSettlementDetails() As String
        GetSettlementDetails = RiTA.RespSettlementDetail
    End Function

    ''' <summary>
    ''' Return check fee and note come from PCC with no engine test.
    ''' </summary>
    Function GetReturnCheckFee() As String
        GetReturnCheckFee = PCC.RespReturnCheckFee
    End Function


    Function GetReturnCheckNote() As String
        GetReturnCheckNote = PCC.RespReturnCheckNote
    End Function


    ''' <summary>
    ''' The DCC values are returned as separate strings. The exponent and rate are not applied to
    ''' any amount here.
    ''' </summary>
    Function GetDCCMerchantCurrency() As String
        GetDCCMerchantCurrency = RiTA.RespDCCMerchantCurrency
    End Function

    Function GetDCCCustomerCurrency() As String
        GetDCCCustomerCurrency = RiTA.RespDCCCustomerCurrency
    End Function

    Function GetDCCExponent() As String
        GetDCCExponent = RiTA.RespDCCExponent
    End Function

    Function GetDCCRate() As String
        GetDCCRate = RiTA.RespDCCRate
    End Function

    Function GetDCCCustomerAmount() As String
        GetDCCCustomerAmount = RiTA.RespDCCCustomerAmount
    End Function
    Function GetDCCUpdateDetails() As String
        GetDCCUpdateDetails = RiTA.RespDCCUpdateDetail
    End Function

    ''' <summary>
    ''' Returns RiTA's echoed decline code unchanged.
    ''' </summary>
    Function GetEchoDeclineCode() As String
        GetEchoDeclineCode = RiTA.RespEchoDeclineCode
    End Function

    ''' <summary>
    ''' Returns the device key from the RiTA response. This is separate from the DeviceKey property
    ''' and the m_DeviceKey field checked in VerifyProcessorData.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetDeviceKey() As String
        GetDeviceKey = RiTA.RespDeviceKey
    End Function
    ''' <summary>
    ''' Client ID, status and terminal name come from the RiTA response, not from the m_ClientID
    ''' setting validated below.
    ''' </summary>
    Function GetClientID() As String
        GetClientID = RiTA.RespClientID
    End Function
    Function GetStatus() As String
        GetStatus = RiTA.RespStatus
    End Function

    Function GetTerminalName() As String
        GetTerminalName = RiTA.RespTerminalName
    End Function

    ''' <summary>
    ''' Loyalty token ID and store ID read RiTA only.
    ''' </summary>
    <Ritatoken("Resp")>
    Function GetLoyaltyTokenID() As String
        GetLoyaltyTokenID = RiTA.RespLoyaltyTokenID
    End Function

    <Ritatoken("Resp")>
    Function GetStoreID() As String
        GetStoreID = RiTA.RespStoreID
    End Function


#End Region

#Region "--- Validations ---"

    ''' <summary>
    ''' Returns True when the amount holds only numeric characters, at most one "." (the separator
    ''' the host and Val read, whatever the culture), and two digits right after it when there is
    ''' one. The amount is logged before any check.
    ''' </summary>
    Private Function VerifyAmountFormat(ByVal amount As String) As Boolean

        objLog.LogText("VerifyAmt", 2, 2, "Verify Amount.  Amount: " & amount)

        ' The same variable walks both the full amount and the two characters after the ".".
        Dim tempChar As Char
        ' Acts as a fail flag. Any increment makes the check after the inner test return False for
        ' the current character.
        Dim counter As Integer = 0
        ' The invariant separator is always ".", so CChar of it is that single character under
        ' every current culture.
        Dim sDecimalSeparator As String = NumberFormatInfo.InvariantInfo.NumberDecimalSeparator

        Try
            ' Any character that is neither numeric nor the invariant decimal separator "." fails
            ' at once. Char.IsNumber accepts every Unicode numeric character, not
            ' only 0 to 9.
            For Each tempChar In amount
                If Not Char.IsNumber(tempChar) Then
                    If tempChar = CChar(sDecimalSeparator) Then
                        Dim decimalCount As Integer = 0
                        ' Separators are counted across the whole string each time one is met. A
                        ' second separator therefore fails the amount at the first one: "1.2.3"
                        ' returns False on reaching the first ".".
                        For Each tempval As Char In amount
                            If tempval = CChar(sDecimalSeparator) Then
                                decimalCount += 1
                            End If
                        Next
                        If decimalCount > 1 Then
                            counter += 1
                        End If
                    Else
                        counter += 1
                    End If
                End If
                ' Checked after every character, so "12a4" returns False on reaching "a" and the
                ' rest is not scanned.
                If counter > 0 Then Return False
            Next

            ' A whole amount with no "." has no cents to check, so "5" and "1234" both pass.
            Dim index As Int32 = amount.IndexOf(".")
            If index < 0 Then Return True

            ' Exactly two characters after the first "." are checked, and anything after them is
            ' not. "12.34" checks "34" and "1.234" checks "23". For "12.3" or "12." fewer than two
            ' characters remain, so Substring throws and the catch returns False.
            Dim tempstr As String = amount.Substring(index + 1, 2)
            For Each tempChar In tempstr
                If Not Char.IsNumber(tempChar) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            ' Only this path sets g_ErrorCode to 20 and fills g_ErrorDesc. A plain False return
            ' leaves the earlier ErrorCode and ErrorDescription in place. A Nothing amount ends up
            ' here from the For Each.
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("VerifyAmt", 0, 0, "Exception: " & ex.Message)
            Return False
        End Try

        ' Reached only when the first loop passed and the two characters after the "." are
        ' numeric, for example "0.99" or "1000.00".
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when the selected engine lacks a required connection setting. Engines and
    ''' comm types not listed below pass without checks.
    ''' </summary>
    Private Function ValidateCommuncationData() As Boolean

        ' Entry and exit are logged at level 2. Each failure is logged at level 0 with its reason
        ' before returning.
        objLog.LogText("VerifyComm", 2, 2, "Verify Communication Data Enter")

        Select Case (m_PaymentEngine)

            ' PCCharge and RiTA_PAYware share the same rules. Comm types other than IP and URL
            ' fall through the inner Select and pass.
            Case PaymentSoftware.PCCharge, Charge.PaymentSoftware.RiTA_PAYware
                Select Case (Me.m_CommType)
                    Case CommType.IP

                        objLog.LogText("VerifyComm", 2, 2, "Communication: IP")

                        ' VB string "=" treats Nothing as equal to String.Empty, so an unset IP or
                        ' port fails here too. Both sides of Or are always evaluated.
                        If (m_IPAddress = String.Empty) Or (m_Port = String.Empty) Then
                            objLog.LogText("VerifyComm", 0, 0, "IP or Port Empty. IP: " & m_IPAddress & ", Port : " & m_Port)
                            Return (False)
                        End If

                    ' URL is refused for PCCharge and RiTA_PAYware even when m_URL is set.
                    Case CommType.URL
                        objLog.LogText("VerifyComm", 0, 0, "HTTP Post is not supported by PCCharge or RiTA")
                        Return (False)
                End Select
            ' IPCharge checks depend first on b_UseTIMPassthrough and only then on m_CommType.
            Case Charge.PaymentSoftware.IPCharge

                ' TIM passthrough needs both IP and port, whatever m_CommType says.
                If (b_UseTIMPassthrough) Then

                    If (m_IPAddress = String.Empty) Or (m_Port = String.Empty) Then
                        objLog.LogText("VerifyComm", 0, 0, "IP or Port Empty. IP: " & m_IPAddress & ", Port : " & m_Port)
                        Return (False)
                    End If

                Else

                    Select Case (m_CommType)
                        ' IPCharge over IP without passthrough needs no further settings here.
                        Case CommType.IP
                        ' For IPCharge over URL, only m_URL is required; IP address and port are
                        ' not checked on this path.
                        Case CommType.URL

                            If (m_URL = String.Empty) Then
                                objLog.LogText("VerifyComm", 0, 0, "URL is empty.  URL: " & m_URL)
                                Return (False)
                            End If

                    End Select

                End If

        End Select

        ' Logged only when no branch returned False, so this entry marks a passed check.
        objLog.LogText("VerifyComm", 2, 2, "Verify Communication Data Exit")

        Return (True)

    End Function

    ''' <summary>
    ''' Returns False only when one of the listed Verifone pads lacks baud, data bits or parity. The
    ''' result comes from m_Device and those three strings alone.
    ''' </summary>
    Private Function ValidateDeviceData() As Boolean

        objLog.LogText("VerifyDevice", 2, 2, "Verify Device Data Enter")

        Select Case (Me.m_Device)

            ' Only these pads need baud, data bits and parity; every other device passes
            ' unchecked.
            Case DeviceType.ppdVerifone_1000, DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet, DeviceType.ppdVerifone_VSP200, DeviceType.ppdVerifone_Vx700

                ' Or evaluates all three comparisons. One empty value among the three is enough to
                ' fail.
                If (m_Baud = String.Empty) Or _
                   (m_DataBits = String.Empty) Or _
                   (m_Parity = String.Empty) Then

                    ' The device is logged as its numeric enum value.
                    objLog.LogText("VerifyDevice", 0, 0, "Insufficient device data supplied for device : " & CInt(Me.m_Device))
                    Return (False)

                End If

            ' Any other device value, including unlisted Verifone models, passes with no device
            ' settings required.
            Case Else

        End Select

        objLog.LogText("VerifyDevice", 2, 2, "Verify Device Data Exit")

        Return (True)

    End Function

    ''' <summary>
    ''' PCCharge has no case here, so it always passes this check.
    ''' </summary>
    Private Function VerifyProcessorData() As Boolean

        ' Only RiTA_PAYware and IPCharge have cases; every other engine goes straight to the exit
        ' log and True.
        objLog.LogText("VerifyProc", 2, 2, "Verify Processor Enter")

        Select Case (m_PaymentEngine)

            Case Charge.PaymentSoftware.RiTA_PAYware
                ' RiTA_PAYware needs client ID, user ID and password all set, whatever the
                ' command.
                If (m_ClientID = String.Empty) Or (m_UserID = String.Empty) Or (m_UserPW = String.Empty) Then
                    objLog.LogText("VerifyProc", 0, 0, "Incomplete Client Information")
                    Return (False)
                End If

            Case Charge.PaymentSoftware.IPCharge
                ' Branch order matters. Admin setup, the loss prevention commands and Last_Tran
                ' are matched before the final credential check, so they never reach it. Token
                ' registration and export pass with no checks.
                If (m_Command = Charge.Command.Admin_Setup_Request_V2) Then
                    If (m_ClientID = String.Empty) Then
                        objLog.LogText("VerifyProc", 0, 0, "Incomplete Client Information")
                        Return (False)
                    End If

                ElseIf (m_Command = Charge.Command.Loss_Prevention_Token_Inquiry Or _
                        m_Command = Charge.Command.Loss_Prevention_Token_Registration_Inquiry Or _
                        m_Command = Charge.Command.Loss_Prevention_Token_Summary) Then
                    ' Check for the Master Reseller Information IF Present, allow a blank Client ID.  
                    If ((String.IsNullOrEmpty(m_LP_MasterKey) Or String.IsNullOrEmpty(m_LP_MasterResellerID)) And (String.IsNullOrEmpty(m_ClientID))) Then
                        ' Reached when the client ID is blank and at least one master value is
                        ' blank. A client ID on its own, or both master values, is enough.
                        objLog.LogText("VerifyProc", 0, 0, "Incomplete Client Information")
                        Return (False)
                    End If

                ElseIf (m_Command = Charge.Command.Loss_Prevention_Token_Registration Or _
                        m_Command = Charge.Command.Loss_Prevention_Token_Export) Then
                ElseIf (m_Command = Charge.Command.Last_Tran) Then
                    ' Reads the DeviceKey property, not the m_DeviceKey field the final branch
                    ' checks.
                    If String.IsNullOrEmpty(m_ClientID) Or String.IsNullOrEmpty(Me.DeviceKey) Then
                        objLog.LogText("VerifyProc", 0, 0, "Incomplete Client Information")
                        Return (False)
                    End If

                ElseIf ((m_ClientID = String.Empty) Or (m_UserID = String.Empty) Or (m_UserPW = String.Empty)) AndAlso (m_DeviceKey = String.Empty) Then
                    ' For other IPCharge commands a set m_DeviceKey is enough on its own. Without
                    ' it, client ID, user ID and password must all be set.
                    objLog.LogText("VerifyProc", 0, 0, "Incomplete Client Information")
                    Return (False)
                End If


        End Select

        ' Logged only on the success path. Each failure above logs its own level 0 entry instead.
        objLog.LogText("VerifyProc", 2, 2, "Verify Device Data Exit")

        Return (True)

    End Function


#End Region

End Class
End Namespace
