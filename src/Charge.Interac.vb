' Runs a debit card transaction end to end between the PIN pad and one of two payment engines,
' chosen by m_PaymentEngine. ProcessCanadianDebit first makes sure the pad has keys: for
' RiTA_PAYware it reads a key pointer from DeviceExt.txt, and for other engines it looks up a
' per-serial record in GSARDebitMsg.txt. If neither check succeeds, it runs KeyLoadRequest. It
' then calls PerformInterac, has the pad sign MAC data and return the PIN and MAC blocks, and
' sends the result through ProcessToPaymentEngine. Every method shares the PCC and RiTA request
' objects, Comm and the m_ fields, and reports failure through a False result plus g_ErrorCode and
' g_ErrorDesc.
Imports SIM.PinPad
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports Microsoft.VisualBasic

Namespace SIM
Partial Public Class Charge

#Region "Variables"
#End Region

#Region "Canadian Debit"
    ''' <summary>
    ''' Returns True once a response has been shown on the pad, and that includes a declined result;
    ''' it returns False when key setup, the first request, the pad or the engine fails. For
    ''' RiTA_PAYware the sale takes two engine round trips, a first request answered with
    ''' MAC_UPDATE_PENDING and then a MAC_UPDATE carrying the pad's blocks. For PCCharge only the
    ''' second round trip is made, with the MAC data built locally.
    ''' </summary>
    Private Function ProcessCanadianDebit() As Boolean

        ' These locals hold values copied from the pad and from the engine before MAC_UPDATE is
        ' sent, so that a later MACReversal can be built from them after the RiTA object has been
        ' filled with response data.
        Dim MACData As String = String.Empty
        Dim KeyPointer As String = String.Empty
        Dim TAK As String = String.Empty
        Dim TPK As String = String.Empty
        Dim MACBlock As String = String.Empty
        Dim PinBlock As String = String.Empty
        Dim DebitType As String = String.Empty
        Dim CmdType As String = String.Empty
        Dim TroutD As String = String.Empty
        Dim CashbackAmt As String = String.Empty
        Dim Amount As String = String.Empty
        Dim Track As String = String.Empty
        Dim GratuityAmount As String = String.Empty
        Dim KSN As String = String.Empty

        ' The key pointer is kept in DeviceExt.txt, a relative path resolved against the process's
        ' current directory, and the same file is written by KeyLoadRequest and by the
        ' in-transaction key load below.
        If m_PaymentEngine = PaymentSoftware.RiTA_PAYware Then
            'Retrieve KeyPointer stored locally by charge
            Dim KPointerReader As StreamReader
            ' Only the first line is read; a missing file or an empty first line leaves KeyPointer
            ' empty, which forces a key load before the sale.
            If File.Exists("DeviceExt.txt") Then
                objLog.LogText("ProCD", 2, 2, "Reading Key Pointer from config file")
                KPointerReader = File.OpenText("DeviceExt.txt")
                KeyPointer = KPointerReader.ReadLine()
                KPointerReader.Close()
            End If

            'Request Key Load from RiTA if no KeyPointer 
            If KeyPointer = String.Empty Then
                objLog.LogText("Charge.ProCanDB", 1, 1, "No key pointer.  Need to do key load request")
                If Not (KeyLoadRequest()) Then
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Return False
                End If
                ' After a successful load the pointer is taken from the key-load response, the
                ' same value KeyLoadRequest has just written to DeviceExt.txt.
                KeyPointer = RiTA.RespKeyPointer
            End If

        Else

            ' The KSN is read from the pad once and cached in m_KSN, and the later methods reuse
            ' the cached value; it also serves as the serial looked up in GSARDebitMsg.txt.
            If String.IsNullOrEmpty(m_KSN) Then
                If PinPad.RequestKSN Then
                    m_KSN = PinPad.GetKSN
                    KSN = m_KSN
                Else
                    g_ErrorCode = 29
                    g_ErrorDesc = "Error extracting the CSN"
                    objLog.LogText("Charge.Interac", 0, 0, g_ErrorDesc)
                    Return False
                End If
            End If

            'Write Key Load variables to initialization file for Paymentech processing
            If Not (GenerateInitFile(m_KSN)) Then
                ' GenerateInitFile returns False when the serial is new, unmarked or the file had
                ' to be created, so each of those cases leads to a key load before the sale can go
                ' ahead.
                If Not (KeyLoadRequest()) Then
                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                    Return False
                Else
                    ' The key load used PCC with Action "M1" and Manual "1", and the sale is
                    ' filled on the same object, so Clear runs before any sale field is set.
                    PCC.Clear()
                End If
            End If

        End If

        'Set CmdType
        Select Case m_Command
            ' These codes go to the pad's PerformInteracRequest only, while the engine's action
            ' codes are set separately per engine below.
            Case Command.Debit_Sale
                CmdType = "0"
            Case Command.Debit_Void
                CmdType = "3"
            Case Command.Debit_Return
                CmdType = "1"
        End Select

        'Perform Interac request
        If Me.PerformInterac Then

            'Interac request was successful
            Select Case m_PaymentEngine
                ' For PCCharge, PerformInterac returns True without contacting the engine, so no
                ' engine MAC data exists yet and BuildMACdata builds it from local fields and the
                ' sequence number.
                Case PaymentSoftware.PCCharge

                    Dim PCCParams As PCChargeAPI = PCC
                    MACData = BuildMACdata()
                    Dim displayAmount As String = String.Empty

                    ' getting a Behaviour of import output paramter DisplayAmount from the device
                    If DeviceDisplayAmount = String.Empty Then
                        ' The amount shown on the pad is chosen by the same rule BuildMACdata
                        ' applies, so the pad displays the amount that was put into the MAC data.
                        displayAmount = m_Amount
                    Else
                        displayAmount = DeviceDisplayAmount
                    End If

                    'Send MACData to device and write MACBlock to output xml
                    If Me.PinPad.PerformInteracRequest(CType(m_LanguageCode, PinPad.LanguageCode), CmdType, displayAmount, m_Card, MACData) Then
                        objLog.LogText("ProCD", 2, 2, "Interac request to device was successful")

                        'Write PC*Charge variables to output xml
                        Select Case m_Command
                            ' Commands outside these four leave PCC.Action as it was.
                            Case Command.Debit_Sale
                                PCCParams.Action = "41"
                            Case Command.Debit_Return
                                PCCParams.Action = "42"
                            Case Command.Debit_Void
                                PCCParams.Action = "D1"
                            Case Command.Debit_Void_Return
                                PCCParams.Action = "D2"
                        End Select
                        ' Any debit type other than "1" or "2" leaves DebitType empty.
                        If Me.PinPad.GetDebitType = "1" Then
                            DebitType = "1"
                        ElseIf Me.PinPad.GetDebitType = "2" Then
                            DebitType = "2"
                        End If

                        PCCParams.Cashback = m_Cashback
                        If m_GratuityAmount <> String.Empty Then
                            PCCParams.Amount = MACBlockAmount
                        Else
                            PCCParams.Amount = m_Amount
                        End If
                        PCCParams.Surcharge = m_Surcharge
                        PCCParams.GratuityAmount = m_GratuityAmount
                        PCCParams.Track = m_Track
                        PCCParams.TroutD = m_TroutD
                        PCCParams.PinBlock = Me.PinPad.GetPinBlock
                        PCCParams.DebitType = DebitType
                        ' The KSN is padded with spaces to 16 characters, the same width
                        ' GenerateInitFile pads the serial to; for example, a 10-character KSN
                        ' gains 6 trailing spaces.
                        PCCParams.KSN = Me.PinPad.GetKSN.PadRight(16, " ")
                        PCCParams.MACBlock = Me.PinPad.GetMacBlock
                        PCCParams.Member = Me.PinPad.GetMember
                        ' m_GSARSeqNum comes from the serial's record in GSARDebitMsg.txt, read by
                        ' GenerateInitFile, and it is also embedded in the MAC data.
                        PCCParams.Reference = m_GSARSeqNum
                        ' Any language other than English is sent as "1".
                        If m_LanguageCode = LanguageCode.English Then
                            PCCParams.LanguageCode = "0"
                        Else
                            PCCParams.LanguageCode = "1"
                        End If

                        'Process to Payment System 
                        If Me.ProcessToPaymentEngine(False) Then

                            Me.PinPad.DisplayAuthResponse(PCC.RespResult, String.Empty)
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Return True

                        Else
                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                            Return False
                        End If

                    Else
                        objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                        Return False
                    End If

                ' The first RiTA_PAYware response has to be MAC_UPDATE_PENDING, compared
                ' case-insensitively, because it carries the MAC data and TroutD that the second
                ' message depends on.
                Case PaymentSoftware.RiTA_PAYware

                    Dim RiTAParams As RitaAPI = RiTA

                    If RiTAParams.RespResult.ToUpper() <> "MAC_UPDATE_PENDING" Then
                        g_ErrorCode = 37
                        g_ErrorDesc = "Transaction response was not MAC_UPDATE_PENDING.  Could be missing or invalid configuration or transaction data.  Key Load may be required"
                        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
                        objLog.LogText("ProCanDeb", 0, 0, g_ErrorDesc)
                        objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                        Return False
                    Else
                        ' The MAC data here is the engine's, and the pad is given m_Amount
                        ' directly rather than DeviceDisplayAmount.
                        MACData = RiTA.RespMACData

                        'Send MACData to device and write MACBlock to output xml
                        If Me.PinPad.PerformInteracRequest(CType(m_LanguageCode, PinPad.LanguageCode), CmdType, m_Amount, m_Card, MACData) Then
                            objLog.LogText("ProCD", 2, 2, "Interac request to device was successful")

                            If PinPad.GetDebitType = "1" Then
                                ' RiTA_PAYware takes the account type as a word, whereas PCCharge
                                ' takes the pad's digit; any other value leaves DebitType empty.
                                DebitType = "CHECKING"
                            ElseIf PinPad.GetDebitType = "2" Then
                                DebitType = "SAVINGS"
                            End If
                            PinBlock = PinPad.GetPinBlock
                            TroutD = RiTAParams.RespTroutD
                            MACBlock = Me.PinPad.GetMacBlock
                            Track = m_Track
                            CashbackAmt = m_Cashback
                            Amount = m_Amount
                            GratuityAmount = m_GratuityAmount

                            'Write RiTA variables to output xml
                            RiTAParams.Action = "MAC_UPDATE"
                            ' Amount, Track, Cashback and KSN are not set again here, so the
                            ' MAC_UPDATE relies on the values PerformInterac placed on the same
                            ' RiTA object; only the fields named below change.
                            RiTAParams.KeyPointer = KeyPointer
                            RiTAParams.CommandType = "DEBIT"
                            RiTAParams.PinBlock = PinBlock
                            RiTAParams.TroutD = TroutD
                            RiTAParams.MACBlock = MACBlock
                            RiTAParams.DebitType = DebitType

                            'Process to Payment System 
                            If Me.ProcessToPaymentEngine(False) Then

                                'Check Debit response
                                If RiTAParams.RespResult.ToUpper = "CAPTURED" Or RiTAParams.RespResult.ToUpper = "DECLINED" Or RiTAParams.RespResult.ToUpper = "VOIDED" Then

                                    'MAC_UPDATE response was successful, now check if keyload was required 
                                    If KeyPointer <> RiTAParams.RespKeyPointer Then
                                        ' A response pointer that differs from the one sent means
                                        ' the response also carries new TAK, TPK, MAC block and
                                        ' MAC data for the pad, and the code checks that all four
                                        ' are present before loading them.
                                        objLog.LogText("ProCD", 2, 2, "Key Pointer has changed")
                                        TAK = RiTAParams.RespTAK
                                        TPK = RiTAParams.RespTPK
                                        MACBlock = RiTAParams.RespMACBlock
                                        MACData = RiTAParams.RespMACData

                                        'Check KeyLoad variables
                                        If Not String.IsNullOrEmpty(MACData) And Not String.IsNullOrEmpty(MACBlock) And Not String.IsNullOrEmpty(TPK) And Not String.IsNullOrEmpty(TAK) Then

                                            ' The load counts only if the pad accepts it and
                                            ' reports "00". On failure, only a CAPTURED result is
                                            ' reversed, using the amounts, track, cashback and
                                            ' debit type captured before MAC_UPDATE; DECLINED and
                                            ' VOIDED results go straight to display.
                                            If Not (Me.PinPad.KeyLoadRequest(CType(m_LanguageCode, PinPad.LanguageCode), MACBlock, TPK, TAK, MACData) AndAlso PinPad.GetKeyLoadResponseCode = "00") Then

                                                'KeyLoad from within transaction failed.. now check debit response
                                                If RiTAParams.RespResult.ToUpper() = "CAPTURED" Then
                                                    'Perform MAC_REVERSAL
                                                    If MACReversal(GratuityAmount, CashbackAmt, Track, Amount, DebitType) = True Then
                                                        'MAC_REVERSAL performed return response to PinPad and check if keyload required
                                                        If RiTAParams.RespResult.ToUpper() = "VOIDED" Or RiTAParams.RespResult.ToUpper() = "DECLINED" Then
                                                            ' After a reversal, a further pointer change is
                                                            ' loaded into the pad again, but that load's outcome
                                                            ' is not checked and DeviceExt.txt is not rewritten,
                                                            ' so the next sale still reads the older pointer.
                                                            If KeyPointer <> RiTAParams.RespKeyPointer Then
                                                                TAK = RiTAParams.RespTAK
                                                                TPK = RiTAParams.RespTPK
                                                                MACBlock = RiTAParams.RespMACBlock
                                                                MACData = RiTAParams.RespMACData
                                                                Me.PinPad.KeyLoadRequest(CType(m_LanguageCode, PinPad.LanguageCode), MACBlock, TPK, TAK, MACData)
                                                            End If
                                                            Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                            Return True
                                                        Else
                                                            'MAC_REVERSAL TRANSACTION FAILED
                                                            objLog.LogText("ProCanDeb", 0, 0, "Reversal failed")
                                                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                            Return True
                                                        End If
                                                    Else
                                                        g_ErrorCode = 37
                                                        g_ErrorDesc = "Reversal failed when processing to the payment engine"
                                                        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
                                                        objLog.LogText("ProCanDeb", 0, 0, g_ErrorDesc)
                                                        objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                        Return False
                                                    End If
                                                Else
                                                    'Keyload from within transaction failed, not captured 
                                                    Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                    Return True
                                                End If

                                            Else
                                                ' The pointer file is written only once the pad has the
                                                ' new keys, so a failed load leaves the old pointer.
                                                If Not String.IsNullOrEmpty(RiTAParams.RespKeyPointer) Then
                                                    'Write Key Pointer to a text file so the system knows it exists upon the next transaction response
                                                    objLog.LogText("ProCD", 2, 2, "Writing Key Pointer to config file")
                                                    Dim KPointerWriter As StreamWriter = File.CreateText("DeviceExt.txt")
                                                    KPointerWriter.WriteLine(RiTA.RespKeyPointer)
                                                    KPointerWriter.Close()
                                                End If
                                                'Keyload from within transaction was successful display PinPad Response message
                                                Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                Return True
                                            End If

                                        Else
                                            'KeyLoad is not possible due to missing variables or invalid config - display message to pinpad
                                            Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                            Return True
                                        End If

                                    Else
                                        ' With the pointer unchanged, a force flag of "1" starts a
                                        ' full KEY_LOAD round trip; if that fails, the code falls
                                        ' through to the same display and still returns True.
                                        If RiTAParams.RespForceKeyLoad = "1" Then
                                            If KeyLoadRequest() Then
                                                Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                                Return True
                                            End If
                                        End If
                                        'MAC_UPDATE successful - no keyload required
                                        Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                        objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                        Return True
                                    End If

                                Else
                                    ' Any other MAC_UPDATE result, such as one that is empty,
                                    ' resets the pad, still shows the result, and returns False
                                    ' with code 37.
                                    g_ErrorCode = 37
                                    g_ErrorDesc = "Not a Captured, Declined, or Void response"
                                    If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
                                    objLog.LogText("ProCanDeb", 0, 0, g_ErrorDesc)
                                    Me.PinPad.DisplayAuthResponse(GetResult, String.Empty)
                                    objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                    Return False
                                End If
                            Else
                                ' A False from ProcessToPaymentEngine covers XML build errors,
                                ' send errors, responses without a recognised marker, and parse
                                ' failures.
                                g_ErrorCode = 37
                                g_ErrorDesc = "Transaction failed when processing to the payment engine"
                                If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
                                objLog.LogText("ProCanDeb", 0, 0, g_ErrorDesc)
                                objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
                                Return False
                            End If
                        End If
                    End If
            End Select
        Else
            ' Reached when PerformInterac failed: the KSN could not be read, or the first
            ' RiTA_PAYware request could not be built, sent or parsed.
            objLog.LogText("ProCanDeb", 0, 0, ERR_INTERAC_FAILED)
            objLog.LogText("Process", 1, 1, "******************************Transaction Complete******************************")
            Return False
        End If
    End Function
#End Region

#Region "Interac Transaction"
    ''' <summary>
    ''' Sends the first message of a debit sale. PCCharge returns True at once with no traffic.
    ''' RiTA_PAYware fills the request from the m_ fields and sends it, and engines not matched by
    ''' either case are sent without filling anything.
    ''' </summary>
    Private Function PerformInterac() As Boolean
        Select Case m_PaymentEngine
            Case PaymentSoftware.PCCharge
                Return True
            Case PaymentSoftware.RiTA_PAYware
                With RiTA
                    ' A KSN freshly read from the pad is put on RiTA only and is not cached in
                    ' m_KSN, so a later call reads it from the pad again.
                    If String.IsNullOrEmpty(m_KSN) Then
                        If Me.PinPad.RequestKSN Then
                            .KSN = Me.PinPad.GetKSN
                        Else
                            g_ErrorCode = 29
                            g_ErrorDesc = "Error extracting the KSN"
                            objLog.LogText("Charge.Interac", 0, 0, g_ErrorDesc)
                            Return False
                        End If
                    Else
                        .KSN = m_KSN
                    End If
                    'Peforming Interac
                    .Cashback = m_Cashback
                    .Surcharge = m_Surcharge
                    .Amount = m_Amount
                    .GratuityAmount = m_GratuityAmount
                    .Track = m_Track
                    .CommandType = GetCommandType(m_Command)
                    .TroutD = m_TroutD
                    .OrigSeqNum = m_OrigSeqNum
                    ' Commands other than these three leave RiTA.Action as previously set.
                    Select Case m_Command
                        Case Command.Debit_Sale
                            .Action = "SALE"
                        Case Command.Debit_Return
                            .Action = "CREDIT"
                        Case Command.Debit_Void
                            .Action = "VOID"
                    End Select
                End With
        End Select
        ' The result is whether the request was built, sent and parsed; the caller checks the
        ' engine's RespResult itself.
        Return Me.ProcessToPaymentEngine(False)
    End Function
#End Region

#Region "KeyLoad"
    ''' <summary>
    ''' Loads new keys into an initialised pad. For PCCharge it sends Action "M1", and the pad load
    ''' then happens inside ProcessToPaymentEngine when the answer is CMD_MAC. For RiTA_PAYware it
    ''' sends KEY_LOAD, loads the returned keys on APPROVED, and writes the pointer file only after
    ''' the pad reports "00". Any exception becomes code 38.
    ''' </summary>
    Public Function KeyLoadRequest() As Boolean
        Dim ForceKeyLoad As String = String.Empty
        Dim MACData As String = String.Empty
        Dim TAK As String = String.Empty
        Dim TPK As String = String.Empty
        Dim MACBlock As String = String.Empty
        Dim ClearingAcctID As String = String.Empty
        Dim KPointerWriter As StreamWriter

        Try
            With Me.PinPad
                If .IsInitialized Then
                    ' The KSN is cached in m_KSN, so it is read from the pad only when no earlier
                    ' call has stored it.
                    If String.IsNullOrEmpty(m_KSN) Then
                        If .RequestKSN Then
                            m_KSN = .GetKSN
                        Else
                            g_ErrorCode = 29
                            g_ErrorDesc = "Error extracting the KSN"
                            objLog.LogText("Charge.KeyLoad", 0, 0, g_ErrorDesc)
                            Return False
                        End If
                    End If

                    Select Case m_PaymentEngine
                        Case PaymentSoftware.PCCharge

                            PCC.Action = "M1"
                            PCC.KSN = m_KSN
                            PCC.Manual = "1"

                            ' The result here is that of ProcessToPaymentEngine, which for a
                            ' CMD_MAC answer is whether the pad accepted the keys with code "00".
                            If Me.ProcessToPaymentEngine(True) Then
                                Return True
                            Else
                                Return False
                            End If

                        Case PaymentSoftware.RiTA_PAYware

                            RiTA.Action = "KEY_LOAD"
                            RiTA.CommandType = "DEBIT"
                            RiTA.KSN = m_KSN

                            If Me.ProcessToPaymentEngine(False) Then

                                ' Only APPROVED, compared case-insensitively, allows the pad load;
                                ' any other result fails with code 38.
                                If RiTA.RespResult.ToUpper = "APPROVED" Then

                                    ForceKeyLoad = RiTA.RespForceKeyLoad
                                    TAK = RiTA.RespTAK
                                    TPK = RiTA.RespTPK
                                    MACBlock = RiTA.RespMACBlock
                                    MACData = RiTA.RespMACData

                                    If .KeyLoadRequest(CType(m_LanguageCode, PinPad.LanguageCode), MACBlock, TPK, TAK, MACData) AndAlso .GetKeyLoadResponseCode = "00" Then
                                        ' CreateText replaces any previous DeviceExt.txt, so the
                                        ' file holds exactly one pointer, which
                                        ' ProcessCanadianDebit reads back on the next sale.
                                        KPointerWriter = File.CreateText("DeviceExt.txt")
                                        KPointerWriter.WriteLine(RiTA.RespKeyPointer)
                                        KPointerWriter.Close()
                                        Return True
                                    Else
                                        g_ErrorCode = 38
                                        g_ErrorDesc = "The PIN pad did not load the keys"
                                        objLog.LogText("KeyLoadReq", 0, 0, g_ErrorDesc)
                                        Return False
                                    End If
                                Else
                                    g_ErrorCode = 38
                                    g_ErrorDesc = "Key Load request to RiTA did not process"
                                    objLog.LogText("KeyLoadReq", 0, 0, g_ErrorDesc)
                                    Return False
                                End If
                            Else
                                ' A False from ProcessToPaymentEngine can come from building,
                                ' sending or parsing, and the send path has already reset the pad.
                                objLog.LogText("KeyLoadReq", 0, 0, "Error Parsing RiTA/IPC Response")
                                Return False
                            End If
                    End Select
                Else
                    objLog.LogText("KeyLoadReq", 0, 0, "Pin Pad not initialized")
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Every exception, including a failed write of DeviceExt.txt after the pad already
            ' holds new keys, ends here with code 38 and a pad reset.
            g_ErrorCode = 38
            g_ErrorDesc = ex.Message
            If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
            objLog.LogText("KeyLoadReq", 0, 0, g_ErrorDesc)
            Return False
        End Try
    End Function
#End Region

#Region "MACReversal"
    ''' <summary>
    ''' Builds and sends a MAC_REVERSAL on the active engine's request object from the values passed
    ''' in, which ProcessCanadianDebit captured before MAC_UPDATE. A KSN is fetched from the pad
    ''' only when the object has none, and the caller reads RiTA.RespResult afterwards to decide
    ''' what to display.
    ''' </summary>
    Private Function MACReversal(ByVal tip As String, ByVal reversalCashback As String, ByVal reversalTrack As String, ByVal reversalAmount As String, ByVal debittype As String) As Boolean
        Select Case m_PaymentEngine
            Case PaymentSoftware.PCCharge
                With PCC
                    ' A KSN fetched here is stored on the request object only, not in m_KSN.
                    If String.IsNullOrEmpty(.KSN) Then
                        If Me.PinPad.RequestKSN Then
                            .KSN = Me.PinPad.GetKSN
                        Else
                            g_ErrorCode = 29
                            g_ErrorDesc = "Error extracting the KSN"
                            objLog.LogText("Charge.MACRev", 0, 0, g_ErrorDesc)
                            Return False
                        End If
                    End If

                    .Cashback = reversalCashback
                    .Amount = reversalAmount
                    .GratuityAmount = tip
                    .Track = reversalTrack
                    .Action = "MAC_REVERSAL"
                    .DebitType = debittype
                End With

            Case PaymentSoftware.RiTA_PAYware
                With RiTA
                    If String.IsNullOrEmpty(.KSN) Then
                        If Me.PinPad.RequestKSN Then
                            .KSN = Me.PinPad.GetKSN
                        Else
                            g_ErrorCode = 29
                            g_ErrorDesc = "Error extracting the KSN"
                            objLog.LogText("Charge.MACRev", 0, 0, g_ErrorDesc)
                            Return False
                        End If
                    End If
                    .Cashback = reversalCashback
                    .Amount = reversalAmount
                    .GratuityAmount = tip
                    .Track = reversalTrack
                    ' Unlike the PCCharge case, RiTA also needs CommandType, and debittype arrives
                    ' in the word form CHECKING or SAVINGS.
                    .CommandType = "DEBIT"
                    .Action = "MAC_REVERSAL"
                    .DebitType = debittype
                End With

        End Select

        ' Engines matched by neither case reach the send with nothing set for the reversal.
        Return Me.ProcessToPaymentEngine(False)

    End Function
#End Region

#Region "Process Transaction to Payment System"
    ''' <summary>
    ''' Configures Comm, builds the request XML from the active engine object plus credentials, and
    ''' sends it either by file drop or with Comm.Send. It then accepts only a response carrying a
    ''' known marker and parses it into the engine object. For PCCharge, a CMD_MAC answer leads to a
    ''' key load into the pad and a second file-drop exchange.
    ''' </summary>
    Private Function ProcessToPaymentEngine(ByVal KeyChange As Boolean) As Boolean
        Dim success As Boolean
        Dim xml As String = String.Empty
        Dim response As String = String.Empty
        Dim KeyLoadSuccess As Boolean = False

        ' IP sets the port, address and SSL settings, while URL and DIAL set only the URL; any
        ' Comm settings not assigned for the chosen type keep whatever an earlier call left.
        Select Case m_CommType
            Case CommType.IP
                Comm.Port = m_Port
                Comm.IPAddress = m_IPAddress
                Comm.SSL = m_SSL
                Comm.SSLCertificate = m_SSLCertificate
            Case CommType.URL
                Comm.URL = m_URL
            Case CommType.DIAL
                Comm.URL = m_URL
        End Select

        Comm.PaymentEngine = CType(m_PaymentEngine, Communications.PaymentSoftware)
        Comm.CommMethod = CType(m_CommType, Communications.CommType)
        Comm.Timeout = m_Timeout

        Select Case m_PaymentEngine

            Case PaymentSoftware.PCCharge

                PCC.User = m_UserID
                PCC.UserPW = m_UserPW
                PCC.MerchantNumber = m_MerchantNumber
                PCC.Processor = m_Processor
                xml = PCC.BuildPCCXML

            Case PaymentSoftware.RiTA_PAYware
                RiTA.UserID = m_UserID
                RiTA.UserPW = m_UserPW
                RiTA.ClientID = m_ClientID
                RiTA.UseTIMPassthrough = b_UseTIMPassthrough
                xml = RiTA.BuildRitaXML()

        End Select

        ' The request is stored even when it is the "0" value that the builders return on failure.
        m_XMLRequest = xml

        If xml = "0" Then
            If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
            objLog.LogText("ProToPE", 0, 0, "Error Building XML")
            Return False
        Else
            ' A file drop is used only for PCCharge with a non-empty m_Path; the KSN and "OMC" are
            ' passed along with the XML.
            If Not (m_Path = String.Empty) And m_PaymentEngine = PaymentSoftware.PCCharge Then
                Comm.Path = m_Path
                Comm.UserID = m_UserID
                response = Comm.FileDropINX(xml, m_KSN, "OMC")
            Else
                response = Comm.Send(xml)
            End If
        End If

        m_XMLResponse = response

        ' The response is accepted only if it is not "0" and one of RESPONSE, XML_REQUEST or
        ' XML_FILE appears at an index above 0. For example, text that starts with RESPONSE and
        ' holds no other marker gives IndexOf 0 and is rejected.
        If (response = "0") Or (((response.IndexOf("RESPONSE")) <= 0) And (response.IndexOf("XML_REQUEST")) <= 0 And (response.IndexOf("XML_FILE")) <= 0) Then
            If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
            objLog.LogText("ProToPE", 0, 0, "Error Sending Transaction: " & g_ErrorDesc)
            Return False
        Else
            ' The flag is cleared only once a response with a marker has arrived; the failure path
            ' above leaves it as set.
            Comm.b_TransactionSent = False

            Select Case m_PaymentEngine
                Case PaymentSoftware.PCCharge
                    If PCC.ParsePCCXML(response) Then
                        ' CMD_MAC means the engine put new keys inside RespInteracData, and
                        ' ParseOMCResponse has to extract them before the pad can load them.
                        If PCC.RespCommand = "CMD_MAC" Then
                            If PCC.ParseOMCResponse(PCC.RespInteracData) Then
                                If PinPad.KeyLoadRequest(CType(m_LanguageCode, PinPad.LanguageCode), PCC.RespMACBlock, PCC.RespTPK, PCC.RespTAK, PCC.RespMACData) Then

                                    ' The pad's response code is dropped back to the engine with
                                    ' "OUX" whether or not it is "00", so the engine learns the
                                    ' outcome in both cases.
                                    response = Comm.FileDropINX(PinPad.GetKeyLoadResponseCode, m_KSN, "OUX")

                                    If PinPad.GetKeyLoadResponseCode <> "00" Then
                                        KeyLoadSuccess = False
                                        g_ErrorCode = 38
                                        g_ErrorDesc = "The PIN pad did not load the keys"
                                    Else
                                        KeyLoadSuccess = True
                                        ' Marking the serial lets GenerateInitFile return True on
                                        ' the next sale, so that sale skips the key load.
                                        MarkInitFile(m_KSN)
                                    End If

                                    ' This check accepts only XML_REQUEST or XML_FILE; RESPONSE
                                    ' alone does not count for the reply to the key-load drop.
                                    If ((response = "0") Or (((response.IndexOf("XML_REQUEST")) <= 0) And (response.IndexOf("XML_FILE")) <= 0)) Then
                                        If IsInitialized Then PinPad.ResetPinPad(m_DisplayString, 1)
                                        objLog.LogText("ProToPE", 0, 0, "Error Sending Transaction: " & g_ErrorDesc)
                                        Return False
                                    Else

                                        success = PCC.ParsePCCXML(response)

                                        ' The result of parsing the reply is stored in success but
                                        ' not returned; only the pad's load outcome decides the
                                        ' result.
                                        Return KeyLoadSuccess

                                    End If

                                Else
                                    objLog.LogText("ProToPE", 0, 0, "PinPad Key Load Request Failed")
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Else
                            ' Any other parsed PCCharge response returns True here, without
                            ' reaching the logging below.
                            Return True
                        End If
                    Else
                        Return False
                    End If

                Case PaymentSoftware.RiTA_PAYware
                    ' For RiTA the result is the parse outcome, which the logging below does not
                    ' change.
                    success = RiTA.ParseRitaXML(response)

            End Select

            If String.IsNullOrEmpty(response) Then
                objLog.LogText("ProToPE", 0, 0, "Error Parsing RiTA/IPC Response")
            Else
                objLog.LogText("ProToPE", 1, 1, "Interac response is parsed.")
            End If
        End If

        ' For an engine matched by neither case, success keeps its default False.
        Return success
    End Function
#End Region

#Region "Generate Init File"
    ''' <summary>
    ''' GSARDebitMsg.txt under m_Path is a random-access file of 64-byte records, each holding a
    ''' serial, an initialised flag and a POS sequence number. The method returns True only when the
    ''' serial's record exists with a flag other than "0", and it copies that sequence number into
    ''' m_GSARSeqNum. Every other case returns False and leads the caller to a key load; after an
    ''' exception the function ends without a Return, so it yields False.
    ''' </summary>
    Private Function GenerateInitFile(ByVal CSN As String) As Boolean
        Dim FileName As String = m_Path & "GSARDebitMsg.txt"
        Dim fileHandle As Integer
        Dim CurrentMsg As GSARDebitMsg
        Dim NumberOfMsgs As Long
        Dim LoopCount As Long
        Dim RecordLen As Long
        Dim CSNString As String
        ' The serial is padded to 16 characters and followed by " 0000010"; for example, serial
        ' "ABC" gives "ABC", 13 spaces, then " 0000010", and that text is padded to 64 when
        ' written.
        Dim InitNumber As String = CSN.PadRight(16, " ") & " 0000010"
        Dim KSNInitialized As String = String.Empty
        Dim fileWriter As StreamWriter

        CSNString = String.Empty 'Initialize String values (new constructor added to constant empty string instead of Null)
        Try

            If File.Exists(FileName) Then

                fileHandle = FreeFile()
                RecordLen = 64
                FileOpen(fileHandle, FileName, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.Shared, RecordLen)
                ' LOF divided by 64 is a Double, and CType rounds it to the nearest whole number;
                ' for example, 130 bytes gives 2.03, so 2 records are read.
                NumberOfMsgs = CType(LOF(fileHandle) / RecordLen, Long)

                For LoopCount = 1 To NumberOfMsgs
                    FileGet(fileHandle, CurrentMsg, LoopCount)
                    CSNString = CurrentMsg.ChipSerialNum
                    KSNInitialized = CurrentMsg.KSNInitialized

                    ' Both sides are trimmed, so the space padding of the stored serial does not
                    ' stop a match.
                    If CSNString.Trim() = CSN.Trim() Then 'Check for matching CSN
                        If KSNInitialized = "0" Then 'If CSN has not been initialized yet
                            Return False
                        Else
                            ' An existing, marked serial keeps its stored sequence number; this
                            ' code never increments it.
                            m_GSARSeqNum = CurrentMsg.POSSeqNum
                            Return True
                        End If
                    End If
                Next LoopCount

                ' A new serial is appended as record NumberOfMsgs + 1, since record numbers start
                ' at 1, with flag "0" and sequence "000001"; m_GSARSeqNum is set to match.
                CurrentMsg.ChipSerialNum = CSN 'If CSN doesn't exist, add it to GSARDebitMSG.txt file
                CurrentMsg.KSNInitialized = "0"
                m_GSARSeqNum = "000001"
                CurrentMsg.POSSeqNum = m_GSARSeqNum
                FilePut(fileHandle, CurrentMsg, NumberOfMsgs + 1)
                Return False ' CSN exists in file but hasn't been initialized yet
            Else
                ' When the file is created, m_GSARSeqNum is not set here.
                fileWriter = File.CreateText(m_Path & "GSARDebitMsg.txt")
                fileWriter.Write(InitNumber.PadRight(64, " "))
                fileWriter.Close()
                Return False ' No file exists with CSN
            End If

        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = "Failed to read GSARDebitMSG file: " & ex.Message
            objLog.LogText("ProToPE", 0, 0, g_ErrorDesc)
            RaiseEvent Err()
        Finally
            ' Finally closes the handle on every return path, including the early returns from
            ' inside the loop.
            FileClose(fileHandle)
        End Try
    End Function

    ''' <summary>
    ''' After a key load, the serial's record in GSARDebitMsg.txt is marked initialised, so later
    ''' sales skip the key load.
    ''' </summary>
    Private Sub MarkInitFile(ByVal CSN As String)
        Dim fileHandle As Integer = FreeFile()
        Dim CurrentMsg As GSARDebitMsg
        Try
            FileOpen(fileHandle, m_Path & "GSARDebitMsg.txt", OpenMode.Random, OpenAccess.ReadWrite, OpenShare.Shared, 64)
            ' Every record whose trimmed serial matches is marked, not just the first one. Errors
            ' are only logged, so ProcessToPaymentEngine still returns True for the load, and the
            ' next sale's GenerateInitFile then finds the flag still "0".
            For LoopCount As Long = 1 To CType(LOF(fileHandle) / 64, Long)
                FileGet(fileHandle, CurrentMsg, LoopCount)
                If CurrentMsg.ChipSerialNum.Trim() = CSN.Trim() Then
                    CurrentMsg.KSNInitialized = "1"
                    FilePut(fileHandle, CurrentMsg, LoopCount)
                End If
            Next
        Catch ex As Exception
            objLog.LogText("ProToPE", 0, 0, "Failed to update GSARDebitMSG file: " & ex.Message)
        Finally
            FileClose(fileHandle)
        End Try
    End Sub
#End Region

#Region "Build MACdata String for Debit Sale"
    
    ''' <summary>
    ''' Builds the MAC data the pad signs for a PCCharge sale by joining the merchant number, a
    ''' two-digit operation ID, the card, the amount, the GSAR sequence number and "*D". Commands
    ''' outside the four cases leave the operation ID empty. On an exception Err is raised and an
    ''' empty string is returned.
    ''' </summary>
    Private Function BuildMACdata() As String
        Dim MACData As String = String.Empty
        Dim OperID As String = String.Empty

        Try
            'Set Operation ID
            Select Case m_Command
                Case Command.Debit_Sale
                    ' This reads the CashBack property through Val, which parses leading numeric
                    ' characters and gives 0 for text that is not numeric; for example, "5.00"
                    ' gives 5, so the ID is "28", while "" gives 0, so it is "27".
                    If Val(CashBack) > 0 Then  'DEBIT SALE/WITHDRAWAL
                        OperID = "28"
                    Else
                        OperID = "27"
                    End If

                Case Command.Debit_Return
                    OperID = "29"

                Case Command.Debit_Void
                    OperID = "44"

                Case Command.Debit_Void_Return
                    OperID = "45"
            End Select

            objLog.LogText("BuildMACData", 2, 2, "Device Display Amount : " & DeviceDisplayAmount)
            ' Example: amount "1250" becomes "00001250" and card "4506" is followed by 15 spaces.
            ' PadRight and PadLeft never truncate, so a longer card or amount shifts every later
            ' field. An empty DeviceDisplayAmount gives m_Amount, as the pad is given.
            MACData = m_MerchantNumber & OperID & m_Card.PadRight(19, " ") & If(DeviceDisplayAmount = String.Empty, m_Amount, DeviceDisplayAmount).PadLeft(8, "0") & m_GSARSeqNum & "*D"

        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = "Failed to build MACData string: " & ex.Message
            objLog.LogText("BuildMACData", 0, 0, g_ErrorDesc)
            RaiseEvent Err()
        End Try

        ' After an exception MACData is still empty, because its only assignment is the statement
        ' that threw.
        Return MACData
    End Function
#End Region

End Class
End Namespace
