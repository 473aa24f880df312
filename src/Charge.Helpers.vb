Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace SIM
Partial Public Class Charge

    ''' <summary>
    ''' Creates the engines' request builders, the transport, the pad and the card readers. The
    ''' OPOS reader is used when SIMData.xml names one (its NCR and MSR elements).
    ''' </summary>
    Public Sub New()
        MyBase.New()
        PCC = New PCChargeAPI
        RiTA = New RitaAPI
        Comm = New Communications
        PinPad = New PinPad
        Bin = New BinManager
        USBHID = New USB_HID
        OPOSMsr = New OPOSHandler.OPOS_MSR
        b_UseOPOSMSR = BELTERIX.Configuration.Config.isNCR()
        m_OPOSMSRName = BELTERIX.Configuration.Config.NCRMSRName()
    End Sub

#Region "--- Amounts and requirements ---"

    ''' <summary>
    ''' A PIN is needed for debit and EBT cardholder transactions on a pad; a signature for credit
    ''' sales.
    ''' </summary>
    Private Sub SetRequirements()
        Select Case m_Command
            Case Command.Debit_Sale, Command.Debit_Return, Command.EBT_Inquiry, Command.EBT_Cash_Withdrawal, _
                 Command.EBT_Food_Stamp_Purchase, Command.EBT_Food_Stamp_Return, Command.EBT_Purchase
                b_PinRequired = m_Device <> DeviceType.ppdNONE
                b_SignatureRequired = False
            Case Command.Credit_Sale, Command.Credit_Pre_Auth, Command.Credit_Commercial_Card_Sale, Command.Credit_Sale_with_Gratuity
                b_PinRequired = False
                b_SignatureRequired = m_Device <> DeviceType.ppdNONE
            Case Else
                b_PinRequired = False
                b_SignatureRequired = False
        End Select
    End Sub

    ''' <summary>
    ''' Amount plus cashback, tip and surcharge.
    ''' </summary>
    Private Function CalculateTransactionTotal() As Decimal
        Return CDec(Val(m_Amount) + Val(m_Cashback) + Val(m_GratuityAmount) + Val(m_Surcharge))
    End Function

    ''' <summary>
    ''' The total is what the pad shows and what the MAC block covers.
    ''' </summary>
    Private Sub SumAmounts()
        m_TotalAmount = CalculateTransactionTotal().ToString("0.00", CultureInfo.InvariantCulture)
        DeviceDisplayAmount = m_TotalAmount
        MACBlockAmount = m_TotalAmount
    End Sub

    ''' <summary>
    ''' The cashback the customer entered on the pad joins the request, then the totals follow.
    ''' </summary>
    Private Sub CalculateAmounts()
        If Val(m_EnteredCashback) > 0 Then m_Cashback = Val(m_EnteredCashback).ToString("0.00", CultureInfo.InvariantCulture)
        SumAmounts()
    End Sub

    ''' <summary>
    ''' The card number with all but its last four digits masked.
    ''' </summary>
    Private Function MaskedCard(ByVal card As String) As String
        If String.IsNullOrEmpty(card) OrElse card.Length <= 4 Then Return card
        Return New String("*"c, card.Length - 4) & card.Substring(card.Length - 4)
    End Function

#End Region

#Region "--- Track data ---"

    ''' <summary>
    ''' Fills card, expiry (MMYY) and member from track 1 or track 2 data, keeping the rest of
    ''' the request. Text after a "|" is dropped.
    ''' </summary>
    Public Sub GetParseData(ByVal trackdata As String)
        If trackdata.Contains("|") Then trackdata = trackdata.Substring(0, trackdata.IndexOf("|"))
        Dim m As Match = Regex.Match(trackdata, "^%?B?(?<account>\d+)\^(?<member>[^\^]*)\^(?<year>\d{2})(?<month>\d{2})")
        If Not m.Success Then m = Regex.Match(trackdata, "(?<account>\d+)[=D](?<year>\d{2})(?<month>\d{2})")
        If Not m.Success Then Exit Sub
        m_Card = m.Groups("account").Value
        m_Expdate = m.Groups("month").Value & m.Groups("year").Value
        If m.Groups("member").Success Then m_Member = m.Groups("member").Value.Trim()
        If m_Card.StartsWith("601056") Then m_Card = BELTERIX.Utils.StringUtils.BuildValuelinkAcctNum(trackdata)
    End Sub

    Public Function ValidateTrackII() As Boolean
        Return ValidateTrackII(m_Track)
    End Function

    ''' <summary>
    ''' Track II passes when it is numeric and shorter than 40 characters, and not 17 long.
    ''' </summary>
    Public Function ValidateTrackII(ByVal trackII As String) As Boolean
        If String.IsNullOrEmpty(trackII) Then Return False
        Return trackII.Length <> 17 AndAlso trackII.Length < 40 AndAlso IsNumeric(trackII)
    End Function

    ''' <summary>
    ''' Adds a name/value pair that the RiTA request carries as it is.
    ''' </summary>
    Public Sub SetOtherNVP(ByVal XMLTag As String, ByVal Value As String)
        RiTA.SetOtherNVP(XMLTag, Value)
    End Sub

#End Region

#Region "--- Card readers, pad and modem ---"

    Public Property UseUSBCardReader() As Boolean
        Get
            Return b_UseUSBCardReader
        End Get
        Set(ByVal value As Boolean)
            b_UseUSBCardReader = value
        End Set
    End Property

    Public Property USBDeviceIndex() As Integer
        Get
            Return m_USBDeviceIndex
        End Get
        Set(ByVal value As Integer)
            m_USBDeviceIndex = value
        End Set
    End Property

    Public Function GetUSBDeviceList() As Array
        Return USBHID.GetDeviceList()
    End Function

    Public Function GetUSBDeviceListAsString() As String
        Return String.Join(",", CType(GetUSBDeviceList(), Object()))
    End Function

    Public Function GetTAPIDeviceList() As Array
        Return Comm.GetTAPIDeviceList()
    End Function

    Public Function GetTAPIDeviceListAsString() As String
        Return String.Join(",", CType(GetTAPIDeviceList(), Object()))
    End Function

    Public Function SendMxCommand(ByVal Command As String, ByVal ResponseExpected As Boolean, ByVal WaitForFormEvent As Boolean, Optional ByVal FormEventTimeout As String = "60") As String
        Return PinPad.SendMxCommand(Command, ResponseExpected, WaitForFormEvent, FormEventTimeout)
    End Function

    Public Function RetrieveMultiMXResponse() As Byte()
        Return PinPad.RetrieveMultiMXResponse()
    End Function

    Public Sub CloseMXIPConnection()
        PinPad.CloseMXIPConnection()
    End Sub

    Public Sub Shutdown()
        Shutdown(False, 0)
    End Sub

    ''' <summary>
    ''' Ends any swipe wait, then after waitInSeconds closes the pad and the card readers, on a
    ''' background thread when async.
    ''' </summary>
    Public Sub Shutdown(ByVal async As Boolean, ByVal waitInSeconds As Integer)
        objLog.LogText("Charge.Shutdown", 1, 1, "Shutting down")
        b_terminate = True
        If async Then
            Dim closer As New Thread(AddressOf CloseDevices)
            closer.IsBackground = True
            closer.Start(waitInSeconds)
        Else
            CloseDevices(waitInSeconds)
        End If
    End Sub

    Private Sub CloseDevices(ByVal waitInSeconds As Object)
        Thread.Sleep(CInt(waitInSeconds) * 1000)
        Try
            If IsInitialized Then PinPad.ShutdownApp()
            PinPad.ClosePort()
            USBHID.Shutdown()
            If b_UseOPOSMSR Then OPOSMsr.DeactivateMSR(Nothing)
        Catch ex As Exception
            objLog.LogText("Charge.Shutdown", 0, 0, "Exception: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
