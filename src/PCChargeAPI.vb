Imports System.IO
Imports System.Xml
Imports System.Text

'*******************************************************************************
' FILE: PCChargeAPI.vb
'*******************************************************************************

Namespace SIM
''' <summary>
''' Holds one request's input fields and the last reply's output fields for the PCCharge engine's
''' XML interface, as RitaAPI does for RiTA. The cycle is: set the request properties, call
''' BuildPCCXML, let Communications send the text (over TCP as is, or wrapped in XML_FILE for the
''' file drop), pass the reply to ParsePCCXML, read the Resp properties, then call Clear.
''' </summary>
''' <remarks>
''' Request: XML_REQUEST holding one element per request property that is set (not empty), named
''' after the property in upper case (ACTION, AMOUNT, TROUTD, USER ...; card data under the names
''' of MaskedNames: ACCT_NUM, EXP_DATE, TRACK_DATA, PIN_BLOCK ...), in the order of RequestFields. Reply: XML_REQUEST/RESPONSE holding one element per
''' Resp property, named after the property without "Resp" in upper case (RESULT, AUTH, TROUTD,
''' REFERENCE, BATCHNUM, GIFTCARDBALANCE ...). A key-load reply has COMMAND "CMD_MAC" and
''' INTERACDATA "TPK=..;TAK=..;MACBLOCK=..;MACDATA=..", which ParseOMCResponse splits.
'''
''' Action codes, as Charge sets them (Charge.Process.vb:867-1098, Charge.Interac.vb:117-126, 433, 522):
'''   Credit  1 Sale, 2 Return, 3 Void, 4 Pre-Auth, 5 Post-Auth, 6 Void Return, 7 Void Post-Auth,
'''           8 Commercial Sale, 9 Commercial Return, 10 Commercial Post-Auth, 13 Gratuity,
'''           14 Sale with Gratuity
'''   Debit   41 Sale, 42 Return, 43 Void, 46 Void Return, 48 Sale Recovery, 49 Return Recovery;
'''           Interac: 41, 42, D1 Debit Void, D2 Credit Void Return, M1 Key Load, MAC_REVERSAL
'''   Batch   30 Inquiry, 31 Settle
'''   Gift    18 Balance, 25 Redemption, 26 Register, 27 Add Value, 28 Activate, 29 Void,
'''           0A Deactivate, 0B Refund, 0C Totals, 0D Previous Day Totals, 0H Balance with Lock,
'''           0I Post-Auth, 0N Redeem Points, 0P Balance Merge, 0Q Balance Adjustment,
'''           0R Balance Transfer, 0S Report Lost/Stolen, 0T Cashout, 0U Add Tip, 0V Pre-Auth
'''   EBT     60 Inquiry, 61 Cash Withdrawal, 62 Food Stamp Purchase, 63 FS Return,
'''           64 Cash Post-Auth, 65 FS Post-Auth, 66 FS Credit Post-Auth, 67 Cash Void, 68 FS Void,
'''           69 FS Credit Void, 70 Purchase (EBTType C or F), 71 FS Purchase Recovery,
'''           72 FS Credit Recovery, 73 FS Post-Auth Recovery, 74 Cash Withdrawal Recovery,
'''           75 Cash Purchase Recovery
'''   Check   20 MICR Verify, 21 COD Phone Verify, 22 Driver's License, 23 Double ID Verify,
'''           24 Void Check, 50 MICR Truncation, 51 Sale MICR, 52 Void MICR, 53 Force MICR,
'''           54 Manager Override, 56 ECA Adjustment, 59 Settle MICR, C4 ECA Authorization,
'''           C5 ECA Completion Accepted, C6 ECA Completion Refused
'''   Other   P2 All Reversal, X1 OUX Query, X2 OUX Delete
''' </remarks>
Class PCChargeAPI

    ' The request properties in the order BuildPCCXML writes them.
    ''' <summary>
    ''' Card data goes out under the element names objLog.MaskRequest masks in the logs and in
    ''' GetXMLRequest.
    ''' </summary>
    Private Shared ReadOnly MaskedNames As New Dictionary(Of String, String) From {
        {"Card", "ACCT_NUM"}, {"ExpDate", "EXP_DATE"}, {"Track", "TRACK_DATA"}, {"PinBlock", "PIN_BLOCK"},
        {"UserPW", "USER_PW"}, {"KSN", "KEY_SERIAL_NUMBER"}, {"MACBlock", "MAC_BLOCK"}}

    Private Shared ReadOnly RequestFields() As String = Split("Action User UserPW MerchantNumber Processor " &
        "Card ExpDate Track Member Manual CardPresent Amount Cashback Surcharge GratuityAmount " &
        "EstGratuityAmount TaxAmt TaxExempt TroutD Ticket Reference AuthCode Force Offline PinBlock KSN " &
        "MACBlock DebitType LanguageCode CVV2 Zip Street DestZipCode RFID CustCode CommercialCardFlag " &
        "Multi PeriodicPayment PrintReceipts Store ServerID TransID OrigPurchData ItemID MCSC MCSN " &
        "RestrictionCode AmxChargeDescription AmxDescription1 AmxDescription2 AmxDescription3 " &
        "AmxDescription4 Billpay DriverID DriverPin Odometer Vehicle IDNumber ProductDetailCode " &
        "ProductDetailCount ProductDetailAmountXX ProductDetailQuantityXX PromoCode IndType GiftPin " &
        "GiftUnits GiftSeqNum SourceAcctNum PartialRedemptionFlag LoyaltyFlag RefundFlag " &
        "VirtualGiftCardFlag TotalNumCards EBTType EBTVoucherNum FSA AMOUNTHEALTHCARE " &
        "AMOUNTPRESCRIPTION AMOUNTVISION AMOUNTCLINIC AMOUNTDENTAL AMOUNTTRANSIT AMOUNTCOPAY CheckType " &
        "CheckNUmber ABANumber MICR MICRReaderStatus CheckReaderCode CustomerName CustomerStreet " &
        "CustomerCity State License DLTrack2 PhoneNumber DOB ManagerNumber CashierNUmber")

    ' Reply fields by element name. A parse replaces them all.
    Private m_Resp As New Dictionary(Of String, String)
    Private m_ErrorCode As Integer = 0
    Private m_ErrorDescription As String = String.Empty

    Public Property Action As String
    Public Property User As String
    Public Property UserPW As String
    Public Property MerchantNumber As String
    Public Property Processor As String
    Public Property Card As String
    Public Property ExpDate As String
    Public Property Track As String
    Public Property Member As String
    Public Property Manual As String
    Public Property CardPresent As String
    Public Property Amount As String
    Public Property Cashback As String
    Public Property Surcharge As String
    Public Property GratuityAmount As String
    Public Property EstGratuityAmount As String
    Public Property TaxAmt As String
    Public Property TaxExempt As String
    Public Property TroutD As String
    Public Property Ticket As String
    Public Property Reference As String
    Public Property AuthCode As String
    Public Property Force As String
    Public Property Offline As String
    Public Property PinBlock As String
    Public Property KSN As String
    Public Property MACBlock As String
    Public Property DebitType As String
    Public Property LanguageCode As String
    Public Property CVV2 As String
    Public Property Zip As String
    Public Property Street As String
    Public Property DestZipCode As String
    Public Property RFID As String
    Public Property CustCode As String
    Public Property CommercialCardFlag As String
    Public Property Multi As String
    Public Property PeriodicPayment As String
    Public Property PrintReceipts As String
    Public Property Store As String
    Public Property ServerID As String
    Public Property TransID As String
    Public Property OrigPurchData As String
    Public Property ItemID As String
    Public Property MCSC As String
    Public Property MCSN As String
    Public Property RestrictionCode As String
    Public Property AmxChargeDescription As String
    Public Property AmxDescription1 As String
    Public Property AmxDescription2 As String
    Public Property AmxDescription3 As String
    Public Property AmxDescription4 As String
    Public Property Billpay As String
    Public Property DriverID As String
    Public Property DriverPin As String
    Public Property Odometer As String
    Public Property Vehicle As String
    Public Property IDNumber As String
    Public Property ProductDetailCode As String
    Public Property ProductDetailCount As String
    Public Property ProductDetailAmountXX As String
    Public Property ProductDetailQuantityXX As String
    Public Property PromoCode As String
    Public Property IndType As String
    Public Property GiftPin As String
    Public Property GiftUnits As String
    Public Property GiftSeqNum As String
    Public Property SourceAcctNum As String
    Public Property PartialRedemptionFlag As String
    Public Property LoyaltyFlag As String
    Public Property RefundFlag As String
    Public Property VirtualGiftCardFlag As String
    Public Property TotalNumCards As String
    Public Property EBTType As String
    Public Property EBTVoucherNum As String
    Public Property FSA As String
    Public Property AMOUNTHEALTHCARE As String
    Public Property AMOUNTPRESCRIPTION As String
    Public Property AMOUNTVISION As String
    Public Property AMOUNTCLINIC As String
    Public Property AMOUNTDENTAL As String
    Public Property AMOUNTTRANSIT As String
    Public Property AMOUNTCOPAY As String
    Public Property CheckType As String
    Public Property CheckNUmber As String
    Public Property ABANumber As String
    Public Property MICR As String
    Public Property MICRReaderStatus As String
    Public Property CheckReaderCode As String
    Public Property CustomerName As String
    Public Property CustomerStreet As String
    Public Property CustomerCity As String
    Public Property State As String
    Public Property License As String
    Public Property DLTrack2 As String
    Public Property PhoneNumber As String
    Public Property DOB As String
    Public Property ManagerNumber As String
    Public Property CashierNUmber As String

    ''' <summary>
    ''' Set by a failed build or parse: 20 and the reason. Clear resets them.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return m_ErrorCode
        End Get
    End Property

    Public ReadOnly Property ErrorDescription() As String
        Get
            Return m_ErrorDescription
        End Get
    End Property

    ' A reply field by element name, or an empty string when the last reply had none.
    Private Function Resp(ByVal sName As String) As String
        Dim sValue As String = Nothing
        If m_Resp.TryGetValue(sName, sValue) Then Return sValue
        Return String.Empty
    End Function

    Public ReadOnly Property RespACI() As String
        Get
            Return Resp("ACI")
        End Get
    End Property
    Public ReadOnly Property RespAVS() As String
        Get
            Return Resp("AVS")
        End Get
    End Property
    Public ReadOnly Property RespAcctDataSrc() As String
        Get
            Return Resp("ACCTDATASRC")
        End Get
    End Property
    Public ReadOnly Property RespActivationCount() As String
        Get
            Return Resp("ACTIVATIONCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespActivationTotalAmount() As String
        Get
            Return Resp("ACTIVATIONTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAddPointsCount() As String
        Get
            Return Resp("ADDPOINTSCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAddPointsTotalAmount() As String
        Get
            Return Resp("ADDPOINTSTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAddText1() As String
        Get
            Return Resp("ADDTEXT1")
        End Get
    End Property
    Public ReadOnly Property RespAddValueCount() As String
        Get
            Return Resp("ADDVALUECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAddValueTotalAmount() As String
        Get
            Return Resp("ADDVALUETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAmountDue() As String
        Get
            Return Resp("AMOUNTDUE")
        End Get
    End Property
    Public ReadOnly Property RespAuth() As String
        Get
            Return Resp("AUTH")
        End Get
    End Property
    Public ReadOnly Property RespAuthAmount() As String
        Get
            Return Resp("AUTHAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespAuthSrcCode() As String
        Get
            Return Resp("AUTHSRCCODE")
        End Get
    End Property
    Public ReadOnly Property RespBalanceAdjustCount() As String
        Get
            Return Resp("BALANCEADJUSTCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBalanceAdjustTotalAmount() As String
        Get
            Return Resp("BALANCEADJUSTTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBalanceMergeCount() As String
        Get
            Return Resp("BALANCEMERGECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBalanceMergeTotalAmount() As String
        Get
            Return Resp("BALANCEMERGETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBalanceTransferCount() As String
        Get
            Return Resp("BALANCETRANSFERCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBalanceTransferTotalAmount() As String
        Get
            Return Resp("BALANCETRANSFERTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespBatchNum() As String
        Get
            Return Resp("BATCHNUM")
        End Get
    End Property
    Public ReadOnly Property RespCCAvailBalance() As String
        Get
            Return Resp("CCAVAILBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespCVV2() As String
        Get
            Return Resp("CVV2")
        End Get
    End Property
    Public ReadOnly Property RespCardIDCode() As String
        Get
            Return Resp("CARDIDCODE")
        End Get
    End Property
    Public ReadOnly Property RespCashBenefitsAvailBalance() As String
        Get
            Return Resp("CASHBENEFITSAVAILBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespCashoutCount() As String
        Get
            Return Resp("CASHOUTCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespCashoutTotalAmount() As String
        Get
            Return Resp("CASHOUTTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespCreditCount() As String
        Get
            Return Resp("CREDITCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespCreditTotalAmount() As String
        Get
            Return Resp("CREDITTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespDCAvailBalance() As String
        Get
            Return Resp("DCAVAILBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespDeactivateCount() As String
        Get
            Return Resp("DEACTIVATECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespDeactivateTotalAmount() As String
        Get
            Return Resp("DEACTIVATETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespECommGoodsInd() As String
        Get
            Return Resp("ECOMMGOODSIND")
        End Get
    End Property
    Public ReadOnly Property RespEstGratuityAmount() As String
        Get
            Return Resp("ESTGRATUITYAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespFoodStampAvailBalance() As String
        Get
            Return Resp("FOODSTAMPAVAILBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespGiftCardBalance() As String
        Get
            Return Resp("GIFTCARDBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespGiftPin() As String
        Get
            Return Resp("GIFTPIN")
        End Get
    End Property
    Public ReadOnly Property RespGratuityAmount() As String
        Get
            Return Resp("GRATUITYAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespIND() As String
        Get
            Return Resp("IND")
        End Get
    End Property
    Public ReadOnly Property RespInterSeqNum() As String
        Get
            Return Resp("INTERSEQNUM")
        End Get
    End Property
    Public ReadOnly Property RespIssuanceCount() As String
        Get
            Return Resp("ISSUANCECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespIssuanceTotalAmount() As String
        Get
            Return Resp("ISSUANCETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespLevel() As String
        Get
            Return Resp("LEVEL")
        End Get
    End Property
    Public ReadOnly Property RespMSI() As String
        Get
            Return Resp("MSI")
        End Get
    End Property
    Public ReadOnly Property RespMerchant() As String
        Get
            Return Resp("MERCHANT")
        End Get
    End Property
    Public ReadOnly Property RespNetID() As String
        Get
            Return Resp("NETID")
        End Get
    End Property
    Public ReadOnly Property RespPEM() As String
        Get
            Return Resp("PEM")
        End Get
    End Property
    Public ReadOnly Property RespPointsCount() As String
        Get
            Return Resp("POINTSCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespPointsTotalAmount() As String
        Get
            Return Resp("POINTSTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespPostAuthCount() As String
        Get
            Return Resp("POSTAUTHCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespPostAuthTotalAmount() As String
        Get
            Return Resp("POSTAUTHTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespPreAuthCount() As String
        Get
            Return Resp("PREAUTHCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespPreAuthTotalAmount() As String
        Get
            Return Resp("PREAUTHTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespProcRespCode() As String
        Get
            Return Resp("PROCRESPCODE")
        End Get
    End Property
    Public ReadOnly Property RespREC() As String
        Get
            Return Resp("REC")
        End Get
    End Property
    Public ReadOnly Property RespRET() As String
        Get
            Return Resp("RET")
        End Get
    End Property
    Public ReadOnly Property RespReactivateCount() As String
        Get
            Return Resp("REACTIVATECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespReactivateTotalAmount() As String
        Get
            Return Resp("REACTIVATETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespReceipt() As String
        Get
            Return Resp("RECEIPT")
        End Get
    End Property
    Public ReadOnly Property RespReference() As String
        Get
            Return Resp("REFERENCE")
        End Get
    End Property
    Public ReadOnly Property RespReportLostStolenCount() As String
        Get
            Return Resp("REPORTLOSTSTOLENCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespReportLostStolenTotalAmount() As String
        Get
            Return Resp("REPORTLOSTSTOLENTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespRespCode() As String
        Get
            Return Resp("RESPCODE")
        End Get
    End Property
    Public ReadOnly Property RespResponseCommercialCardType() As String
        Get
            Return Resp("RESPONSECOMMERCIALCARDTYPE")
        End Get
    End Property
    Public ReadOnly Property RespResponsePurchaseCardType() As String
        Get
            Return Resp("RESPONSEPURCHASECARDTYPE")
        End Get
    End Property
    Public ReadOnly Property RespRestrictCode() As String
        Get
            Return Resp("RESTRICTCODE")
        End Get
    End Property
    Public ReadOnly Property RespResult() As String
        Get
            Return Resp("RESULT")
        End Get
    End Property
    Public ReadOnly Property RespReturnCheckFee() As String
        Get
            Return Resp("RETURNCHECKFEE")
        End Get
    End Property
    Public ReadOnly Property RespReturnCheckNote() As String
        Get
            Return Resp("RETURNCHECKNOTE")
        End Get
    End Property
    Public ReadOnly Property RespSaleCount() As String
        Get
            Return Resp("SALECOUNT")
        End Get
    End Property
    Public ReadOnly Property RespSaleTotalAmount() As String
        Get
            Return Resp("SALETOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespTBatch() As String
        Get
            Return Resp("TBATCH")
        End Get
    End Property
    Public ReadOnly Property RespTDate() As String
        Get
            Return Resp("TDATE")
        End Get
    End Property
    Public ReadOnly Property RespTICode() As String
        Get
            Return Resp("TICODE")
        End Get
    End Property
    Public ReadOnly Property RespTIM() As String
        Get
            Return Resp("TIM")
        End Get
    End Property
    Public ReadOnly Property RespTItem() As String
        Get
            Return Resp("TITEM")
        End Get
    End Property
    Public ReadOnly Property RespTicket() As String
        Get
            Return Resp("TICKET")
        End Get
    End Property
    Public ReadOnly Property RespTipCount() As String
        Get
            Return Resp("TIPCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespTipTotalAmount() As String
        Get
            Return Resp("TIPTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespTraceNum() As String
        Get
            Return Resp("TRACENUM")
        End Get
    End Property
    Public ReadOnly Property RespTransDateTime() As String
        Get
            Return Resp("TRANSDATETIME")
        End Get
    End Property
    Public ReadOnly Property RespTransNum() As String
        Get
            Return Resp("TRANSNUM")
        End Get
    End Property
    Public ReadOnly Property RespTransactionReferenceNumber() As String
        Get
            Return Resp("TRANSACTIONREFERENCENUMBER")
        End Get
    End Property
    Public ReadOnly Property RespTroutD() As String
        Get
            Return Resp("TROUTD")
        End Get
    End Property
    Public ReadOnly Property RespUser() As String
        Get
            Return Resp("USER")
        End Get
    End Property
    Public ReadOnly Property RespVoidBalance() As String
        Get
            Return Resp("VOIDBALANCE")
        End Get
    End Property
    Public ReadOnly Property RespVoidCount() As String
        Get
            Return Resp("VOIDCOUNT")
        End Get
    End Property
    Public ReadOnly Property RespVoidTotalAmount() As String
        Get
            Return Resp("VOIDTOTALAMOUNT")
        End Get
    End Property
    Public ReadOnly Property RespCommand() As String
        Get
            Return Resp("COMMAND")
        End Get
    End Property
    Public ReadOnly Property RespInteracData() As String
        Get
            Return Resp("INTERACDATA")
        End Get
    End Property
    Public ReadOnly Property RespMACBlock() As String
        Get
            Return Resp("MACBLOCK")
        End Get
    End Property
    Public ReadOnly Property RespMACData() As String
        Get
            Return Resp("MACDATA")
        End Get
    End Property
    Public ReadOnly Property RespTPK() As String
        Get
            Return Resp("TPK")
        End Get
    End Property
    Public ReadOnly Property RespTAK() As String
        Get
            Return Resp("TAK")
        End Get
    End Property

    ''' <summary>
    ''' Returns the request text, or "0" when Action is empty or the writer fails (then ErrorCode,
    ''' ErrorDescription, g_ErrorCode and g_ErrorDesc hold 20 and the reason). No XML declaration
    ''' is written. Example: Action "1", Card "4111111111111111", Amount "10.00" and User "pos1"
    ''' give "&lt;XML_REQUEST&gt;&lt;ACTION&gt;1&lt;/ACTION&gt;&lt;USER&gt;pos1&lt;/USER&gt;
    ''' &lt;CARD&gt;4111111111111111&lt;/CARD&gt;&lt;AMOUNT&gt;10.00&lt;/AMOUNT&gt;&lt;/XML_REQUEST&gt;".
    ''' </summary>
    Public Function BuildPCCXML() As String
        objLog.LogText("PCC.BuildXML", 1, 1, "Building PCCharge XML Request")

        Dim mStream As New MemoryStream()
        Dim xmlTextWriter As New XmlTextWriter(mStream, Encoding.UTF8)
        Dim sValue As String

        Try
            If String.IsNullOrEmpty(Action) Then Throw New ArgumentException("No Action set")
            With xmlTextWriter
                .WriteStartElement("XML_REQUEST")
                ' WriteElementString escapes the value text.
                For Each sName As String In RequestFields
                    sValue = CStr(CallByName(Me, sName, CallType.Get))
                    If Not String.IsNullOrEmpty(sValue) Then .WriteElementString(If(MaskedNames.ContainsKey(sName), MaskedNames(sName), sName.ToUpperInvariant), sValue)
                Next
                .WriteEndElement()
                .Flush()
            End With
        Catch ex As Exception
            SetError("PCCharge Build Message Failure: " & ex.Message)
            objLog.LogText("PCC.BuildXML", 0, 0, "Exception: " & ex.Message)
            Return "0"
        End Try

        ' StreamReader leaves out the UTF-8 byte order mark the writer put first.
        mStream.Position = 0
        Dim sr As New StreamReader(mStream)
        BuildPCCXML = sr.ReadToEnd
        mStream.Close()
        objLog.LogText("PCC.BuildXML", 2, 2, "PCCharge Message Built")
    End Function

    ''' <summary>
    ''' Fills the Resp properties from a reply. Every element without child elements counts, at any
    ''' depth (so an XML_FILE wrapper does no harm), and fields of the previous reply are dropped.
    ''' Returns False, with error 20, when the text is not XML or has no RESPONSE element.
    ''' </summary>
    Public Function ParsePCCXML(ByVal XMLStream As String) As Boolean
        objLog.LogText("PCC.Parse", 2, 2, "Parsing PCCharge Response")

        Dim xmlDoc As New XmlDocument
        ' With no resolver, no external DTD or entity named in the reply is fetched.
        xmlDoc.XmlResolver = Nothing
        m_Resp.Clear()

        Try
            xmlDoc.LoadXml(XMLStream.Trim)
            If xmlDoc.GetElementsByTagName("RESPONSE").Count = 0 Then Throw New XmlException("No RESPONSE element in the reply")
            For Each xmlNode As XmlElement In xmlDoc.GetElementsByTagName("*")
                If xmlNode.SelectSingleNode("*") Is Nothing Then m_Resp(xmlNode.LocalName.ToUpperInvariant) = xmlNode.InnerText
            Next
        Catch ex As Exception
            SetError(ex.Message)
            objLog.LogText("PCC.ParseXML", 0, 0, "Exception: " & ex.Message)
            Return False
        End Try

        objLog.LogText("PCC.Parse", 2, 2, "PCCharge XML Response Parsed")
        Return True
    End Function

    ''' <summary>
    ''' Splits the key-load data of a CMD_MAC reply ("TPK=..;TAK=..;MACBLOCK=..;MACDATA=..", as in
    ''' RespInteracData) into RespTPK, RespTAK, RespMACBlock and RespMACData, and sets RespCommand to
    ''' CMD_MAC. A whole reply (text starting with "&lt;") is parsed first and its INTERACDATA used.
    ''' Returns False, with error 20, when one of the four is missing.
    ''' </summary>
    Public Function ParseOMCResponse(ByVal OMCData As String) As Boolean
        objLog.LogText("PCC.ParseOMC", 2, 2, "Parsing PCCharge key load data")

        Dim iPos As Integer
        Dim sName As String

        If OMCData Is Nothing Then OMCData = String.Empty
        If OMCData.TrimStart.StartsWith("<") Then
            If Not ParsePCCXML(OMCData) Then Return False
            OMCData = Resp("INTERACDATA")
        End If

        For Each sPair As String In OMCData.Split(";"c)
            iPos = sPair.IndexOf("="c)
            If iPos > 0 Then
                sName = sPair.Substring(0, iPos).Trim.ToUpperInvariant
                Select Case sName
                    Case "TPK", "TAK", "MACBLOCK", "MACDATA"
                        m_Resp(sName) = sPair.Substring(iPos + 1).Trim
                End Select
            End If
        Next

        If Resp("TPK") = String.Empty Or Resp("TAK") = String.Empty Or Resp("MACBLOCK") = String.Empty Or Resp("MACDATA") = String.Empty Then
            SetError("Incomplete key load data: " & OMCData)
            objLog.LogText("PCC.ParseOMC", 0, 0, m_ErrorDescription)
            Return False
        End If

        m_Resp("COMMAND") = "CMD_MAC"
        m_Resp("INTERACDATA") = OMCData
        Return True
    End Function

    Public Sub Clear()
        Clear(False)
    End Sub

    ''' <summary>
    ''' Response fields and the error code and description (also g_ErrorCode and g_ErrorDesc) are
    ''' always reset. Request fields are reset only when respOnly is False.
    ''' </summary>
    Public Sub Clear(ByVal respOnly As Boolean)
        objLog.LogText("PCC.Clear", 2, 2, "Clear response data only?: " & respOnly.ToString)

        m_Resp.Clear()
        m_ErrorCode = 0
        m_ErrorDescription = String.Empty
        Globals.g_ErrorCode = 0
        Globals.g_ErrorDesc = String.Empty

        If respOnly Then Exit Sub

        For Each sName As String In RequestFields
            CallByName(Me, sName, CallType.Let, String.Empty)
        Next
    End Sub

    Private Sub SetError(ByVal sDescription As String)
        m_ErrorCode = 20
        m_ErrorDescription = sDescription
        Globals.g_ErrorCode = m_ErrorCode
        Globals.g_ErrorDesc = sDescription
    End Sub
End Class
End Namespace
'*******************************************************************************
' END FILE: PCChargeAPI.vb
'*******************************************************************************
