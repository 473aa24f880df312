' Stand-in for the SC5x Interac PIN pad control (SC5000 / Vx810 Interac), which can't be had here.
' Like the control, each request answers later, on its own thread, with one of the events Confirmed,
' CardSwipeReceived, Cancel or Err. The simulated customer comes from environment variables, read
' when the request is made:
'   SIM_SC5X_TRACK     the card swiped: track text with sentinels, e.g.
'                      "%B4506445006931933^DOE/JOHN^2512101?;4506445006931933=2512101?", or track 2
'                      alone ("4506445006931933=2512101"). Unset: no card, Err when the prompt times out.
'   SIM_SC5X_CONFIRM   Y (default) accepts the amount, N refuses it (Cancel).
'   SIM_SC5X_SURCHARGE Y (default) accepts the surcharge, N refuses it (GetSurchargeFlag "0").
'   SIM_SC5X_TIP       tip in cents, e.g. 250, given when the tip prompt is on.
'   SIM_SC5X_CASHBACK  cashback in cents, given when the cashback prompt is on.
'   SIM_SC5X_PIN       the PIN, 4 to 12 digits. Unset or invalid: InteracRequest raises Err.
'   SIM_SC5X_ACCOUNT   1 (default) chequing or 2 savings (GetDebitType).
'   SIM_SC5X_CANCEL    steps at which the customer presses Cancel: any of SWIPE,CONFIRM,PIN.
'   SIM_SC5X_KEYLOAD_CODE  a key load answer code to give instead of the checked one (a pad fault);
'                      keys are loaded only with "00".
' Keys: TPK and TAK are clear hex, 16 hex chars (DES) or 32/48 (triple DES). KeyLoadRequest loads them
' when macBlock = MAC of macData under the new TAK (GetKeyLoadResponseCode "00", else "01" for a MAC
' mismatch, "02" for an unusable key). They stay loaded for the process, as in the pad's memory.
' PIN block: ISO 9564 format 0 (PIN field "0"+length+PIN padded with F, XOR "0000"+the 12 rightmost
' PAN digits before the check digit) encrypted with the TPK (ECB), 16 hex. MAC block: CBC-MAC with
' the TAK over the latin-1 bytes of macData zero-padded to a multiple of 8, zero IV, the first 4 bytes
' of the last block as 8 hex. Hex output is upper case. The KSN is the pad's fixed serial KSN.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class SC5x
    Public Const KSN As String = "FFFF5C5000000001"
    Private Shared s_TPK As String
    Private Shared s_TAK As String
    Private m_Request As Integer

    Public Event Cancel()
    Public Event CardSwipeReceived()
    Public Event Confirmed()
    Public Event Err()

    Public Property Baud As String
    Public Property DataBits As String
    Public Property Parity As String
    Public Property ComPort As String
    Public Property StopBits As String
    ' The pad's answers; the requests below set them through the backing fields.
    Public ReadOnly Property GetCard As String
    Public ReadOnly Property GetExpDate As String
    Public ReadOnly Property GetMember As String
    Public ReadOnly Property GetTrackData As String
    Public ReadOnly Property GetTipAmount As String
    Public ReadOnly Property GetCashBackAmount As String
    Public ReadOnly Property GetSurchargeFlag As String
    Public ReadOnly Property GetPinBlock As String
    Public ReadOnly Property GetMACBlock As String
    Public ReadOnly Property GetDebitType As String
    Public ReadOnly Property GetKSN As String
    Public ReadOnly Property GetKeyLoadResponseCode As String
    Public ReadOnly Property GetLanguageCode As String = "0"

    ''' <summary>Opens the pad on ComPort; False when no port is set.</summary>
    Public Function Initialize() As Boolean
        Return Not String.IsNullOrEmpty(ComPort)
    End Function

    Public Sub Activate()
    End Sub

    ''' <summary>Drops any request still waiting to answer.</summary>
    Public Sub Reset()
        Interlocked.Increment(m_Request)
    End Sub

    Public Sub Close()
        Reset()
    End Sub

    Public Sub Clear()
        _GetCard = "" : _GetExpDate = "" : _GetMember = "" : _GetTrackData = "" : _GetTipAmount = "" : _GetCashBackAmount = ""
        _GetSurchargeFlag = "" : _GetPinBlock = "" : _GetMACBlock = "" : _GetDebitType = "" : _GetKSN = "" : _GetKeyLoadResponseCode = ""
    End Sub

    Public Sub DisplayAuthResponse(ByVal result As String, ByVal authcode As String)
    End Sub

    Public Sub PrintReceipt(ByVal text As String, ByVal copies As Integer)
        Answer(200, Not String.IsNullOrEmpty(text), Nothing)
    End Sub

    Public Sub RequestKeySerialNumber()
        _GetKSN = KSN
        Answer(100, True, Nothing)
    End Sub

    Public Sub PromptForCardSwipe(ByVal timeout As String)
        Dim track As String = Environment.GetEnvironmentVariable("SIM_SC5X_TRACK")
        If Cancelled("SWIPE") Then
            Answer(300, False, AddressOf RaiseCancel)
        ElseIf String.IsNullOrEmpty(track) Then
            Answer(CInt(Math.Max(Val(timeout), 1) * 1000), False, Nothing)
        Else
            Dim t2 As Match = Regex.Match(track, "^(?:.*;)?(?<t>(\d{1,19})=(\d{2})(\d{2})[^?]*)")
            Dim t1 As Match = Regex.Match(track, "B(\d{1,19})\^([^^]*)\^(\d{2})(\d{2})")
            _GetCard = "" : _GetExpDate = "" : _GetTrackData = ""
            _GetMember = If(t1.Success, t1.Groups(2).Value, "")
            If t2.Success Then
                _GetCard = t2.Groups(1).Value : _GetExpDate = t2.Groups(3).Value & t2.Groups(2).Value : _GetTrackData = t2.Groups("t").Value
            ElseIf t1.Success Then
                _GetCard = t1.Groups(1).Value : _GetExpDate = t1.Groups(4).Value & t1.Groups(3).Value
            End If
            Answer(300, True, AddressOf RaiseSwipe)
        End If
    End Sub

    Public Sub ConfirmTransData(ByVal amount As String, ByVal language As String, ByVal tip As String, ByVal surcharge As String,
                                ByVal cashback As String, ByVal surchargeAmount As String, ByVal timeout As String)
        _GetLanguageCode = language
        If Cancelled("CONFIRM") OrElse Env("SIM_SC5X_CONFIRM", "Y") = "N" Then
            Answer(300, False, AddressOf RaiseCancel)
            Return
        End If
        _GetTipAmount = If(tip = "1", Regex.Replace(Env("SIM_SC5X_TIP", ""), "\D", ""), "")
        _GetCashBackAmount = If(cashback = "1", Regex.Replace(Env("SIM_SC5X_CASHBACK", ""), "\D", ""), "")
        _GetSurchargeFlag = If(surcharge = "1" AndAlso Env("SIM_SC5X_SURCHARGE", "Y") <> "N", "1", "0")
        Answer(300, True, Nothing)
    End Sub

    Public Sub InteracRequest(ByVal language As String, ByVal transType As String, ByVal amount As String,
                              ByVal card As String, ByVal macData As String, ByVal timeout As String)
        _GetLanguageCode = language
        If Cancelled("PIN") Then
            Answer(300, False, AddressOf RaiseCancel)
            Return
        End If
        Dim pin As String = Env("SIM_SC5X_PIN", "")
        Dim pan As String = If(String.IsNullOrEmpty(card), _GetCard, card)
        Dim ok As Boolean = s_TPK IsNot Nothing AndAlso Regex.IsMatch(pin, "^\d{4,12}$") AndAlso Regex.IsMatch(If(pan, ""), "^\d{2,19}$")
        If ok Then
            Dim pinField As String = ("0" & pin.Length.ToString("X") & pin).PadRight(16, "F"c)
            Dim panField As String = pan.Substring(0, pan.Length - 1).PadLeft(12, "0"c)
            Dim block As Byte() = FromHex(pinField)
            Dim panBytes As Byte() = FromHex("0000" & panField.Substring(panField.Length - 12))
            For i As Integer = 0 To 7
                block(i) = block(i) Xor panBytes(i)
            Next
            _GetPinBlock = ToHex(Encrypt(s_TPK, block))
            _GetMACBlock = Mac(s_TAK, If(macData, ""))
            _GetDebitType = If(Env("SIM_SC5X_ACCOUNT", "1") = "2", "2", "1")
            _GetKSN = KSN
        End If
        Answer(500, ok, Nothing)
    End Sub

    Public Sub KeyLoadRequest(ByVal language As String, ByVal macBlock As String, ByVal TPK As String,
                              ByVal TAK As String, ByVal macData As String)
        _GetLanguageCode = language
        Dim code As String
        Try
            Encrypt(TPK, New Byte(7) {})
            code = If(String.Equals(Mac(TAK, If(macData, "")), macBlock, StringComparison.OrdinalIgnoreCase), "00", "01")
        Catch ex As Exception
            code = "02"
        End Try
        code = Env("SIM_SC5X_KEYLOAD_CODE", code)
        If code = "00" Then
            s_TPK = TPK : s_TAK = TAK
        End If
        _GetKeyLoadResponseCode = code
        Answer(300, True, Nothing)
    End Sub

    ''' <summary>
    ''' After delay ms raises Confirmed (or the given event) when ok, else Err, unless Reset came first.
    ''' </summary>
    Private Sub Answer(ByVal delay As Integer, ByVal ok As Boolean, ByVal raise As Action)
        Dim request As Integer = Interlocked.Increment(m_Request)
        Dim worker As New Thread(Sub()
                                     Thread.Sleep(delay)
                                     If request <> m_Request Then Return
                                     If raise IsNot Nothing Then
                                         raise()
                                     ElseIf ok Then
                                         RaiseEvent Confirmed()
                                     Else
                                         RaiseEvent Err()
                                     End If
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub RaiseCancel()
        RaiseEvent Cancel()
    End Sub

    Private Sub RaiseSwipe()
        If String.IsNullOrEmpty(_GetCard) Then RaiseEvent Err() Else RaiseEvent CardSwipeReceived()
    End Sub

    Private Shared Function Cancelled(ByVal stepName As String) As Boolean
        Return Array.IndexOf(Env("SIM_SC5X_CANCEL", "").Split(","c), stepName) >= 0
    End Function

    Private Shared Function Env(ByVal name As String, ByVal fallback As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallback, value.Trim().ToUpper())
    End Function

    Private Shared Function Encrypt(ByVal keyHex As String, ByVal block As Byte()) As Byte()
        Dim key As Byte() = FromHex(keyHex)
        Dim alg As SymmetricAlgorithm = If(key.Length = 8, CType(DES.Create(), SymmetricAlgorithm), TripleDES.Create())
        alg.Mode = CipherMode.ECB
        alg.Padding = PaddingMode.None
        alg.Key = key
        Return alg.CreateEncryptor().TransformFinalBlock(block, 0, 8)
    End Function

    Private Shared Function Mac(ByVal keyHex As String, ByVal data As String) As String
        Dim bytes As Byte() = Text.Encoding.GetEncoding(28591).GetBytes(data)
        Dim chain(7) As Byte
        For offset As Integer = 0 To Math.Max(bytes.Length - 1, 0) Step 8
            For i As Integer = 0 To 7
                If offset + i < bytes.Length Then chain(i) = chain(i) Xor bytes(offset + i)
            Next
            chain = Encrypt(keyHex, chain)
        Next
        Return ToHex(chain).Substring(0, 8)
    End Function

    Private Shared Function FromHex(ByVal hex As String) As Byte()
        Dim bytes(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    Private Shared Function ToHex(ByVal bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function
End Class
