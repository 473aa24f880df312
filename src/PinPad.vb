' Drives several models of card terminal for a point-of-sale host. It holds connection settings
' and per-transaction data, sends each request (initialize, PIN, swipe, manual entry, prompts,
' printing, cancel) down the branch for the configured DeviceType, and hands results back through
' read-only properties and events. Mx, Vx700, VSP200 and ppdVerifone_1000 models go through
' DeviceHandler objects, Interac models through the SC5x object, and the 2000, SC5000 and Vx810
' models over the SerialPort SP using STX/ETX frames followed by a GetLrc check character.
' SP_DataReceived stores serial replies in SPData for ExecuteCommand and the polling loops, unless
' SendSimpleMessage or SendMessageWithReply set b_DisableReceiveEvent and read the port
' themselves. SC5x completions set b_TransConfirmed, which the waiting methods poll and reset;
' Initialize must run before device calls, and Clear resets transaction data between transactions.
Option Explicit On

Imports SIM.BELTERIX.Utils
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Text.RegularExpressions

Namespace SIM
    Friend Class PinPad

        ''' <summary>
        ''' Chooses the branch taken by the Select Case statements throughout the class. Set it
        ''' before Initialize, which configures only the handler or port for the chosen model;
        ''' changing it afterwards leaves the new model unconfigured until Initialize runs again.
        ''' </summary>
        Private m_Device As DeviceType
        ''' <summary>
        ''' Kept as text and converted with CInt when SP is configured in Initialize and OpenPort,
        ''' so for the direct serial models it must hold integer text such as "9600"; handler models
        ''' receive the text unchanged.
        ''' </summary>
        Private m_Baud As String
        ''' <summary>
        ''' Converted with CInt for SP in the same way as m_Baud; a non-numeric value makes the
        ''' conversion throw while the port is being configured.
        ''' </summary>
        Private m_DataBits As String
        Private m_DisplayString As String
        Private m_IdleMessage As String
        ''' <summary>
        ''' One-letter parity code. Initialize and OpenPort map only "E", "O" and "N" to
        ''' IO.Ports.Parity; any other value leaves SP with the parity it already had. Handler
        ''' models get the letter unchanged.
        ''' </summary>
        Private m_Parity As String
        Private m_ComPort As String
        ''' <summary>
        ''' Timeout in seconds, held as text; empty means each method's own default. Initialize and
        ''' the ppdVerifone_1000 and Vx810 prompts multiply it by 1000 for millisecond consumers,
        ''' while the Mx prompt methods pass it unchanged. Example: "15" becomes "15000" for the
        ''' handlers in Initialize but stays "15" for objMx800Series.GetPin.
        ''' </summary>
        Private m_Timeout As String
        ''' <summary>
        ''' Result of the last PIN entry together with m_KSN. GetPin skips prompting while both are
        ''' non-empty, so Clear must empty them before the next transaction's PIN is taken.
        ''' </summary>
        Private m_PinBlock As String
        Private m_KSN As String


        ''' <summary>
        ''' Copied into Mx800Series.CommType by Initialize; the IP address, port and SSL fields
        ''' below are copied alongside and take effect only at the next Initialize.
        ''' </summary>
        Private m_MxComm As MxCommType
        Private m_MxIPAddress As String = String.Empty
        Private m_MxPort As String = String.Empty
        Private m_MxSSL As Boolean = False
        Private m_MxSSLCertificate As String = String.Empty
        ''' <summary>
        ''' Last message stored by SP_DataReceived: either a lone control character such as ACK or a
        ''' whole frame with its trailing check character. ExecuteCommand and several loops clear it
        ''' before sending and then poll it, so a newer message overwrites one that was not yet
        ''' read.
        ''' </summary>
        Private SPData As String = String.Empty

        Private m_Amount As String
        Private m_Card As String
        Private m_Track As String
        Private m_Member As String
        Private m_Cashback As String
        Private m_Expdate As String
        Private M_SignatureData As String
        ''' <summary>
        ''' Set only when a handler swipe event carries an IS_RFID entry; Clear puts it back to
        ''' False.
        ''' </summary>
        Private m_isRFID As Boolean = False

        ''' <summary>
        ''' Shared, so every PinPad instance reads and writes the same state through the State
        ''' property.
        ''' </summary>
        Public Shared m_State As PinPadState

        ''' <summary>
        ''' Used only by the direct serial models; WithEvents binds SP_DataReceived and
        ''' SP_ErrorReceived to this port.
        ''' </summary>
        Private WithEvents SP As New SerialPort
        ''' <summary>
        ''' Handler objects for the ppdVerifone_1000, Vx700 and VSP200 models are created with the
        ''' PinPad, so their TypeOf checks succeed from the start; their settings are applied in
        ''' Initialize.
        ''' </summary>
        Private WithEvents objPP1000SE As New DeviceHandler.PP1000SE
        Private WithEvents objVx700 As New DeviceHandler.Vx700
        Private WithEvents objVSP200 As New DeviceHandler.VSP200
        ''' <summary>
        ''' Declared without New, so it stays Nothing until Initialize runs for an Mx model. TypeOf
        ''' checks on Nothing are False and lead to the "Device Error" branches, while methods that
        ''' call it directly need Initialize first. Assigning a new instance to this WithEvents
        ''' field moves the Handles bindings to that instance.
        ''' </summary>
        Private WithEvents objMx800Series As DeviceHandler.Mx800Series
        Private m_PromptForTip As Boolean = False
        Private m_PromptForCashback As Boolean = False
        Private m_PromptForSigCap As Boolean = True
        Private m_PromptForSurchargeConfirmation As Boolean = False
        ''' <summary>
        ''' Read by RequestCardSwipe for Mx models to choose how many swipe attempts are allowed.
        ''' </summary>
        Private m_EnableManualCardEntry As Boolean = False
        ''' <summary>
        ''' Read by RequestCardSwipe for Mx models; when True the handler's manual-entry rollover is
        ''' turned off.
        ''' </summary>
        Private m_SupressManualEntryRollover As Boolean = False
        Private m_LanguageCode As LanguageCode
        Private m_TipAmount As String = String.Empty
        ''' <summary>
        ''' Compared with "DEBIT" in RequestCardSwipe, where that value forces the Mx rollover off.
        ''' </summary>
        Private m_TransType As String
        Private m_MacData As String
        Private m_MacBlock As String
        Private m_DebitType As String
        Private m_TAK As String
        Private m_TPK As String
        Private m_KeyPointer As String
        Private m_SurchargeFlag As String

        Private m_KeyLoadResponseCode As String

        Private m_CashbackAmount As String
        ''' <summary>
        ''' Handshake flag for SC5x work. SC5x_Confirmed sets it after storing its values; the
        ''' waiting loops in ConfirmTransData, PrintData, PerformInteracRequest, RequestKSN and
        ''' KeyLoadRequest poll it and reset it, so one confirmation ends only one wait.
        ''' </summary>
        Private b_TransConfirmed As Boolean = False


        ''' <summary>
        ''' Used for the Interac models; its Cancel, CardSwipeReceived, Confirmed and Err events are
        ''' handled near the end of the class.
        ''' </summary>
        Private WithEvents SC5x As New SC5x
        Public Event PinError()
        Public Event CardSwipe()
        Public Event Cancel()
        Public Event CardSwipeError()
        ''' <summary>
        ''' Set by GetPin on a cancel, by PinPadCancel and by SC5x_Cancel; read by Process,
        ''' ConfirmTransData, PerformInteracRequest and ClearPort. Clear resets it for the next
        ''' transaction.
        ''' </summary>
        Public b_cancelled As Boolean
        ''' <summary>
        ''' Holds the outcome of the last Initialize. Process re-runs Initialize while it is False,
        ''' ChangeDisplay and PinPadCancel send nothing until it is True, and ClosePort clears it
        ''' for the models whose connection it closes.
        ''' </summary>
        Private g_Initialized As Boolean = False

        ''' <summary>
        ''' While True, SP_DataReceived returns at once so that SendSimpleMessage and
        ''' SendMessageWithReply can read SP themselves. Those two leave it True and their callers
        ''' set it back to False; ExecuteCommand and the SPData polling loops only receive replies
        ''' once it is False again.
        ''' </summary>
        Private b_DisableReceiveEvent = False

        ''' <summary>
        ''' Descriptions stored in g_ErrorDesc alongside the numeric g_ErrorCode when an operation
        ''' fails.
        ''' </summary>
        Private Const ERR_INIT_FAILED As String = "Error initializing pin pad"
        Private Const ERR_PIN_FAILED As String = "Error extracting PIN"
        Private Const ERR_CARD_READ_FAILED As String = "Error Reading Card from Device"
        Private Const ERR_LD_FAILED As String = "Unable to open line display"
        Private Const ERR_PP_FAILED As String = "Unable to open Pin Pad"
        Private Const ERR_KP_FAILED As String = "Unable to open Key Pad"
        Private Const ERR_MSR_FAILED As String = "Unable to open Mag Stripe Reader"
        Private Const ERR_CARDENT_FAILED As String = "Manual Card entry failed"
        Private Const INFO_CUST_CANC As String = "Customer cancelled the transaction"
        Private Const ERR_SWIPE_TIMEOUT As String = "Device timeout waiting for customer swipe"
        Private Const ERR_ENTRY_TIMEOUT As String = "Device timeout waiting for customer input"
        Private Const ERR_ENTRY_FAILURE As String = "Data entry failed"
        ''' <summary>
        ''' ASCII control characters for the serial protocol: STX/ETX or SI/SO enclose a message,
        ''' which is followed by one check character from GetLrc; ACK, NAK and EOT arrive as
        ''' single-character replies; FS separates fields and SUB precedes the display text in Z2
        ''' commands.
        ''' </summary>
        Private Const CR As Char = Chr(13)
        Private Const LF As Char = Chr(10)
        Private Const ACK = Chr(6)
        Private Const STX = Chr(2)
        Private Const FS = Chr(28)
        Private Const ETX = Chr(3)
        Private Const EOT As Char = Chr(4)
        Private Const DLE As Char = Chr(16)
        Private Const SOH = Chr(1)
        Private Const MSS = Chr(33)
        Private Const SI = Chr(15)
        Private Const SO = Chr(14)
        Private Const NAK = Chr(21)
        Private Const [SUB] = Chr(26)
        Private Const CAN = Chr(24)

        ''' <summary>
        ''' Passed to Mx800Series.CommType in Initialize to choose a serial or an IP connection for
        ''' Mx devices.
        ''' </summary>
        Public Enum MxCommType

            Serial = 0
            IP = 1

        End Enum

        ''' <summary>
        ''' Stored only in the shared m_State through the State property.
        ''' </summary>
        Public Enum PinPadState
            PPSIdle = 0
            PPSProcess = 1
            PPSCancel = 2
        End Enum

        Public Enum LanguageCode
            English = 0
            French = 1
        End Enum

        ''' <summary>
        ''' Each model's number is fixed here. Models are grouped as the Mx family, the direct
        ''' serial 2000/SC5000/Vx810 models, the Interac models served by SC5x, and single handlers
        ''' for ppdVerifone_1000, Vx700 and VSP200; POSAPP makes Process succeed without device
        ''' work.
        ''' </summary>
        Public Enum DeviceType
            ppdVerifone_1000 = 0
            ppdVerifone_2000 = 1
            ppdVerifone_SC5000 = 2
            ppdVerifone_Mx830 = 4
            ppdVerifone_Mx850 = 5
            ppdVerifone_MX870 = 6
            ppdVerifone_SC5000_Interac = 7
            ppdVerifone_MX860 = 8
            ppdVerifone_Vx810 = 9
            ppdVerifone_Vx810_Duet = 10
            ppdVerifone_Vx810_Interac = 11
            ppdVerifone_Vx810_Duet_Interac = 12
            ppdVerifone_Mx880 = 13
            ppdVerifone_VSP200 = 14
            ppdVerifone_Mx760 = 15
            ppdVerifone_Vx700 = 16
            ppdVerifone_POSAPP = 17
        End Enum

        ''' <summary>
        ''' Nothing is done here; the caller sets Device and the connection properties and then
        ''' calls Initialize or Process.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Property PromptForTip() As Boolean
            Get
                Return m_PromptForTip
            End Get
            Set(ByVal Value As Boolean)
                m_PromptForTip = Value
            End Set
        End Property


        Public Property PromptForCashback() As Boolean
            Get
                Return m_PromptForCashback
            End Get
            Set(ByVal Value As Boolean)
                m_PromptForCashback = Value
            End Set
        End Property

        Public Property PromptForSigCap() As Boolean
            Get
                Return m_PromptForSigCap
            End Get
            Set(ByVal Value As Boolean)
                m_PromptForSigCap = Value
            End Set
        End Property

        Public Property PromptForSurchargeConfirmation() As Boolean
            Get
                Return m_PromptForSurchargeConfirmation
            End Get
            Set(ByVal Value As Boolean)
                m_PromptForSurchargeConfirmation = Value
            End Set
        End Property

        Public Property MxSSLCertificate() As String
            Get
                Return m_MxSSLCertificate
            End Get
            Set(ByVal Value As String)
                m_MxSSLCertificate = Value
            End Set
        End Property


        Public Property MxSSL() As Boolean
            Get
                Return m_MxSSL
            End Get
            Set(ByVal Value As Boolean)
                m_MxSSL = Value
            End Set
        End Property


        Public Property MxIPAddress() As String
            Get
                Return m_MxIPAddress
            End Get
            Set(ByVal Value As String)
                m_MxIPAddress = Value
            End Set
        End Property

        Public Property MxPort() As String
            Get
                Return m_MxPort
            End Get
            Set(ByVal Value As String)
                m_MxPort = Value
            End Set
        End Property
        Public Property MxCommSetting() As MxCommType
            Get
                Return m_MxComm
            End Get

            Set(ByVal Value As MxCommType)
                m_MxComm = Value
            End Set
        End Property
        Public Property Device() As DeviceType
            Get
                Return m_Device
            End Get
            Set(ByVal Value As DeviceType)
                m_Device = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the shared m_State, so setting it on one instance changes it for all.
        ''' </summary>
        Public Property State() As PinPadState
            Get
                Return m_State
            End Get
            Set(ByVal Value As PinPadState)
                m_State = Value
            End Set
        End Property
        Public Property Baud() As String
            Get
                Return m_Baud
            End Get

            Set(ByVal Value As String)
                m_Baud = Value
            End Set
        End Property

        Public Property DataBits() As String
            Get
                Return m_DataBits
            End Get
            Set(ByVal Value As String)
                m_DataBits = Value
            End Set
        End Property

        ''' <summary>
        ''' Seconds as text; see m_Timeout for how each method converts or defaults it.
        ''' </summary>
        Public Property TimeOut() As String
            Get
                Return m_Timeout
            End Get

            Set(ByVal Value As String)
                m_Timeout = Value
            End Set
        End Property

        Public Property DisplayString() As String
            Get
                Return m_DisplayString
            End Get

            Set(ByVal Value As String)
                m_DisplayString = Value
            End Set
        End Property

        ''' <summary>
        ''' Expects "E", "O" or "N"; see m_Parity.
        ''' </summary>
        Public Property Parity() As String
            Get
                Return m_Parity
            End Get
            Set(ByVal Value As String)
                m_Parity = Value
            End Set
        End Property

        Public Property ComPort() As String
            Get
                Return m_ComPort
            End Get
            Set(ByVal Value As String)
                m_ComPort = Value
            End Set
        End Property

        Public Property MacData() As String
            Get
                Return m_MacData
            End Get

            Set(ByVal Value As String)
                m_MacData = Value
            End Set
        End Property
        Public Property IdleMessage(ByVal vNewValue As String)
            Get
                IdleMessage = m_IdleMessage
            End Get
            Set(ByVal Value)
                m_IdleMessage = Value
            End Set
        End Property

        Public Property EnableManualCardEntry() As Boolean
            Get
                Return m_EnableManualCardEntry
            End Get
            Set(ByVal value As Boolean)
                m_EnableManualCardEntry = value
            End Set
        End Property

        Public Property SupressManualEntryRollover() As Boolean
            Get
                Return m_SupressManualEntryRollover
            End Get
            Set(ByVal value As Boolean)
                m_SupressManualEntryRollover = value
            End Set
        End Property

        Public Property Amount() As String
            Get
                Return m_Amount
            End Get
            Set(ByVal Value As String)
                m_Amount = Value
            End Set
        End Property

        Public Property Card() As String
            Get
                Return m_Card
            End Get
            Set(ByVal Value As String)
                m_Card = Value
            End Set
        End Property

        Public Property Track() As String
            Get
                Return m_Track
            End Get
            Set(ByVal Value As String)
                m_Track = Value
            End Set
        End Property

        Public Property Member() As String
            Get
                Return m_Member
            End Get
            Set(ByVal Value As String)
                m_Member = Value
            End Set
        End Property

        Public Property IsRFID() As Boolean
            Get
                Return m_isRFID
            End Get
            Set(ByVal Value As Boolean)
                m_isRFID = Value
            End Set
        End Property

        Public Property Cashback() As String
            Get
                Return m_Cashback
            End Get
            Set(ByVal Value As String)
                m_Cashback = Value
            End Set
        End Property

        Public Property Expdate() As String
            Get
                Return m_Expdate
            End Get
            Set(ByVal Value As String)
                m_Expdate = Value
            End Set
        End Property

        ''' <summary>
        ''' Filled by GetPin or PerformInteracRequest and emptied by Clear.
        ''' </summary>
        Public ReadOnly Property GetPinBlock() As String
            Get
                Return m_PinBlock
            End Get
        End Property

        Public ReadOnly Property GetKSN() As String
            Get
                Return m_KSN
            End Get
        End Property

        Public Property Language() As LanguageCode
            Get
                Return m_LanguageCode
            End Get
            Set(ByVal value As LanguageCode)
                m_LanguageCode = value
            End Set
        End Property

        Public ReadOnly Property GetKeyLoadResponseCode() As String
            Get
                Return m_KeyLoadResponseCode
            End Get
        End Property

        ''' <summary>
        ''' Read from SC5x on each access rather than from a field of this class.
        ''' </summary>
        Public ReadOnly Property GetLanguageCode() As String
            Get
                Return SC5x.GetLanguageCode
            End Get
        End Property

        Public ReadOnly Property GetSignatureData() As String
            Get
                Return M_SignatureData
            End Get
        End Property

        Public ReadOnly Property GetMember() As String
            Get
                Return m_Member
            End Get
        End Property

        Public ReadOnly Property GetTrackData() As String
            Get
                Return m_Track
            End Get
        End Property

        Public ReadOnly Property GetExpDate() As String
            Get
                Return m_Expdate
            End Get
        End Property

        Public ReadOnly Property GetCard() As String
            Get
                Return m_Card
            End Get
        End Property

        Public ReadOnly Property IsInitialized() As Boolean
            Get
                Return g_Initialized
            End Get
        End Property

        ''' <summary>
        ''' This and the cashback and surcharge values are copied from SC5x by SC5x_Confirmed after
        ''' a ConfirmTransData exchange.
        ''' </summary>
        Public ReadOnly Property GetTipAmount() As String
            Get
                Return m_TipAmount
            End Get
        End Property

        Public ReadOnly Property GetTransType() As String
            Get
                Return m_TransType
            End Get
        End Property

        Public ReadOnly Property GetMacBlock() As String
            Get
                Return m_MacBlock
            End Get
        End Property

        Public ReadOnly Property GetDebitType() As String
            Get
                Return m_DebitType
            End Get
        End Property

        Public ReadOnly Property GetTAK() As String
            Get
                Return m_TAK
            End Get
        End Property

        Public ReadOnly Property GetTPK() As String
            Get
                Return m_TPK
            End Get
        End Property

        Public ReadOnly Property GetKeyPointer() As String
            Get
                Return m_KeyPointer
            End Get
        End Property

        Public ReadOnly Property GetCashBackAmount() As String
            Get
                Return m_CashbackAmount
            End Get
        End Property

        Public ReadOnly Property GetSurchargeFlag() As String
            Get
                Return m_SurchargeFlag
            End Get
        End Property

        ''' <summary>
        ''' Runs the PIN step of a transaction and returns True on success, recording failures in
        ''' g_ErrorCode and g_ErrorDesc. When Initialize fails here g_Initialized stays False, so
        ''' the next Process call tries to initialize again, and the failure itself shows up through
        ''' GetPin.
        ''' </summary>
        Function Process() As Boolean

            Try
                ' POSAPP mode returns success before any device call, so no PIN block or KSN is
                ' captured on this path.
                If m_Device = DeviceType.ppdVerifone_POSAPP Then
                    'We are in POS APP mode.
                    Return True
                End If


                'check if the pin pad has been initialized
                If Not g_Initialized Then Initialize()

                ' A False result is split by b_cancelled: a cancel by customer or cashier is
                ' reported as Process_Cancelled_by_User, anything else as code 29 with the PIN
                ' failure text.
                If Not GetPin() Then


                    If b_cancelled Then
                        g_ErrorCode = Errors.Process_Cancelled_by_User
                        g_ErrorDesc = INFO_CUST_CANC
                        objLog.LogText(Me.GetType.Name & ".Process", LogSeverity.info, 2, "Transaction was cancelled")
                        Return False
                    Else
                        g_ErrorCode = 29
                        g_ErrorDesc = ERR_PIN_FAILED
                        objLog.LogText(Me.GetType.Name & ".Process", LogSeverity.info, 2, "Pin Entry Failed")
                        Return False
                    End If
                End If

            Catch ex As Exception

                ' Exceptions from Initialize or GetPin, such as CDbl failing on a non-numeric
                ' m_Timeout, end up here as code 20 with the exception message.
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                objLog.LogText(Me.GetType.Name & ".Process", LogSeverity.ErrorSeverity, 0, "Exception: " & ex.Message)
                Return False
            End Try

            Return True

        End Function

        ''' <summary>
        ''' Shows DisplayString on the configured pad. VSP200 and models not listed ignore the
        ''' request; direct serial models go through ChangeDisplay, which sends only after
        ''' Initialize; handler models need a non-empty string and a handler implementing
        ''' IDisplaySupport, otherwise code 20 is recorded.
        ''' </summary>
        Sub RefreshDisplay(ByVal DisplayString As String)
            objLog.LogText(Me.GetType.Name & ".Display", LogSeverity.warning, 1, "Refreshing Pin Pad Display: " & DisplayString)
            Try
                Select Case m_Device
                    Case DeviceType.ppdVerifone_VSP200

                    Case DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        ChangeDisplay(DisplayString)
                    Case DeviceType.ppdVerifone_Vx700
                        If String.IsNullOrEmpty(DisplayString) = False Then
                            If TypeOf objVx700 Is DeviceHandler.IDisplaySupport Then
                                objVx700.SetDisplay(DisplayString)
                            Else
                                g_ErrorCode = 20
                                g_ErrorDesc = "Device Error"
                                objLog.LogText(Me.GetType.Name & ".Init", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                            End If
                        End If
                    Case DeviceType.ppdVerifone_1000
                        If String.IsNullOrEmpty(DisplayString) = False Then
                            If TypeOf objPP1000SE Is DeviceHandler.IDisplaySupport Then
                                ' This model's display receives the text in upper case.
                                objPP1000SE.SetDisplay(DisplayString.ToUpper)
                            Else
                                g_ErrorCode = 20
                                g_ErrorDesc = "Device Error"
                                objLog.LogText(Me.GetType.Name & ".Init", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                            End If
                        End If
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        If String.IsNullOrEmpty(DisplayString) = False Then
                            If TypeOf objMx800Series Is DeviceHandler.IDisplaySupport Then
                                ' The exact text "Slide card" is not sent to Mx devices; any other
                                ' non-empty text is, so their current screen stays as it is for
                                ' that message.
                                Select Case DisplayString
                                    Case "Slide card"
                                        'Do nothing dont refresh display.
                                    Case Else
                                        objMx800Series.SetDisplay(DisplayString)
                                End Select

                            Else
                                g_ErrorCode = 20
                                g_ErrorDesc = "Device Error"
                                objLog.LogText(Me.GetType.Name & ".Init", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                            End If
                        End If
                End Select

            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                objLog.LogText(Me.GetType.Name & ".Refresh", LogSeverity.ErrorSeverity, 0, "Exception: " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Configures and opens the connection for m_Device, returns whether the device answered,
        ''' and stores that in g_Initialized. Handler models get the serial settings and a timeout
        ''' in milliseconds and report through Initialize.Result; direct serial models are opened
        ''' here and sent a reset command; Interac models delegate to SC5x.Initialize. POSAPP and
        ''' other models not listed leave the result False.
        ''' </summary>
        Function Initialize() As Boolean
            Dim HostString As String
            Dim ReplyString As String
            Dim RtnVal As Boolean
            objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.info, 2, "Enter")
            Select Case m_Device
                Case DeviceType.ppdVerifone_VSP200
                    If TypeOf objVSP200 Is DeviceHandler.IDeviceHandler Then
                        objVSP200.SerialBaud = m_Baud
                        objVSP200.SerialPort = m_ComPort
                        objVSP200.SerialDataBits = m_DataBits
                        objVSP200.SerialStopBits = CStr(StopBits.One)
                        objVSP200.SerialParity = m_Parity
                        ' Empty means 10000 ms; otherwise seconds become milliseconds, e.g. "12"
                        ' gives "12000". There is no Try in this branch, so a non-numeric value
                        ' makes CDbl throw out of Initialize to its caller.
                        If m_Timeout = "" Then
                            objVSP200.TimeOut = "10000"
                        Else
                            objVSP200.TimeOut = CStr(CDbl(m_Timeout) * 1000)
                        End If
                        RtnVal = objVSP200.Initialize.Result

                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                    End If
                Case DeviceType.ppdVerifone_Vx700
                    If TypeOf objVx700 Is DeviceHandler.IDeviceHandler Then
                        objVx700.SerialBaud = m_Baud
                        objVx700.SerialPort = m_ComPort
                        objVx700.SerialDataBits = m_DataBits
                        objVx700.SerialStopBits = CStr(StopBits.One)
                        objVx700.SerialParity = m_Parity
                        If m_Timeout = "" Then
                            objVx700.TimeOut = "10000"
                        Else
                            objVx700.TimeOut = CStr(CDbl(m_Timeout) * 1000)
                        End If
                        RtnVal = objVx700.Initialize.Result

                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                    End If
                Case DeviceType.ppdVerifone_1000
                    If TypeOf objPP1000SE Is DeviceHandler.IDeviceHandler Then
                        objPP1000SE.SerialBaud = m_Baud
                        objPP1000SE.SerialPort = m_ComPort
                        objPP1000SE.SerialDataBits = m_DataBits
                        objPP1000SE.SerialStopBits = CStr(StopBits.One)
                        objPP1000SE.SerialParity = m_Parity
                        If m_Timeout = "" Then
                            objPP1000SE.TimeOut = "10000"
                        Else
                            objPP1000SE.TimeOut = CStr(CDbl(m_Timeout) * 1000)
                        End If
                        RtnVal = objPP1000SE.Initialize.Result

                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                    End If
                Case DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.warning, 1, "Serial Port, RS232 Type Device " & m_Device.ToString())
                    Try
                        With SP
                            ' SerialPort does not allow PortName to change while the port is open,
                            ' so an open port is closed before it is reconfigured.
                            If .IsOpen Then
                                .Close()
                            End If

                            .BaudRate = CInt(m_Baud)
                            .PortName = m_ComPort
                            .DataBits = CInt(m_DataBits)
                            ' Bounds each blocking ReadChar in SendSimpleMessage and
                            ' SP_DataReceived to 5 seconds.
                            .ReadTimeout = 5000
                            .StopBits = StopBits.One

                            Select Case m_Parity
                                Case "E"
                                    .Parity = IO.Ports.Parity.Even
                                Case "O"
                                    .Parity = IO.Ports.Parity.Odd
                                Case "N"
                                    .Parity = IO.Ports.Parity.None

                            End Select

                            objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.warning, 1, "ComPort: " & m_ComPort & ", Baud: " & m_Baud & ", Databits: " & m_DataBits & ", Parity: " & m_Parity)

                            .Open()

                            ' This frame is first written raw with no check character, then
                            ' ExecuteCommand sends it again after reopening the port through
                            ' OpenPort and appending GetLrc. Worked check character: '1' (0x31)
                            ' XOR '1' (0x31) XOR ETX (0x03) gives 0x03.
                            HostString = STX & "11" & ETX

                            WriteToPort(HostString)

                            'Pause for device to respond
                            Thread.Sleep(500)
                            ' ExecuteCommand clears SPData before sending, so the reply examined
                            ' below belongs to this second send.
                            ReplyString = ExecuteCommand(HostString, 5) 'Note execute command takes timeout in seconds

                            ' Only the first character of the reply is checked. An empty reply,
                            ' meaning ExecuteCommand timed out, skips both checks and leaves
                            ' RtnVal False.
                            If ReplyString.Length > 0 Then
                                'Check for ack
                                If Asc(ReplyString) = Asc(ACK) Then
                                    'Pin pad is reset
                                    RtnVal = True
                                    objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.warning, 1, "Pin pad initialized")
                                Else
                                    'Device on VX800 may already be in pin access try reset.
                                    If m_Device = DeviceType.ppdVerifone_Vx810 Or
                                       m_Device = DeviceType.ppdVerifone_Vx810_Duet Or
                                       m_Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Or
                                       m_Device = DeviceType.ppdVerifone_Vx810_Interac Then
                                        ' Vx810 models retry with SI/SO framing; the other models
                                        ' resend the STX form unchanged.
                                        HostString = SI & "11" & SO
                                    Else
                                        HostString = STX & "11" & ETX
                                    End If

                                    'Pause for device to respond
                                    Thread.Sleep(500)
                                    ReplyString = ExecuteCommand(HostString, 5) 'Note execute command takes timeout in seconds
                                    If ReplyString.Length > 0 Then
                                        If Asc(ReplyString) = Asc(ACK) Then
                                            RtnVal = True
                                            objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.info, 2, "Pin pad initialized")
                                        Else
                                            RtnVal = False
                                            objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.info, 2, "Pin pad NOT initialized")
                                        End If
                                    Else
                                        RtnVal = False
                                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Pin pad NOT initialized. No Response Length.")
                                    End If
                                End If
                            End If

                            ' SC5000 and Vx810 models are sent Q42 whatever the reset outcome; its
                            ' reply is read into ReplyString but not examined, and RtnVal is not
                            ' changed. GetPin sends the same command after PIN entry.
                            If Device = DeviceType.ppdVerifone_SC5000 Or
                         Device = DeviceType.ppdVerifone_Vx810 Or
                         Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                ReplyString = String.Empty
                                HostString = STX & "Q42" & ETX
                                'Pause for device to respond
                                Thread.Sleep(500)
                                ReplyString = ExecuteCommand(HostString, 5)
                            End If

                        End With

                    Catch ex As Exception
                        g_ErrorCode = 20
                        g_ErrorDesc = ex.Message
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Exception: " & ex.Message)
                    End Try
                Case DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx760
                    ' A new handler is built for every Initialize call and replaces the previous
                    ' instance, so settings or state on the old object are not carried over.
                    objMx800Series = New DeviceHandler.Mx800Series(m_Device)
                    If TypeOf objMx800Series Is DeviceHandler.IDeviceHandler Then
                        With objMx800Series
                            .SerialBaud = m_Baud
                            .SerialPort = m_ComPort
                            .SerialDataBits = m_DataBits
                            .SerialStopBits = CStr(StopBits.One)
                            .SerialParity = m_Parity
                            ' Besides the serial settings, Mx devices receive the IP address, port
                            ' and SSL options; CommType decides which of the two connections the
                            ' handler uses.
                            .CommType = m_MxComm
                            .IPAddress = m_MxIPAddress
                            .IPPort = m_MxPort
                            .UseSSL = m_MxSSL
                            .SSLCertificate = m_MxSSLCertificate
                            If m_Timeout = "" Then
                                .TimeOut = "10000"
                            Else
                                .TimeOut = CStr(CDbl(m_Timeout) * 1000)
                            End If
                        End With

                        RtnVal = objMx800Series.Initialize.Result
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Invalid device object type.")
                    End If
                ' Interac models hand the serial settings to SC5x, whose Initialize result is
                ' returned; an exception also raises PinError for listeners.
                Case DeviceType.ppdVerifone_Vx810_Duet_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_SC5000_Interac
                    Try
                        With SC5x
                            .Baud = m_Baud
                            .DataBits = m_DataBits
                            .Parity = m_Parity
                            .ComPort = m_ComPort
                            .StopBits = CStr(StopBits.One)
                            RtnVal = .Initialize
                        End With

                    Catch ex As Exception
                        g_ErrorCode = 20
                        g_ErrorDesc = ex.Message
                        objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.ErrorSeverity, 0, "Exception: " & ex.Message)
                        RaiseEvent PinError()
                    End Try

            End Select
            ' A failed run stores False, so Process calls Initialize again on its next invocation.
            g_Initialized = RtnVal
            objLog.LogText(Me.GetType.Name & ".Initialize", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Collects an encrypted PIN block and KSN for m_Card and returns True when both were
        ''' captured. Values already present skip the prompt. Handler models call their GetPin,
        ''' adding ParsePin for ppdVerifone_1000 and Vx700; direct serial models exchange raw frames
        ''' over SP; a customer or cashier cancel sets b_cancelled so Process can tell it from a
        ''' failure. VSP200, Interac and unlisted models return False.
        ''' </summary>
        Private Function GetPin() As Boolean
            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.info, 2, "Enter")
            Dim ReplyString As String
            Dim RtnVal As Boolean
            Dim GotPin As Boolean
            Dim lrcv As String
            Dim currentChar As String
            Dim i As Integer
            Dim ret_offset As Integer
            Dim HostString As String
            Dim LrcReply As String
            ret_offset = 0
            i = 0

            ' Both values must be non-empty to skip; a KSN left over without a PIN block, or the
            ' reverse, still leads to a new prompt.
            If Not (String.IsNullOrEmpty(m_PinBlock) Or String.IsNullOrEmpty(m_KSN)) Then
                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.info, 2, " : PinBlock and KSN present, skipping pin entry.")
                GotPin = True
            Else

                Select Case m_Device 'Get ready to read the pin

                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        If TypeOf objMx800Series Is DeviceHandler.IPINSupport Then
                            'Configure the object
                            Dim vals As Hashtable = New Hashtable
                            vals.Add("ACCOUNT", m_Card)
                            Dim pinTimeout As String = String.Empty
                            ' The Mx handler gets the timeout as seconds text, default "10",
                            ' unlike the millisecond value Initialize gave it; this call
                            ' overwrites that earlier setting.
                            If String.IsNullOrEmpty(m_Timeout) Then
                                pinTimeout = "10"
                            Else
                                pinTimeout = m_Timeout
                            End If
                            objMx800Series.TimeOut = pinTimeout

                            Dim res As DeviceHandler.Result = objMx800Series.GetPin(vals)
                            If res.Result Then
                                m_PinBlock = CStr(res.ReturnValues("PIN"))
                                m_KSN = CStr(res.ReturnValues("KSN"))
                                GotPin = res.Result
                            Else
                                Select Case res.ResultStatus
                                    Case DeviceHandler.Result.RStatus.RECIEVED_EOT
                                        g_ErrorCode = Errors.Process_Cancelled_by_User
                                        g_ErrorDesc = INFO_CUST_CANC
                                        b_cancelled = True
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                    ' A cashier cancel sets b_cancelled but records no error code
                                    ' here; Process then records the cancel code itself.
                                    Case DeviceHandler.Result.RStatus.TRANSACTION_CANCELED
                                        b_cancelled = True
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Cashier canceled transaction.")
                                    Case Else
                                        g_ErrorCode = 29
                                        g_ErrorDesc = ERR_PIN_FAILED
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                        RaiseEvent PinError()
                                End Select
                            End If
                        Else
                            g_ErrorCode = 20
                            g_ErrorDesc = "Device Error"
                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IPINSupport not present.")
                        End If
                    Case DeviceType.ppdVerifone_1000
                        If TypeOf objPP1000SE Is DeviceHandler.IPINSupport Then
                            'Configure the object
                            Dim vals As Hashtable = New Hashtable
                            With vals
                                .Add("AMOUNT", m_Amount)
                                .Add("ACCOUNT", m_Card)
                            End With
                            ' Fixed timeouts are used on this model and on the Vx700 below
                            ' ("30000" and "30"), not m_Timeout.
                            objPP1000SE.TimeOut = "30000"

                            Dim res As DeviceHandler.Result = objPP1000SE.GetPin(vals)
                            If res.Result Then
                                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, res.Result.ToString)
                                ' The raw handler text is parsed separately; res is replaced by
                                ' the parse result, so GotPin reflects whether parsing succeeded.
                                res = objPP1000SE.ParsePin(res.ResultText)
                                If res.Result Then
                                    m_PinBlock = CStr(res.ReturnValues("PIN"))
                                    m_KSN = CStr(res.ReturnValues("KSN"))
                                Else
                                    g_ErrorCode = 29
                                    g_ErrorDesc = ERR_PIN_FAILED
                                    objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                    RaiseEvent PinError()
                                End If
                                GotPin = res.Result
                            Else
                                Select Case res.ResultStatus
                                    Case DeviceHandler.Result.RStatus.RECIEVED_EOT
                                        g_ErrorCode = Errors.Process_Cancelled_by_User
                                        g_ErrorDesc = INFO_CUST_CANC
                                        b_cancelled = True
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                    Case Else
                                        g_ErrorCode = 29
                                        g_ErrorDesc = ERR_PIN_FAILED
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                        RaiseEvent PinError()
                                End Select
                            End If
                        Else
                            g_ErrorCode = 20
                            g_ErrorDesc = "Device Error"
                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IPINSupport not present.")
                        End If
                    Case DeviceType.ppdVerifone_Vx700
                        If TypeOf objVx700 Is DeviceHandler.IPINSupport Then
                            'Configure the object
                            Dim vals As Hashtable = New Hashtable
                            With vals
                                .Add("AMOUNT", m_Amount)
                                .Add("ACCOUNT", m_Card)
                            End With
                            objVx700.TimeOut = "30"

                            Dim res As DeviceHandler.Result = objVx700.GetPin(vals)
                            If res.Result Then
                                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, res.Result.ToString)
                                res = objVx700.ParsePin(res.ResultText)
                                If res.Result Then
                                    m_PinBlock = CStr(res.ReturnValues("PIN"))
                                    m_KSN = CStr(res.ReturnValues("KSN"))
                                Else
                                    g_ErrorCode = 29
                                    g_ErrorDesc = ERR_PIN_FAILED
                                    objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                    RaiseEvent PinError()
                                End If
                                GotPin = res.Result
                            Else
                                Select Case res.ResultStatus
                                    Case DeviceHandler.Result.RStatus.RECIEVED_EOT
                                        g_ErrorCode = Errors.Process_Cancelled_by_User
                                        g_ErrorDesc = INFO_CUST_CANC
                                        b_cancelled = True
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                    Case Else
                                        g_ErrorCode = 29
                                        g_ErrorDesc = ERR_PIN_FAILED
                                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                        RaiseEvent PinError()
                                End Select
                            End If
                        Else
                            g_ErrorCode = 20
                            g_ErrorDesc = "Device Error"
                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IPINSupport not present.")
                        End If
                    Case DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet

                        objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Serial Port, RS232 Type Device " & m_Device.ToString())
                        Try
                            With SP
                                ' If the port was closed, for example after ClosePort, Initialize
                                ' reopens and resets the pad before the PIN request is sent.
                                If Not .IsOpen Then
                                    Me.Initialize()
                                End If
                                If m_Device = DeviceType.ppdVerifone_Vx810 Or
                                    m_Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                    ' Vx810 models get a Z62 request carrying the account followed
                                    ' by fixed FS-separated prompt text; the other serial models
                                    ' get the "70" request with the account and, after FS and "D",
                                    ' the amount.
                                    HostString = STX + "Z62." + m_Card + FS + "0412YPlease Enter Pin" & FS & " " & FS & "Processing..." + ETX
                                Else
                                    'Old command
                                    HostString = STX + "70" + m_Card + FS + "D" + m_Amount + ETX
                                End If

                                ' ExecuteCommand appends the check character and waits up to 5
                                ' seconds. Only a first character of ACK lets the PIN step
                                ' continue; NAK or any other reply leaves RtnVal False.
                                ReplyString = ExecuteCommand(HostString, 5)
                                If Len(ReplyString) > 0 Then
                                    Select Case Asc(ReplyString)
                                        Case Asc(ACK)
                                            'Got the ack
                                            RtnVal = True
                                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.info, 2, "Initial ACK received")
                                        Case Asc(NAK)
                                            'Got the nak
                                            RtnVal = False
                                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Initial NAK received")
                                    End Select
                                End If

                                'Reset the host string for the next request to the pin pad
                                If RtnVal Then
                                    HostString = String.Empty
                                    ReplyString = String.Empty
                                    lrcv = String.Empty
                                    RtnVal = False
                                    objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Grabbing Pin Data Now")
                                    Sleep(2000)
                                    ' HostString is empty, so GetLrc returns empty and nothing is
                                    ' written; this call only clears SPData and waits up to 30
                                    ' seconds for the pad's next message, which is the PIN reply.
                                    ReplyString = ExecuteCommand(HostString, 30)
                                    If Len(ReplyString) > 0 Then
                                        Select Case Asc(ReplyString)
                                            Case Asc(EOT)
                                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                                g_ErrorDesc = INFO_CUST_CANC
                                                b_cancelled = True
                                                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                            Case Asc(ACK)
                                                'Got the ack
                                                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.warning, 1, "Got the pin")
                                            Case Asc(NAK)
                                                'Got the nak
                                                g_ErrorCode = 29
                                                g_ErrorDesc = ERR_PIN_FAILED
                                                objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin entry failed")
                                                RaiseEvent PinError()
                                        End Select
                                        ' The reply must be an STX frame. The check character
                                        ' after ETX is compared with GetLrc over the frame up to
                                        ' and including ETX; a match is acknowledged and parsed, a
                                        ' mismatch is answered with NAK and GotPin stays False.
                                        If ReplyString.StartsWith(STX) And ReplyString.IndexOf(ETX) > 0 Then
                                            i = ReplyString.IndexOf(ETX)
                                            currentChar = ReplyString.Substring(i + 1, 1)

                                            'We need to calculate the lrc (but minus 3 of the bytes since we
                                            'just read those in
                                            HostString = ReplyString.Substring(0, i + 1)
                                            LrcReply = GetLrc(HostString)
                                            If Asc(LrcReply) = Asc(currentChar) Then
                                                WriteToPort(ACK)
                                                ' Worked example for a 40-character reply: the PIN
                                                ' block is Substring(22, 16), positions 22 to 37,
                                                ' with ETX at 38 and the check character at 39; the
                                                ' KSN is Substring(4, 18), positions 4 to 21, after
                                                ' STX and the three-character code.
                                                m_PinBlock = ReplyString.Substring(ReplyString.Length - 18, 16) 'This should be the pin block (16 characters)
                                                m_KSN = ReplyString.Substring(4, ReplyString.Length - 22)   'This should be the ksn of unknown length at this point
                                                GotPin = True
                                            Else
                                                'Send a nak
                                                WriteToPort(NAK)
                                            End If
                                        End If


                                    End If
                                Else
                                    g_ErrorCode = 29
                                    g_ErrorDesc = ERR_PIN_FAILED
                                    objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Pin Entry failed. May have timeout")
                                    GotPin = False
                                End If


                                ' After the exchange SC5000 and Vx810 models get Q42 with its
                                ' check character, written directly without waiting for a reply.
                                If Me.Device = DeviceType.ppdVerifone_SC5000 Or
                                 Me.Device = DeviceType.ppdVerifone_Vx810 Or
                                 m_Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                    HostString = String.Empty
                                    'Readjust the key pad class once the pin pad work is done
                                    HostString = STX & "Q42" & ETX
                                    ReplyString = String.Empty
                                    lrcv = GetLrc(HostString)
                                    'If we had an lrc then add it to the end of the hoststring
                                    HostString = HostString + lrcv
                                    WriteToPort(HostString)

                                End If
                            End With
                        Catch ex As Exception
                            g_ErrorCode = 20
                            g_ErrorDesc = ex.Message
                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Exception : " & ex.Message)
                        End Try

                    ' There is no PIN path for the VSP200, so GetPin returns False for it even
                    ' when the handler supports IPINSupport.
                    Case DeviceType.ppdVerifone_VSP200
                        If Not TypeOf objVSP200 Is DeviceHandler.IPINSupport Then
                            g_ErrorCode = 20
                            g_ErrorDesc = "Device Error"
                            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IPINSupport not present.")
                        End If
                    Case Else

                End Select
            End If
            objLog.LogText(Me.GetType.Name & ".GetPin", LogSeverity.info, 2, "Exit")
            Return GotPin
        End Function
        ''' <summary>
        ''' Returns the pad to an idle state, showing Display where that model supports it. Handler
        ''' models are initialized again and then reset; Vx810 models only change the display; 2000
        ''' and SC5000 get Q2, and SC5000 also Q42; Interac models call SC5x.Reset.
        ''' </summary>
        Public Sub ResetPinPad(ByVal Display As String, ByVal OmniDisplay As Integer)
            objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.info, 2, "Enter")

            Dim ReplyString As String
            Dim HostString As String

            Select Case Device
                Case DeviceType.ppdVerifone_1000
                    If TypeOf objPP1000SE Is DeviceHandler.IDeviceHandler Then
                        ' Initialize reapplies the handler's stored settings before the reset.
                        objPP1000SE.Initialize()
                        objPP1000SE.Reset()
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If
                Case DeviceType.ppdVerifone_VSP200
                    If TypeOf objVSP200 Is DeviceHandler.IDeviceHandler Then
                        objVSP200.Initialize()
                        objVSP200.Reset()
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If


                Case DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    ReplyString = String.Empty
                    If Device = DeviceType.ppdVerifone_Vx810 Or
                       Device = DeviceType.ppdVerifone_Vx810_Duet Then
                        ' ChangeDisplay sends only after Initialize has succeeded, so an
                        ' uninitialized Vx810 receives nothing here.
                        ChangeDisplay(Display)
                    Else
                        HostString = STX & "Q2" & ETX
                        ExecuteCommand(HostString, 5)
                        Sleep(500)
                        If Me.Device = DeviceType.ppdVerifone_SC5000 Then
                            HostString = STX & "Q42" & ETX
                            ExecuteCommand(HostString, 5)
                        End If
                    End If


                Case DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx760
                    If TypeOf objMx800Series Is DeviceHandler.IDeviceHandler Then
                        objMx800Series.Initialize()
                        objMx800Series.Reset()
                        If String.IsNullOrEmpty(Display) = False Then
                            objMx800Series.SetDisplay(Display)
                        End If
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If
                Case DeviceType.ppdVerifone_Vx810_Duet_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_SC5000_Interac
                    SC5x.Reset()

                Case DeviceType.ppdVerifone_Vx700
                    If TypeOf objVx700 Is DeviceHandler.IDeviceHandler Then
                        objVx700.Initialize()
                        objVx700.Reset()
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If

            End Select
            objLog.LogText(Me.GetType.Name & ".ResetPinPad", LogSeverity.info, 2, "Exit")
        End Sub
        Public Sub ChangeForm(ByVal FormName As String)
            Throw New Exception("Method has been deprecated.")
        End Sub
        ''' <summary>
        ''' Sends a Z2 display command, SUB followed by the text, to the direct serial models after
        ''' a 500 ms pause; ExecuteCommand adds the check character. Nothing is sent before
        ''' Initialize succeeds, Vx700 and VSP200 are skipped, and an exception is recorded as code
        ''' 20.
        ''' </summary>
        Private Sub ChangeDisplay(ByVal DspMsg As String)
            If IsInitialized Then
                Select Case m_Device
                    Case DeviceType.ppdVerifone_Vx700, DeviceType.ppdVerifone_VSP200
                        'Do nothing the current supported devices do not have a display
                    Case DeviceType.ppdVerifone_1000, DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        Try
                            Dim HostString As String = STX & "Z2" & [SUB] & DspMsg & ETX
                            Dim replystring As String

                            Sleep(500)
                            replystring = ExecuteCommand(HostString, 5)
                            If replystring.Length > 0 Then
                                If Asc(replystring) = Asc(ACK) Then
                                Else
                                End If
                            End If
                        Catch ex As Exception
                            g_ErrorCode = 20
                            g_ErrorDesc = ex.Message
                        End Try
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Asks an Interac pad, through SC5x, to confirm the amount along with optional tip,
        ''' cashback and surcharge prompts, then waits until SC5x_Confirmed sets b_TransConfirmed, a
        ''' cancel sets b_cancelled, or a deadline passes. The flags and language go to SC5x as
        ''' "0"/"1" text; the values entered on the pad are read afterwards through GetTipAmount,
        ''' GetCashBackAmount and GetSurchargeFlag.
        ''' </summary>
        Public Function ConfirmTransData(ByVal TransAmount As String, ByVal language As LanguageCode, ByVal TipFlag As Boolean, ByVal SurchargeFlag As Boolean, ByVal CashbackFlag As Boolean, ByVal SurchargeAmount As String, ByVal timeout As String) As Boolean
            objLog.LogText(Me.GetType.Name & ".ConfirmTransData", LogSeverity.info, 2, "Enter")
            Dim tipVal As String = String.Empty
            Dim surchargeVal As String = String.Empty
            Dim languageVal As String = String.Empty
            Dim cashbackVal As String = String.Empty
            Dim PromptCounter As Integer = 0
            Dim TransConfirmTimeout As Date

            If TipFlag Then
                tipVal = "1"
                PromptCounter += 1
            Else
                tipVal = "0"
            End If

            If CashbackFlag Then
                cashbackVal = "1"
                PromptCounter += 1
            Else
                cashbackVal = "0"
            End If

            If SurchargeFlag Then
                surchargeVal = "1"
                PromptCounter += 1
            Else
                surchargeVal = "0"
            End If

            If language = LanguageCode.English Then
                languageVal = "0"
            Else
                languageVal = "1"
            End If

            ' At least one prompt is counted so the wait below is never just the 2-second margin.
            If PromptCounter = 0 Then PromptCounter = 1

            ' The wait grows with the number of prompts. Example: timeout "30" with tip and
            ' surcharge gives 30 × 2 + 2 = 62 seconds; no flags gives 30 × 1 + 2 = 32 seconds. A
            ' non-numeric timeout makes CDbl throw out of this method.
            TransConfirmTimeout = Now.AddSeconds(((CDbl(timeout) * PromptCounter) + 2))

            SC5x.ConfirmTransData(TransAmount, languageVal, tipVal, surchargeVal, cashbackVal, SurchargeAmount, timeout)
            Do
                ' The flag is reset on the way out so the next wait needs a fresh confirmation.
                If b_TransConfirmed Then
                    b_TransConfirmed = False
                    objLog.LogText(Me.GetType.Name & ".ConfirmTransData", LogSeverity.info, 2, "Exit")
                    Return True
                End If
                ' The cancel flag itself stays set until Clear runs.
                If b_cancelled Then
                    g_ErrorCode = Errors.Process_Cancelled_by_User
                    g_ErrorDesc = INFO_CUST_CANC
                    Return False
                End If

                ' Lets queued Windows messages and events run while this loop waits.
                Application.DoEvents()
            Loop Until Now > TransConfirmTimeout
            objLog.LogText(Me.GetType.Name & ".ConfirmTransData", LogSeverity.info, 2, "Exit")
            g_ErrorCode = 20
            g_ErrorDesc = "Confirmation of transaction data has timedout"
            Return False
        End Function
        ''' <summary>
        ''' Copies swipe data from the handler's Hashtable into the card fields and re-raises
        ''' CardSwipe; it serves the Vx700, VSP200 and Mx swipe events alike. A missing key reads as
        ''' Nothing from the Hashtable. IS_RFID goes through Boolean.Parse, which accepts only
        ''' "True" or "False" text and throws for anything else; there is no Try here, so that
        ''' exception goes back to the handler raising the event.
        ''' </summary>
        Private Sub PinPad_CardSwipe(ByVal vals As Hashtable) Handles objVx700.CardSwipe, objVSP200.CardSwipe, objMx800Series.CardSwipe
            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "Enter")
            m_Member = CStr(vals("MEMBER"))
            m_Track = CStr(vals("TRACKII"))
            m_Card = CStr(vals("ACCOUNT"))
            m_Expdate = CStr(vals("EXPDATE"))
            ' Only whether each value is empty is logged, so no account or track data is written
            ' to the log.
            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "IsNullOrEmpty(MEMBER) = " & String.IsNullOrEmpty(m_Member).ToString)
            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "IsNullOrEmpty(TRACKII) = " & String.IsNullOrEmpty(m_Track).ToString)
            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "IsNullOrEmpty(ACCOUNT) = " & String.IsNullOrEmpty(m_Card).ToString)
            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "IsNullOrEmpty(EXPDATE) = " & String.IsNullOrEmpty(m_Expdate).ToString)
            If vals.ContainsKey("IS_RFID") Then
                m_isRFID = Boolean.Parse(CStr(vals("IS_RFID")))
            End If

            objLog.LogText("objMX800Series.CardSwipe", LogSeverity.info, 2, "Exit")
            RaiseEvent CardSwipe()
        End Sub
        ''' <summary>
        ''' Handler swipe cancels reach PinPad listeners as the same Cancel event that SC5x_Cancel
        ''' and RequestPaymentType raise.
        ''' </summary>
        Private Sub PinPad_Cancel() Handles objVx700.SwipeCancel, objVSP200.SwipeCancel, objMx800Series.SwipeCancel
            RaiseEvent Cancel()
        End Sub
        Private Sub PinPad_Swipe_Error() Handles objMx800Series.SwipeError
            RaiseEvent CardSwipeError()
        End Sub
        ''' <summary>
        ''' A swipe timeout is reported as code 36 and the PinError event, not as Cancel.
        ''' </summary>
        Private Sub PinPad_Swipe_Timout() Handles objVx700.SwipeTimout, objVSP200.SwipeTimout, objMx800Series.SwipeTimout
            g_ErrorCode = 36
            g_ErrorDesc = ERR_SWIPE_TIMEOUT
            objLog.LogText(Me.GetType.Name & ".PinPad_Swipe_Timout", LogSeverity.info, 2, "Swipe has timed out")
            RaiseEvent PinError()
        End Sub

        ''' <summary>
        ''' Clears the pad screen and reports whether the pad accepted. VSP200 uses the handler
        ''' reset; direct serial models send Z8 (Vx810 models) or Z1 and wait 2 seconds, failing
        ''' only on a non-empty reply other than ACK, so a timeout still counts as success, and a
        ''' closed SP sends nothing and returns True. Models not listed, including the Mx and
        ''' Interac models, return False.
        ''' </summary>
        Public Function ClearPort() As Boolean

            Dim HostString As String
            Dim timeoutTime As Date
            Dim ReplyString As String
            Dim RtnVal As Boolean = False
            If b_cancelled = False Then

                Select Case m_Device
                    Case DeviceType.ppdVerifone_VSP200
                        RtnVal = objVSP200.Reset().Result

                    Case DeviceType.ppdVerifone_1000, DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        With SP
                            If .IsOpen Then
                                If m_Device = DeviceType.ppdVerifone_Vx810 Or
                                   m_Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                    HostString = STX & "Z8" & ETX
                                Else
                                    'Clear the pinpad
                                    HostString = STX & "Z1" & ETX
                                End If

                                timeoutTime = Date.Now.AddMilliseconds(500)
                                ReplyString = ExecuteCommand(HostString, 2)

                                If Not String.IsNullOrEmpty(ReplyString) AndAlso
                                Asc(ReplyString) <> Asc(ACK) Then
                                    Return False
                                End If
                            End If

                            RtnVal = True

                        End With
                    Case Else
                        RtnVal = False
                End Select
            Else
                'If the customer cancelled the transaction, then it is not the cashiers responsibility to deal with any possible
                'errors on when clearing the port.
                'A cancelled event does not mean the cashier hit cancel - it could mean the customer did. 
                'Therefore do not return false when clearing the port.
                RtnVal = True
            End If
            Return RtnVal
        End Function

        ''' <summary>
        ''' Closes the connection for the configured model and clears g_Initialized, so the next
        ''' Process call runs Initialize again; returns True once the close was requested. Mx models
        ''' are not listed and return False here.
        ''' </summary>
        Public Function ClosePort()
            Dim RtnVal As Boolean = False
            Select Case m_Device
                Case DeviceType.ppdVerifone_1000
                    If TypeOf objPP1000SE Is DeviceHandler.IDeviceHandler Then
                        objPP1000SE.ClosePort()
                        g_Initialized = False
                        RtnVal = True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ClosePort", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If
                Case DeviceType.ppdVerifone_Vx700
                    If TypeOf objVx700 Is DeviceHandler.IDeviceHandler Then
                        objVx700.ClosePort()
                        g_Initialized = False
                        RtnVal = True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ClosePort", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If
                Case DeviceType.ppdVerifone_VSP200
                    If TypeOf objVSP200 Is DeviceHandler.IDeviceHandler Then
                        objVSP200.ClosePort()
                        g_Initialized = False
                        RtnVal = True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".ClosePort", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDeviceHandler not present.")
                    End If
                Case DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    If SP.IsOpen Then SP.Close()
                    g_Initialized = False
                    RtnVal = True

                Case DeviceType.ppdVerifone_Vx810_Duet_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_SC5000_Interac
                    ' Interac models are closed through SC5x.
                    SC5x.close()
                    RtnVal = True
            End Select
            Return RtnVal
        End Function

        ''' <summary>
        ''' Ends the device-side session at application exit: Interac models close SC5x, Mx models
        ''' ask the handler to shut down, other models do nothing. For Mx models objMx800Series must
        ''' already have been created by Initialize.
        ''' </summary>
        Public Sub ShutdownApp()
            objLog.LogText(Me.GetType.Name & ".ShutdownApp", LogSeverity.info, 2, "Enter")
            If Device = DeviceType.ppdVerifone_SC5000_Interac Or
                Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Or
                Device = DeviceType.ppdVerifone_Vx810_Interac Then
                SC5x.close()

            End If

            If Device = DeviceType.ppdVerifone_Mx880 Or
               Device = DeviceType.ppdVerifone_Mx830 Or
               Device = DeviceType.ppdVerifone_Mx850 Or
               Device = DeviceType.ppdVerifone_MX870 Or
               Device = DeviceType.ppdVerifone_MX860 Or
               Device = DeviceType.ppdVerifone_Mx760 Then
                objMx800Series.Shutdown() 'This will attempt to shutdown the java app running on the mx device.
            End If

            objLog.LogText(Me.GetType.Name & ".ShutdownApp", LogSeverity.info, 2, "Exit")
        End Sub

        ''' <summary>
        ''' Resets per-transaction data and error state between transactions, so the next GetPin
        ''' prompts for a fresh PIN instead of reusing the last block and KSN, and the
        ''' b_TransConfirmed handshake starts clean. Connection settings, g_Initialized and the
        ''' prompt options are kept. Interac models also reset and clear SC5x.
        ''' </summary>
        Public Sub Clear()
            objLog.LogText(Me.GetType.Name & ".Clear", LogSeverity.info, 2, "Clearing Pin Pad properties")
            m_PinBlock = String.Empty
            m_KSN = String.Empty
            g_ErrorCode = 0
            g_ErrorDesc = String.Empty
            m_Amount = String.Empty
            m_Card = String.Empty
            m_Track = String.Empty
            m_Member = String.Empty
            m_isRFID = False
            m_Cashback = String.Empty
            m_Expdate = String.Empty
            M_SignatureData = String.Empty
            b_cancelled = False
            m_TipAmount = String.Empty
            m_TransType = String.Empty
            m_MacData = String.Empty
            m_MacBlock = String.Empty
            m_DebitType = String.Empty
            m_TAK = String.Empty
            m_TPK = String.Empty
            m_KeyPointer = String.Empty
            m_SurchargeFlag = String.Empty
            m_CashbackAmount = String.Empty
            b_TransConfirmed = False


            If Device = DeviceType.ppdVerifone_SC5000_Interac Or
                Device = DeviceType.ppdVerifone_Vx810_Duet_Interac Or
                Device = DeviceType.ppdVerifone_Vx810_Interac Then
                SC5x.Reset()
                SC5x.Clear()
            End If


            b_cancelled = False
        End Sub

        ''' <summary>
        ''' Prints strprint on a pad with a printer and returns True on success. The Vx810 Duet gets
        ''' an S4000 frame with the text after FS and answers ACK, which is acknowledged back; the
        ''' Interac Duet prints through SC5x and waits up to 5 seconds for b_TransConfirmed. Other
        ''' models raise an error that the Catch turns into False, as it does every exception here.
        ''' </summary>
        Public Function PrintData(ByVal strprint As String) As Boolean
            Dim TimeOutTime As Date
            Try

                Select Case Me.Device
                    Case DeviceType.ppdVerifone_Vx810_Duet
                        Dim replystring As String
                        Dim HostString As String = STX & "S4000" & FS & strprint & ETX

                        replystring = ExecuteCommand(HostString, 5)
                        If Len(replystring) > 0 Then
                            Select Case Asc(replystring)
                                Case Asc(ACK)
                                    WriteToPort(ACK)
                                    Return True
                                Case Asc(NAK)
                                    objLog.LogText(Me.GetType.Name & ".PrintREC", LogSeverity.ErrorSeverity, 0, "NAK received. Problem printing receipt")
                                    Return False
                                ' A first character other than ACK or NAK is logged and falls
                                ' through to the final Return False; an empty reply skips this
                                ' Select entirely.
                                Case Else
                                    objLog.LogText(Me.GetType.Name & ".PrintREC", LogSeverity.ErrorSeverity, 0, "Command Timeout. Problem printing receipt")
                            End Select
                        End If
                    Case DeviceType.ppdVerifone_Vx810_Duet_Interac
                        SC5x.PrintReceipt(strprint, 5)
                        TimeOutTime = Date.Now.AddMilliseconds(5000)
                        Do
                            If b_TransConfirmed Then
                                b_TransConfirmed = False
                                Return True
                            End If
                            Application.DoEvents()
                        Loop Until Date.Now > TimeOutTime
                        ' The flag is cleared on timeout as well, so a late confirmation cannot
                        ' satisfy the next wait.
                        b_TransConfirmed = False
                        Return False
                    Case Else
                        Err.Raise(345234, , "Selected PinPad does not support printing")
                End Select

                Return False
            Catch ex As Exception

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Handles the Interac pad's cancel key: marks the transaction cancelled for the waiting
        ''' loops, resets through ResetPinPad (for Interac models that is SC5x.Reset, and the
        ''' display text is not used on that path), re-raises Cancel and drops any pending
        ''' confirmation.
        ''' </summary>
        Private Sub SC5x_Cancel() Handles SC5x.Cancel
            b_cancelled = True
            objLog.LogText(Me.GetType.Name & ".SC5x_Cncl", LogSeverity.info, 2, "Sc5x Cancel button hit")
            ResetPinPad("Canceled", 3)
            RaiseEvent Cancel()

            b_TransConfirmed = False

        End Sub

        ''' <summary>
        ''' Copies the swipe fields held by SC5x and re-raises CardSwipe; unlike PinPad_CardSwipe it
        ''' leaves m_isRFID unchanged.
        ''' </summary>
        Private Sub SC5x_CardSwipeReceived() Handles SC5x.CardSwipeReceived
            With SC5x
                m_Card = .GetCard
                m_Member = .GetMember

                m_Track = .GetTrackData
                m_Expdate = .GetExpDate
            End With
            RaiseEvent CardSwipe()
        End Sub

        ''' <summary>
        ''' The values are stored before the flag is set, so a loop that sees b_TransConfirmed reads
        ''' complete values.
        ''' </summary>
        Private Sub SC5x_Confirmed() Handles SC5x.Confirmed
            With SC5x
                m_CashbackAmount = .GetCashBackAmount
                m_TipAmount = .GetTipAmount
                m_SurchargeFlag = .GetSurchargeFlag
            End With

            b_TransConfirmed = True
        End Sub

        ''' <summary>
        ''' An SC5x error sets no confirmation, so a loop waiting on b_TransConfirmed keeps waiting
        ''' until its own deadline while listeners get PinError.
        ''' </summary>
        Private Sub SC5x_Err() Handles SC5x.Err
            b_TransConfirmed = False
            RaiseEvent PinError()
        End Sub

        Public Sub DisplayAuthResponse(ByVal result As String, ByVal authcode As String)
            SC5x.DisplayAuthResponse(result, authcode)
        End Sub


        ''' <summary>
        ''' Runs the Interac debit exchange through SC5x and returns True once the pad confirms,
        ''' copying the PIN block, MAC block, debit type and KSN from SC5x. SC5x is given the text
        ''' "120" while this loop stops after 118 seconds; a cancel ends the wait early with False.
        ''' The language is sent as "0" for English and "1" otherwise.
        ''' </summary>
        Public Function PerformInteracRequest(ByVal language As LanguageCode, ByVal transName As String, ByVal amount As String, ByVal card As String, ByVal macData As String) As Boolean
            objLog.LogText(Me.GetType.Name & ".PerformInteracRequest", LogSeverity.info, 2, "Enter")
            Dim languageVal As String
            Dim timeoutAt As Date = Now.AddSeconds(118)

            If language = LanguageCode.English Then
                languageVal = "0"
            Else
                languageVal = "1"
            End If

            ' SC5x is activated before each request; RequestKSN, KeyLoadRequest and
            ' RequestCardSwipe follow the same order.
            SC5x.Activate()

            SC5x.InteracRequest(languageVal, transName, amount, card, macData, "120")

            Do
                If b_TransConfirmed = True Then
                    ' The values are read before the flag is reset, while SC5x still holds the
                    ' confirmed response.
                    m_PinBlock = SC5x.GetPinBlock
                    m_MacBlock = SC5x.GetMACBlock
                    m_DebitType = SC5x.GetDebitType
                    m_KSN = SC5x.GetKSN
                    b_TransConfirmed = False
                    objLog.LogText(Me.GetType.Name & ".PerformInteracRequest", LogSeverity.info, 2, "Exit")
                    Return True
                End If

                Application.DoEvents()
            Loop Until Now > timeoutAt Or b_cancelled
            objLog.LogText(Me.GetType.Name & ".PerformInteracRequest", LogSeverity.info, 2, "Exit")
            b_TransConfirmed = False
            Return False
        End Function

        ''' <summary>
        ''' Asks SC5x for the key serial number and waits up to 6 seconds for the confirmation; on
        ''' success m_KSN holds the value, otherwise False is returned and m_KSN is unchanged.
        ''' </summary>
        Public Function RequestKSN() As Boolean
            Dim timeoutAt As Date = Now.AddSeconds(6)

            SC5x.Activate()
            SC5x.RequestKeySerialNumber()

            Do
                If b_TransConfirmed = True Then
                    m_KSN = SC5x.GetKSN
                    b_TransConfirmed = False
                    Return True
                End If

                Application.DoEvents()
            Loop Until Now > timeoutAt


            b_TransConfirmed = False
            Return False
        End Function

        ''' <summary>
        ''' Sends a key load to SC5x and waits up to 6 seconds for confirmation, then keeps the
        ''' pad's response code for GetKeyLoadResponseCode. The language goes as its enum number in
        ''' text, "0" for English and "1" for French.
        ''' </summary>
        Public Function KeyLoadRequest(ByVal language As LanguageCode, ByVal macBlock As String, ByVal TPK As String, ByVal TAK As String, ByVal macData As String) As Boolean
            objLog.LogText(Me.GetType.Name & ".KeyLoadRequest", LogSeverity.info, 2, "Enter")
            Dim timeoutAt As Date = Now.AddSeconds(6)

            SC5x.Activate()
            SC5x.KeyLoadRequest(CStr(CInt(language)), macBlock, TPK, TAK, macData)

            Do

                If b_TransConfirmed = True Then
                    b_TransConfirmed = False
                    m_KeyLoadResponseCode = SC5x.GetKeyLoadResponseCode
                    objLog.LogText(Me.GetType.Name & ".KeyLoadRequest", LogSeverity.info, 2, "Exit")
                    Return True
                End If

                Application.DoEvents()
            Loop Until Now > timeoutAt
            b_TransConfirmed = False
            objLog.LogText(Me.GetType.Name & ".KeyLoadRequest", LogSeverity.info, 2, "Exit")
            Return False
        End Function
        ''' <summary>
        ''' Arms card reading and returns whether the reader was armed; the card itself arrives
        ''' later through the CardSwipe, Cancel, CardSwipeError or PinError events. swipeTimeOut of
        ''' 0 means "10", passed as text to the handler. Mx models also get manual-entry rollover
        ''' and attempt limits; Interac models prompt through SC5x and hear back via
        ''' SC5x_CardSwipeReceived.
        ''' </summary>
        Public Function RequestCardSwipe(ByVal swipeTimeOut As Integer) As Boolean
            objLog.LogText(Me.GetType.Name & ".RequestCardSwipe", LogSeverity.info, 2, "Enter")
            Dim RtnVal As Boolean = False
            Select Case Device
                Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                    If swipeTimeOut <> 0 Then
                        objMx800Series.TimeOut = CStr(swipeTimeOut)
                    Else
                        objMx800Series.TimeOut = "10"
                    End If

                    ' Rollover is on unless suppressed, and the DEBIT check comes after so it
                    ' overrides both settings; for example a DEBIT transaction with suppression
                    ' off still has rollover off.
                    objMx800Series.EnableManualRollOver = Not m_SupressManualEntryRollover

                    If m_TransType = "DEBIT" Then
                        objMx800Series.EnableManualRollOver = False
                    End If

                    ' Example: with manual entry enabled the reader allows 3 swipe attempts;
                    ' otherwise 999.
                    If m_EnableManualCardEntry Then
                        objMx800Series.MaxSwipeAttempts = 3
                    Else
                        objMx800Series.MaxSwipeAttempts = 999
                    End If

                    RtnVal = ActivateMSR()

                Case DeviceType.ppdVerifone_SC5000_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_Vx810_Duet_Interac
                    With SC5x
                        .Activate()
                        .PromptForCardSwipe(CStr(swipeTimeOut))
                    End With

                Case DeviceType.ppdVerifone_Vx700
                    If swipeTimeOut <> 0 Then
                        objVx700.TimeOut = CStr(swipeTimeOut)
                    Else
                        objVx700.TimeOut = "10"
                    End If

                    RtnVal = ActivateMSR()
                Case DeviceType.ppdVerifone_VSP200

                    If swipeTimeOut <> 0 Then
                        objVSP200.TimeOut = CStr(swipeTimeOut)
                    Else
                        objVSP200.TimeOut = "10"
                    End If

                    RtnVal = ActivateMSR()

                Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    ' These pads send a swipe unasked; the prompt is all they need, as in Process.
                    ChangeDisplay("Slide card")
                    RtnVal = True

            End Select
            objLog.LogText(Me.GetType.Name & ".RequestCardSwipe", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Captures a signature on Mx devices and stores the handler's ResultText in
        ''' M_SignatureData, returning the handler's result. A timeout of zero or less becomes 30;
        ''' other values are passed as their text, e.g. 45 becomes "45".
        ''' </summary>
        Public Function RequestCustomerSignature(ByVal signTimeOut As Integer, troutd As String) As Boolean
            objLog.LogText(Me.GetType.Name & ".RequestCustomerSignature", LogSeverity.info, 2, "Enter")
            Select Case Device
                Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                    Dim res As New DeviceHandler.Result(False)
                    Dim timeoutValue As String = String.Empty
                    If signTimeOut <= 0 Then
                        timeoutValue = "30"
                    Else
                        timeoutValue = signTimeOut
                    End If

                    objMx800Series.TimeOut = timeoutValue

                    res = objMx800Series.GetSignature(Nothing)
                    If res.Result Then
                        M_SignatureData = res.ResultText
                    End If

                    Return res.Result

                Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet

            End Select
        End Function
        ''' <summary>
        ''' Stops card reading. Handler models call DeactivateMSR; SC5000 and Vx810 models send Q41
        ''' through ExecuteCommand without examining the reply. Exceptions are logged rather than
        ''' passed on.
        ''' </summary>
        Public Function DeActivateMSR() As Boolean
            objLog.LogText(Me.GetType.Name & ".DeActivateMSR()", LogSeverity.info, 2, "Enter")
            Dim replystring As String = Nothing
            Dim RtnVal As Boolean = False
            Try
                Select Case m_Device
                    Case DeviceType.ppdVerifone_Vx700
                        objVx700.DeactivateMSR(Nothing)
                    Case DeviceType.ppdVerifone_VSP200
                        objVSP200.DeactivateMSR(Nothing)
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        objMx800Series.DeactivateMSR(Nothing)
                    Case DeviceType.ppdVerifone_SC5000
                        replystring = ExecuteCommand(STX + "Q41" + ETX, 5)
                    Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        replystring = ExecuteCommand(STX + "Q41" + ETX, 5)

                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".DeActivateMSR()", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".DeActivateMSR()", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Starts card reading on the handler models and returns the handler's result; direct
        ''' serial and Interac models are not listed and get False.
        ''' </summary>
        Public Function ActivateMSR() As Boolean
            objLog.LogText(Me.GetType.Name & ".ActivateMSR()", LogSeverity.info, 2, "Enter")
            Dim replystring As String = Nothing
            Dim hoststring As String = Nothing
            Dim RtnVal As Boolean = False

            Try
                Select Case m_Device
                    Case DeviceType.ppdVerifone_Vx700
                        RtnVal = objVx700.ActivateMSR(Nothing).Result
                    Case DeviceType.ppdVerifone_VSP200
                        RtnVal = objVSP200.ActivateMSR(Nothing).Result
                    Case DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx760
                        ' Only the RESET_ATTEMPT_COUNT key is supplied, with no value; Hashtable
                        ' accepts a Nothing value, so the key's presence is what is passed.
                        Dim input As New Collections.Hashtable
                        input.Add("RESET_ATTEMPT_COUNT", Nothing)
                        RtnVal = objMx800Series.ActivateMSR(input).Result
                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".ActivateMSR()", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".ActivateMSR()", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Asks the customer to approve amount and returns True on approval. Mx models use seconds
        ''' (default "20"), ppdVerifone_1000 uses milliseconds (default 10000), and the Vx810 uses a
        ''' Yes/No menu; other models and handlers without IDataInputSupport return False.
        ''' Exceptions are logged and rethrown.
        ''' </summary>
        Public Function RequestAmountConfirmation(ByVal amount As String) As Boolean
            objLog.LogText(Me.GetType.Name & ".RequestAmountConfirmation", LogSeverity.info, 2, "Enter")
            Try
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        If TypeOf objMx800Series Is DeviceHandler.IDataInputSupport Then
                            Dim inputs As New Hashtable
                            Dim res As New DeviceHandler.Result(False)
                            Dim timeoutValue As String = String.Empty
                            If String.IsNullOrEmpty(m_Timeout) Then
                                timeoutValue = "20"
                            Else
                                timeoutValue = m_Timeout
                            End If
                            objMx800Series.TimeOut = timeoutValue
                            inputs.Add("PROMPT", "AMOUNT OK?")
                            inputs.Add("AMOUNT", amount)
                            res = objMx800Series.ConfirmAmount(inputs)
                            Return res.Result
                        Else
                            Return False
                        End If

                    Case DeviceType.ppdVerifone_Vx810
                        ' reset False makes RequestYesNo810 send STX "72" ETX instead of a full
                        ' ResetPinPad before showing the menu.
                        Return RequestYesNo810(New String() {"AMOUNT OK?", amount}, False)
                    Case DeviceType.ppdVerifone_1000
                        If TypeOf objPP1000SE Is DeviceHandler.IDataInputSupport Then
                            Dim inputs As New Hashtable
                            Dim res As New DeviceHandler.Result(False)
                            Dim timeoutValue As String = String.Empty
                            If String.IsNullOrEmpty(m_Timeout) Then
                                timeoutValue = "10000"
                            Else
                                timeoutValue = CStr(CDbl(m_Timeout) * 1000)
                            End If
                            objPP1000SE.TimeOut = timeoutValue
                            inputs.Add("PROMPT", "AMOUNT OK?")
                            inputs.Add("AMOUNT", amount)
                            res = objPP1000SE.ConfirmAmount(inputs)
                            Return res.Result
                        Else
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestAmountConfirmation", LogSeverity.ErrorSeverity, 0, ex.Message)
                Throw ex
            Finally
                objLog.LogText(Me.GetType.Name & ".RequestAmountConfirmation", LogSeverity.info, 2, "Exit")
            End Try
        End Function
        ''' <summary>
        ''' Returns the payment type the customer picks, as text. Mx models receive each allowed
        ''' type as a key with no value and map cancel and timeout to "CANCELED" and "TIMEOUT"; the
        ''' Vx810 goes through RequestPaymentType810 and returns the enum name, e.g. "DEBIT". Other
        ''' models, and any exception, give an empty string.
        ''' </summary>
        Public Function RequestPaymentType(ByVal Credit As Boolean,
                                           ByVal Debit As Boolean,
                                           ByVal Ebt As Boolean,
                                           ByVal Gift As Boolean) As String
            objLog.LogText(Me.GetType.Name & ".RequestPaymentType", LogSeverity.info, 2, "Enter")
            Dim result As String = String.Empty
            Try
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        Dim res As New DeviceHandler.Result(False)

                        Dim timeoutValue As String = String.Empty
                        If String.IsNullOrEmpty(m_Timeout) Then
                            timeoutValue = "20"
                        Else
                            timeoutValue = m_Timeout
                        End If

                        objMx800Series.TimeOut = timeoutValue
                        Dim vals As New Hashtable
                        If Credit Then vals.Add("CREDIT", Nothing)
                        If Debit Then vals.Add("DEBIT", Nothing)
                        If Ebt Then vals.Add("EBT", Nothing)
                        If Gift Then vals.Add("GIFT", Nothing)
                        ' HAS_TRACK is added only when swipe data is present, so the Mx handler
                        ' knows whether track data exists.
                        If Not String.IsNullOrEmpty(m_Track) Then vals.Add("HAS_TRACK", Nothing)
                        res = objMx800Series.GetAccountType(vals)
                        If res.ResultStatus = DeviceHandler.Result.RStatus.TRANSACTION_CANCELED Then
                            res.ResultText = "CANCELED"
                        ElseIf res.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                            ' A customer cancel raises the Cancel event and still returns whatever
                            ' text the handler put in ResultText.
                            RaiseEvent Cancel()
                        ElseIf res.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                            res.ResultText = "TIMEOUT"
                        End If

                        result = res.ResultText
                    Case DeviceType.ppdVerifone_Vx810
                        result = RequestPaymentType810(BuildPaymentTypeTable(Credit, Debit, Ebt, Gift)).ToString

                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestPaymentType", LogSeverity.ErrorSeverity, 0, "Error: " & ex.Message)
            Finally
                objLog.LogText(Me.GetType.Name & ".RequestPaymentType", LogSeverity.info, 2, "Exit")
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Builds the S13 selection frame: two heading lines, then one FS-separated line for each
        ''' enabled type in the fixed order Credit, Debit, EBT, Gift. transIndex receives the code
        ''' the pad reports for each line, starting at 10. Example: Credit and Gift enabled gives
        ''' STX "S13Select" FS "Payment Type" FS "Credit" FS "Gift" ETX, with 10 → CREDIT and 11 →
        ''' GIFT. ExecuteCommand adds the check character.
        ''' </summary>
        Private Function BuildPaymentTypePrompt(transTable As Hashtable, ByRef transIndex As Dictionary(Of Integer, PaymentType)) As String
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypePrompt", LogSeverity.info, 2, " Enter")
            Dim retVal As String
            Dim prsLine As Integer

            retVal = "" & STX & "S13" & "Select" & FS & "Payment Type"
            prsLine = 10
            ' A missing key is skipped by ContainsKey, and a key holding False adds no line, so
            ' codes stay consecutive over the enabled types only.
            If transTable.ContainsKey(PaymentType.CREDIT) AndAlso transTable(PaymentType.CREDIT) = True Then
                retVal += FS & "Credit"
                transIndex.Add(prsLine, PaymentType.CREDIT)
                prsLine += 1
            End If

            If transTable.ContainsKey(PaymentType.DEBIT) AndAlso transTable(PaymentType.DEBIT) = True Then
                retVal += FS & "Debit"
                transIndex.Add(prsLine, PaymentType.DEBIT)
                prsLine += 1
            End If

            If transTable.ContainsKey(PaymentType.EBT) AndAlso transTable(PaymentType.EBT) = True Then
                retVal += FS & "EBT"
                transIndex.Add(prsLine, PaymentType.EBT)
                prsLine += 1
            End If

            If transTable.ContainsKey(PaymentType.GIFT) AndAlso transTable(PaymentType.GIFT) = True Then
                retVal += FS & "Gift"
                transIndex.Add(prsLine, PaymentType.GIFT)
                prsLine += 1
            End If

            retVal += ETX
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, " Prompt: " & retVal)

            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypePrompt", LogSeverity.info, 2, " Exit")
            Return retVal
        End Function

        ''' <summary>
        ''' Wraps the four flags in a Hashtable keyed by PaymentType with Boolean values, the shape
        ''' BuildPaymentTypePrompt and RequestPaymentType810 read.
        ''' </summary>
        Private Function BuildPaymentTypeTable(Credit As Boolean,
                                           Debit As Boolean,
                                           Ebt As Boolean,
                                           Gift As Boolean) As Hashtable

            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, " Enter")

            Dim result As New Hashtable

            result.Add(PaymentType.CREDIT, Credit)
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, "Credit:" & Credit.ToString)
            result.Add(PaymentType.DEBIT, Debit)
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, "Debit:" & Debit.ToString)
            result.Add(PaymentType.EBT, Ebt)
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, "Ebt:" & Ebt.ToString)
            result.Add(PaymentType.GIFT, Gift)
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, "Gift:" & Gift.ToString)
            objLog.LogText(Me.GetType.Name & ".BuildPaymentTypeTable", LogSeverity.info, 2, " Exit")
            Return result

        End Function

        ''' <summary>
        ''' Shows the payment-type menu on a Vx810 and maps the pad's two-digit reply to a
        ''' PaymentType. Debit is dropped when no track data is present. A timeout, a NAK, an error
        ''' code raised during the exchange, or a code missing from the index (whose
        ''' KeyNotFoundException the Catch logs) all leave CREDIT as the result; code 3 gives
        ''' UNKNOWN and raises Cancel, unless an error code was also recorded.
        ''' </summary>
        Public Function RequestPaymentType810(transTable As Hashtable) As PaymentType
            objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Enter")
            Dim result As PaymentType
            Dim reply As String

            result = PaymentType.CREDIT
            reply = String.Empty

            'if there is no track data then disable debit
            If String.IsNullOrEmpty(Track) Then
                objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Track data was not present.  Disabling debit")
                ' The table is changed in place, so the caller's Hashtable also loses Debit.
                If transTable.ContainsKey(PaymentType.DEBIT) Then
                    transTable(PaymentType.DEBIT) = False
                End If
            End If
            'If the only remaining transaction type is credit, then simply return it instead of processing the option.
            If transTable.Count <= 1 Then
                objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Only credit was enable so returning credit.")
                result = PaymentType.CREDIT
            Else
                ' Resets the pad display before the menu is shown; for the Vx810 this is an empty
                ' ChangeDisplay, sent only when initialized.
                ResetPinPad("", OmniDisplay:=1)
                Try
                    Dim selctionIndex As New Dictionary(Of Integer, PaymentType)
                    Dim prompt As String
                    Dim timeoutValue As String
                    Dim timeoutTime As DateTime
                    Dim isTimeout As Boolean
                    Dim regPattern As String
                    Dim selection As Integer

                    prompt = BuildPaymentTypePrompt(transTable, selctionIndex)
                    ' Cleared first so the check after the exchange sees only errors raised by
                    ' this exchange, such as OpenPort failing inside ExecuteCommand.
                    g_ErrorCode = 0
                    reply = ExecuteCommand(prompt, 5)
                    If reply.Contains(ACK) Then
                        objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Command returned ACK.")
                        ' The selection reply is STX, two digits and ETX; e.g. STX "11" ETX
                        ' selects the second enabled line.
                        regPattern = STX & "(?<code>[\d]{2})" & ETX

                        If String.IsNullOrEmpty(Me.TimeOut) Then
                            timeoutValue = "10000"
                        Else
                            ' Seconds become milliseconds for the wait: "20" gives 20000 ms, empty
                            ' gives 10000 ms.
                            timeoutValue = CStr(CDbl(Me.TimeOut) * 1000)
                        End If

                        timeoutTime = Date.Now.AddMilliseconds(CDbl(timeoutValue))
                        isTimeout = False

                        ' SP_DataReceived fills SPData from its own thread; the loop polls it
                        ' until the pattern appears or the deadline passes.
                        Do Until Regex.IsMatch(SPData, regPattern)
                            If Date.Now > timeoutTime Then
                                isTimeout = True
                                Exit Do
                            End If
                            Application.DoEvents()
                        Loop

                        If isTimeout Then
                            objLog.LogText(Me.GetType.Name & ".RequestPymentType810", LogSeverity.info, 2, "Timeout waiting for user selection. Timeout: " & timeoutValue)
                            result = PaymentType.CREDIT
                        Else
                            selection = 0
                            selection = Integer.Parse(Regex.Match(SPData, regPattern).Groups("code").Value)
                            If selection = 3 Then
                                result = PaymentType.UNKNOWN
                                RaiseEvent Cancel()
                            Else
                                result = selctionIndex(selection)
                            End If
                        End If
                        ' ACK is returned to the pad in both the timeout and the selection case,
                        ' so the menu exchange is closed either way.
                        WriteToPort(ACK)
                    Else
                        objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Command returned NAK.")
                    End If

                    If g_ErrorCode <> 0 Then
                        objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Error displaying payment select, setting to credit.")
                        result = PaymentType.CREDIT
                    End If
                Catch ex As Exception
                    objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Only credit was enable so returning credit.")
                End Try
            End If
            objLog.LogText(Me.GetType.Name & ".RequestPaymentType810", LogSeverity.info, 2, "Payment type: " & result.ToString)
            Return result
        End Function

        ''' <summary>
        ''' Returns the device serial or ID text. Handler models return their RequestDeviceID text;
        ''' Vx810 models send S95 and cut the serial out of the reply; Interac and unlisted models
        ''' return an empty string. Exceptions are logged and rethrown.
        ''' </summary>
        Public Function RequestDeviceID() As String
            objLog.LogText(Me.GetType.Name & ".RequestDeviceID", LogSeverity.info, 2, "Enter")
            Dim result As String = String.Empty
            Try
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        Return objMx800Series.RequestDeviceID.ResultText
                    Case DeviceType.ppdVerifone_Vx700
                        Return objVx700.RequestDeviceID.ResultText
                    Case DeviceType.ppdVerifone_VSP200
                        Return objVSP200.RequestDeviceID.ResultText
                    Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        Dim hostString As String = String.Empty
                        Dim lrcv As String = String.Empty
                        Dim replystring As String = String.Empty
                        Dim result_str As String = String.Empty
                        Dim serial_number As String = String.Empty
                        Dim timeoutAt As Date
                        hostString = STX + "S95" + ETX
                        lrcv = GetLrc(hostString)
                        hostString = hostString + lrcv
                        ' SPData is cleared before the write so the wait sees only the answer to
                        ' this request. WriteToPort sends only when SP is already open; otherwise
                        ' nothing goes out, the wait ends after 5 seconds and the pattern does not
                        ' match.
                        SPData = String.Empty
                        WriteToPort(hostString)
                        Sleep(500)

                        timeoutAt = Date.Now.AddMilliseconds(5000)
                        ' This loop neither sleeps nor pumps messages; it relies on SerialPort
                        ' raising DataReceived on a separate thread to fill SPData.
                        Do
                        Loop While SPData.Length <= 0 AndAlso Date.Now < timeoutAt

                        ' After STX the first 46 characters are skipped, the next 15 are the
                        ' serial, and trailing spaces are trimmed; a shorter reply does not match
                        ' and the empty result is returned.
                        Dim regPattern = STX & ".{46}(?<serial>.{15}).*" & ETX
                        Dim regMatch As Match = Regex.Match(SPData, regPattern)
                        If regMatch.Success Then
                            serial_number = regMatch.Groups("serial").Value.Trim()
                            WriteToPort(ACK)
                            Return serial_number
                        Else
                            objLog.LogText(Me.GetType.Name & ".RDID", LogSeverity.info, 2, "Error retreiving pin pad device serial")
                        End If
                    Case DeviceType.ppdVerifone_SC5000_Interac, DeviceType.ppdVerifone_Vx810_Interac, DeviceType.ppdVerifone_Vx810_Duet_Interac
                    Case Else

                End Select

            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestDeviceID", LogSeverity.ErrorSeverity, 0, ex.Message)
                Throw ex
            Finally
                objLog.LogText(Me.GetType.Name & ".RequestDeviceID", LogSeverity.info, 2, "Exit")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Prompts for a postal code on Mx devices, default timeout "20" seconds. A cashier cancel
        ''' or customer EOT becomes "CANCELED" and a timeout "TIMEOUT"; otherwise the handler's text
        ''' is returned. Other models return an empty string, as does an exception, which is logged.
        ''' </summary>
        Public Function RequestZIP() As String
            objLog.LogText(Me.GetType.Name & ".RequestZIP", LogSeverity.info, 2, "Enter")
            Dim result As String = ""
            Try
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        Dim res As New DeviceHandler.Result(False)
                        Dim timeoutValue As String = String.Empty
                        If String.IsNullOrEmpty(m_Timeout) Then
                            timeoutValue = "20"
                        Else
                            timeoutValue = m_Timeout
                        End If

                        objMx800Series.TimeOut = timeoutValue
                        res = objMx800Series.GetZIP(Nothing)
                        If res.ResultStatus = DeviceHandler.Result.RStatus.TRANSACTION_CANCELED Or res.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                            res.ResultText = "CANCELED"
                        ElseIf res.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                            res.ResultText = "TIMEOUT"
                        End If
                        Return res.ResultText
                    Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_VSP200

                    Case DeviceType.ppdVerifone_Vx700

                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestZIP", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".RequestZIP", LogSeverity.info, 2, "Exit")
            Return result
        End Function

        ''' <summary>
        ''' Prompts for the card security code on Mx devices, with the same timeout default and the
        ''' same mapping of cancel to "CANCELED" and timeout to "TIMEOUT" as RequestZIP; other
        ''' models return an empty string.
        ''' </summary>
        Public Function RequestCVV() As String
            objLog.LogText(Me.GetType.Name & ".RequestCVV", LogSeverity.info, 2, "Enter")
            Dim result As String = ""
            Try
                Select Case Device
                    Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                        Dim res As New DeviceHandler.Result(False)
                        Dim timeoutValue As String = String.Empty
                        If String.IsNullOrEmpty(m_Timeout) Then
                            timeoutValue = "20"
                        Else
                            timeoutValue = m_Timeout
                        End If

                        objMx800Series.TimeOut = timeoutValue
                        res = objMx800Series.GetCVV(Nothing)
                        If res.ResultStatus = DeviceHandler.Result.RStatus.TRANSACTION_CANCELED Or res.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                            res.ResultText = "CANCELED"
                        ElseIf res.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                            res.ResultText = "TIMEOUT"
                        End If
                        Return res.ResultText
                    Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_VSP200

                    Case DeviceType.ppdVerifone_Vx700

                End Select
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestCVV", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".RequestCVV", LogSeverity.info, 2, "Exit")
            Return result
        End Function

        ''' <summary>
        ''' Asks for a cashback amount up to cashbacklimit and returns it as text. Mx models return
        ''' "CANCELED" on a cashier cancel, Nothing on any other non-OK status, and the entered text
        ''' on OK; Vx810 models allow three tries against the limit; ppdVerifone_1000 returns the
        ''' handler text; other models return an empty string.
        ''' </summary>
        Public Function RequestCashBack(ByVal cashbacklimit As String, ByVal predefinedCB As String) As String
            objLog.LogText(Me.GetType.Name & ".RequestCashBack ", LogSeverity.info, 2, "Enter")
            Dim result As String = String.Empty
            Dim res As DeviceHandler.Result
            Select Case Device
                Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                    If TypeOf objMx800Series Is DeviceHandler.IDataInputSupport Then

                        Dim inputs As New Hashtable
                        Dim res_str As String
                        res = New DeviceHandler.Result(False)


                        Dim timeoutValue As String = String.Empty
                        If String.IsNullOrEmpty(m_Timeout) Then
                            timeoutValue = "20"
                        Else
                            timeoutValue = m_Timeout
                        End If

                        objMx800Series.TimeOut = timeoutValue

                        inputs.Add("MAXCASHBACK", cashbacklimit)
                        inputs.Add("PREDEFINED_CASHBACK", predefinedCB)

                        res = objMx800Series.GetCashBack(inputs)
                        res_str = Nothing
                        If res.ResultStatus = DeviceHandler.Result.RStatus.TRANSACTION_CANCELED Then
                            res_str = "CANCELED"
                            objLog.LogText(Me.GetType.Name & ".RequestCashBack ", LogSeverity.info, 2, "Canceled by cashier...")
                        ElseIf res.ResultStatus <> DeviceHandler.Result.RStatus.OK Then
                            res_str = Nothing
                            objLog.LogText(Me.GetType.Name & ".RequestCashBack ", LogSeverity.info, 2, "Failed cashback entry. Return Status: " & res.ResultStatus.ToString)
                        Else
                            res_str = res.ResultText
                        End If

                        result = res_str
                    End If
                Case DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    Dim cashBackPrompt() As String = New String() {"CASH BACK?"}
                    Dim cbVal As String = Nothing
                    Dim valCount As Integer = 3
                    ' Example: with limit "40", an entry of "60" fails the check, the prompt
                    ' becomes "OVER ALLOWED AMT" then "CASH BACK?", and one try is used; after
                    ' three such entries cbVal is empty.
                    Do While valCount > 0 'Give the user 3 chances to enter the correct cashback exit when the amount if valid.
                        cbVal = RequestCashBack810(cashBackPrompt, cashbacklimit)
                        ' Val("") is 0, so declining cashback, which leaves cbVal empty, passes
                        ' the check and ends the loop with an empty result.
                        If Val(cbVal) <= Val(cashbacklimit) Then 'We have a valid entry so return.
                            Exit Do
                        Else 'We have Invalid entry.
                            cbVal = String.Empty 'Make sure that when looking at the cashback entered it is not set.
                            cashBackPrompt = New String() {"OVER ALLOWED AMT", "CASH BACK?"}
                            valCount -= 1
                        End If

                    Loop

                    result = cbVal

                Case DeviceType.ppdVerifone_1000
                    If TypeOf objPP1000SE Is DeviceHandler.IDataInputSupport Then
                        Dim inputs As New Hashtable
                        res = New DeviceHandler.Result(False)
                        Dim timeoutValue As String = String.Empty
                        If String.IsNullOrEmpty(m_Timeout) Then
                            timeoutValue = "10000"
                        Else
                            timeoutValue = CStr(CDbl(m_Timeout) * 1000)
                        End If
                        objPP1000SE.TimeOut = timeoutValue
                        inputs.Add("PROMPT", "REQUEST CASH BACK?")
                        inputs.Add("MAXCASHBACK", cashbacklimit)
                        res = objPP1000SE.GetCashBack(inputs)
                        result = res.ResultText
                    End If

                Case DeviceType.ppdVerifone_Vx700
                Case DeviceType.ppdVerifone_VSP200

            End Select
            objLog.LogText(Me.GetType.Name & ".RequestCashBack ", LogSeverity.info, 2, "Exit")
            Return result
        End Function

        ''' <summary>
        ''' Runs the Vx810 cashback dialogue: a Yes/No question when the limit is above zero, then
        ''' an "ENTER AMOUNT" prompt and a Z501 entry request whose Z51 reply holds the amount. A
        ''' "?" reply, a decline, a failed exchange or an exception all give an empty string.
        ''' </summary>
        Private Function RequestCashBack810(ByVal prompt() As String, ByVal cashBackLimit As String) As String
            objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Enter")
            Dim result As String = String.Empty
            Try

                Dim userCashback As Boolean = False
                ' A limit of zero or a non-numeric limit (Val gives 0) skips the question, so no
                ' cashback is asked for.
                If Val(cashBackLimit) > 0 Then
                    userCashback = RequestYesNo810(prompt, True)
                Else
                    userCashback = False
                End If
                objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "User Cashback: " & userCashback.ToString)

                If userCashback Then
                    Dim timeoutValue As String = String.Empty
                    Dim cf_Cmd As String
                    Dim timeRes As DeviceHandler.Result

                    If String.IsNullOrEmpty(m_Timeout) Then
                        timeoutValue = "10000"
                    Else
                        timeoutValue = CStr(CDbl(m_Timeout) * 1000)
                    End If

                    cf_Cmd = StringUtils.AddLRC(STX & "Z2" & [SUB] & "ENTER AMOUNT" & ETX)
                    ' SendSimpleMessage sets b_DisableReceiveEvent and leaves it set, so it is
                    ' cleared on the next line before the next exchange.
                    timeRes = Me.SendSimpleMessage(cf_Cmd, 5, True)
                    b_DisableReceiveEvent = False
                    objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Set prompt: " & timeRes.ResultStatus.ToString)

                    ' The entry request carries the timeout in seconds: m_Timeout "15" gives
                    ' "15000" ms and then "Z50115"; empty m_Timeout gives "Z50110".
                    cf_Cmd = StringUtils.AddLRC(STX & "Z501" & (CDbl(timeoutValue) / 1000).ToString & ETX)
                    ' SendMessageWithReply takes milliseconds, here the same value the pad was
                    ' given in seconds.
                    timeRes = SendMessageWithReply(cf_Cmd, CInt(timeoutValue), True)
                    objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Request data: " & timeRes.ResultStatus.ToString)
                    If timeRes.Result Then
                        result = timeRes.ResultText
                        ' The amount is everything between "Z51" and ETX in the reply frame.
                        Dim regMatch As Match = Regex.Match(result, STX & "Z51(?<data>[^" & ETX & "]+)" & ETX)
                        objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Response OK: " & regMatch.Success.ToString)
                        If regMatch.Success Then
                            Dim responseVal As String = regMatch.Groups("data").Value
                            If responseVal.Equals("?") Then
                                objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Device timeout")
                                result = String.Empty
                            Else
                                objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Received amount")
                                result = responseVal
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                result = String.Empty
                objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Err: " & ex.Message)
            Finally
                b_DisableReceiveEvent = False
            End Try
            objLog.LogText(Me.GetType.Name & ".RequestCashBack810", LogSeverity.info, 2, "Exit")
            Return result
        End Function
        ''' <summary>
        ''' Shows a Yes/No menu on the Vx810 and returns True only when the customer chooses Yes.
        ''' Callers pass at most two non-empty prompts; a third would make the FS padding count
        ''' negative, which StringBuilder rejects, and the Catch would turn that into False.
        ''' </summary>
        Private Function RequestYesNo810(ByVal prompts() As String, ByVal reset As Boolean) As Boolean
            objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.info, 2, "Enter")
            Dim promptString As String = String.Empty
            Dim sb As New System.Text.StringBuilder
            Dim result As Boolean = False
            Try
                If reset Then
                    ' With reset the pad goes through ResetPinPad; without it only STX "72" ETX is
                    ' sent, with its check character from StringUtils.AddLRC.
                    Me.ResetPinPad("", 1)
                Else
                    Me.SendSimpleMessage(StringUtils.AddLRC(STX + "72" + ETX), 5, True)
                End If
                b_DisableReceiveEvent = False

                Dim ptr As Byte = 0
                For Each p As String In prompts
                    If Not String.IsNullOrEmpty(p) Then
                        ' Each display line holds at most 16 characters; a 20-character prompt
                        ' keeps only its first 16.
                        If p.Length > 16 Then
                            sb.Append(p.Substring(0, 16) & FS)
                        Else
                            sb.Append(p & FS)
                        End If
                        ptr += 1
                    End If
                Next
                ' Pads to two prompt lines so Yes and No always sit on the same lines. Example:
                ' prompts {"AMOUNT OK?", "12.34"} give STX "S13AMOUNT OK?" FS "12.34" FS "Yes" FS
                ' "No" ETX; one prompt gets one extra FS.
                sb.Append(FS, (2 - ptr))
                sb.Append("Yes" & FS & "No" & ETX)
                sb.Insert(0, STX & "S13")

                promptString = Me.ExecuteCommand(sb.ToString, 5)
                If promptString IsNot Nothing AndAlso promptString.Contains(ACK) Then
                    objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.info, 2, "Command returned ACK.")

                    Dim regPattern As String = STX & "(?<code>[\d]{2})" & ETX
                    Dim timeoutValue As String = String.Empty
                    If String.IsNullOrEmpty(Me.TimeOut) Then
                        timeoutValue = "10000"
                    Else
                        timeoutValue = CStr(CDbl(Me.TimeOut) * 1000)
                    End If
                    Dim timeoutTime As DateTime = Date.Now.AddMilliseconds(CDbl(timeoutValue))
                    Dim isTimeout As Boolean = False
                    ' Polls SPData every 10 ms; SP_DataReceived fills it from its own thread now
                    ' that b_DisableReceiveEvent is False.
                    Do Until Regex.IsMatch(SPData, regPattern)
                        If Date.Now > timeoutTime Then
                            isTimeout = True
                            Exit Do
                        End If

                        Sleep(10)
                    Loop

                    If isTimeout Then
                        objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.info, 2, "Timeout waiting for user selection. Timeout: " & timeoutValue)
                    Else
                        Dim selection As Integer = 0
                        selection = Integer.Parse(Regex.Match(SPData, regPattern).Groups("code").Value)
                        ' As in BuildPaymentTypePrompt, the first option line reports code 10,
                        ' here "Yes"; any other code, such as 11 for "No", leaves the result
                        ' False.
                        If selection = 10 Then
                            result = True
                        End If
                    End If
                    WriteToPort(ACK)
                Else
                    objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.info, 2, "Command returned NAK.")
                End If
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.ErrorSeverity, 0, "Error: " & ex.Message)

            Finally
                b_DisableReceiveEvent = False
            End Try
            objLog.LogText(Me.GetType.Name & ".RequestYesNo810", LogSeverity.info, 2, "Exit")
            Return result
        End Function
        ''' <summary>
        ''' Takes a card number and expiry date typed on the pad and stores them in Card and
        ''' Expdate, returning True when both were read. swipeTimeOut of 0 means "10". Failures
        ''' record code 36 for a timeout, 20 for a general error and the cancel code for EOT; other
        ''' statuses leave the error code unchanged. Models not listed return False.
        ''' </summary>
        Public Function RequestManualCardEntry(ByVal swipeTimeOut As Integer) As Boolean
            objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Enter")
            Dim RtnVal As Boolean = False
            Select Case m_Device
                Case DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx760
                    objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Disabling MSR during manual card entry")
                    ' The card reader is stopped first so a swipe cannot arrive during keyed
                    ' entry.
                    objMx800Series.DeactivateMSR(Nothing)

                    If TypeOf objMx800Series Is DeviceHandler.IDataInputSupport Then
                        If swipeTimeOut <> 0 Then
                            objMx800Series.TimeOut = CStr(swipeTimeOut)
                        Else
                            objMx800Series.TimeOut = "10"
                        End If

                        Dim result As DeviceHandler.Result
                        result = objMx800Series.GetManualAccount(Nothing)
                        If result.Result Then
                            Card = CStr(result.ReturnValues("ACCOUNT"))
                            Expdate = CStr(result.ReturnValues("EXPDATE"))
                        Else
                            If result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                                g_ErrorCode = 36
                                g_ErrorDesc = ERR_ENTRY_TIMEOUT
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.GENERAL_ERROR Then
                                g_ErrorCode = 20
                                g_ErrorDesc = ERR_CARDENT_FAILED
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                            End If
                            Return result.Result
                        End If

                        Return True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDataInputSupport not present.")
                    End If

                Case DeviceType.ppdVerifone_Vx700
                    If TypeOf objVx700 Is DeviceHandler.IDataInputSupport Then
                        If swipeTimeOut <> 0 Then
                            objVx700.TimeOut = CStr(swipeTimeOut)
                        Else
                            objVx700.TimeOut = "10"
                        End If

                        Dim result As DeviceHandler.Result
                        result = objVx700.GetManualAccount(Nothing)
                        If result.Result Then
                            Card = result.ResultText

                        Else
                            If result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                                g_ErrorCode = 36
                                g_ErrorDesc = ERR_ENTRY_TIMEOUT
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                            End If
                            objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
                            Return result.Result
                        End If
                        ' Vx700 entry is two steps; the expiry prompt runs only after the account
                        ' was read.
                        result = objVx700.GetManualExpDate(Nothing)
                        If result.Result Then
                            Expdate = result.ResultText

                        Else
                            If result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                                g_ErrorCode = 36
                                g_ErrorDesc = ERR_ENTRY_TIMEOUT
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                            End If
                            objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
                            Return result.Result
                        End If
                        Return True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDataInputSupport not present.")
                    End If
                Case DeviceType.ppdVerifone_VSP200
                    objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Disabling MSR during manual card entry")

                    If TypeOf objVSP200 Is DeviceHandler.IDataInputSupport Then
                        If swipeTimeOut <> 0 Then
                            objVSP200.TimeOut = CStr(swipeTimeOut)
                        Else
                            objVSP200.TimeOut = "10"
                        End If

                        Dim result As DeviceHandler.Result
                        result = objVSP200.GetManualAccount(Nothing)
                        If result.Result Then
                            Card = CStr(result.ReturnValues("ACCOUNT"))
                            Expdate = CStr(result.ReturnValues("EXP"))
                        Else
                            If result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT Then
                                g_ErrorCode = 36
                                g_ErrorDesc = ERR_ENTRY_TIMEOUT
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.GENERAL_ERROR Then
                                g_ErrorCode = 20
                                g_ErrorDesc = ERR_CARDENT_FAILED
                            ElseIf result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT Then
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                            End If
                            objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
                            Return result.Result
                        End If

                        Return True
                    Else
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.ErrorSeverity, 0, "Invalid device object type. IDataInputSupport not present.")
                    End If

                Case DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                    objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Disabling MSR during manual card entry")
                    ' SC5000 and Vx810 models stop the reader, then run the account step and, only
                    ' if it succeeds, the expiry step, whose result is returned.
                    DeActivateMSR()
                    If SC5K_CardEntry() Then
                        objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
                        Return SC5K_ExpEntry()
                    End If
                    objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
                    Return False
            End Select
            objLog.LogText(Me.GetType.Name & ".RequestManualCardEntry", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Reads a keyed card number and expiry date from the serial pad, using SendSimpleMessage
        ''' and SendMessageWithReply to read SP directly instead of through SPData. It clears the
        ''' screen, shows "ENTER CARD", requests entry, then repeats for "ENTER EXPIR DATE" only
        ''' after the account succeeded; b_DisableReceiveEvent is cleared in the Finally block.
        ''' </summary>
        Private Function SC5K_CardEntry_Synch() As Boolean
            objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.info, 2, "Enter")
            Dim HostString As String = String.Empty
            Dim sc5_timeout As Integer
            Dim RtnVal As New DeviceHandler.Result(False)
            ' The conversion runs before the Try, so an empty or non-numeric m_Timeout throws out
            ' of this function.
            sc5_timeout = CInt(m_Timeout) 'Timeout value in seconds.
            Try
                HostString = STX & "Z1" & ETX
                HostString = StringUtils.AddLRC(HostString)

                SendSimpleMessage(HostString, 5, True) 'Get rid of any junk.
                HostString = STX & "Z2" & [SUB] & "ENTER CARD" & ETX
                HostString = StringUtils.AddLRC(HostString)
                If SendSimpleMessage(HostString, 5, True).Result Then
                    ' The timeout goes as three digits: m_Timeout "30" gives "Z500030".
                    HostString = STX & "Z500" & sc5_timeout.ToString("000") & ETX
                    HostString = StringUtils.AddLRC(HostString)
                    ' SendMessageWithReply waits up to 60000 ms, here 60 seconds, for the framed
                    ' reply.
                    RtnVal = SendMessageWithReply(HostString, 60000, True)

                    If RtnVal.Result Then
                        ' Only digits are accepted as the account; any other content fails the
                        ' match and is recorded as code 29.
                        Dim regPattern As String = STX & "Z51(?<account>[\d]+)" & ETX & "."
                        If Regex.IsMatch(RtnVal.ResultText, regPattern) Then
                            Dim regMatch As Match = Regex.Match(RtnVal.ResultText, regPattern)
                            m_Card = regMatch.Groups("account").Value
                        Else
                            ' Marking the result failed keeps the expiry step below from running.
                            RtnVal.Result = False
                            g_ErrorCode = 29
                            g_ErrorDesc = ERR_CARDENT_FAILED
                            objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Card Entry failed. May have timeout")
                        End If
                    Else
                        Select Case RtnVal.ResultStatus
                            Case DeviceHandler.Result.RStatus.RECIEVED_NAK
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Card Entry failed. NAK Recieved")
                            Case DeviceHandler.Result.RStatus.RECIEVED_EOT
                                g_ErrorCode = Errors.Process_Cancelled_by_User
                                g_ErrorDesc = INFO_CUST_CANC
                                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                            Case Else
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Card Entry failed. May have timeout")
                        End Select
                    End If

                Else
                    'Process did not continue
                    g_ErrorCode = 20
                    g_ErrorDesc = "Device Error"
                    objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.info, 2, "Error sending prompt.")
                End If

                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch (Account)", LogSeverity.info, 2, "Return.Result" & RtnVal.Result)
                If RtnVal.Result Then
                    HostString = STX & "Z2" & [SUB] & "ENTER EXPIR DATE" & ETX
                    HostString = StringUtils.AddLRC(HostString)
                    If SendSimpleMessage(HostString, 5, True).Result Then
                        HostString = STX & "Z500" & sc5_timeout.ToString("000") & ETX
                        HostString = StringUtils.AddLRC(HostString)
                        RtnVal = SendMessageWithReply(HostString, 60000, True)
                        If RtnVal.Result Then
                            Dim regPattern As String = STX & "Z51(?<expiration>[^" & ETX & "]+)" & ETX & "."
                            If Regex.IsMatch(RtnVal.ResultText, regPattern) Then
                                Dim regMatch As Match = Regex.Match(RtnVal.ResultText, regPattern)
                                m_Expdate = regMatch.Groups("expiration").Value
                            Else
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Exp Entry failed. May have timeout")
                            End If
                        Else
                            Select Case RtnVal.ResultStatus
                                Case DeviceHandler.Result.RStatus.RECIEVED_NAK
                                    g_ErrorCode = 29
                                    g_ErrorDesc = ERR_CARDENT_FAILED
                                    objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Exp Entry failed. NAK Recieved")
                                Case DeviceHandler.Result.RStatus.RECIEVED_EOT
                                    g_ErrorCode = Errors.Process_Cancelled_by_User
                                    g_ErrorDesc = INFO_CUST_CANC
                                    objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                Case Else
                                    g_ErrorCode = 29
                                    g_ErrorDesc = ERR_CARDENT_FAILED
                                    objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, "Exp Entry failed. May have timeout")
                            End Select
                        End If
                    Else
                        'Process did not continue
                        g_ErrorCode = 20
                        g_ErrorDesc = "Device Error"
                        objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.info, 2, "Error sending prompt.")
                    End If
                End If


            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.ErrorSeverity, 0, ex.Message)
            Finally

                b_DisableReceiveEvent = False
            End Try
            objLog.LogText(Me.GetType.Name & ".SC5K_CardEntry_Synch", LogSeverity.info, 2, "Exit")
            Return RtnVal.Result
        End Function
        ''' <summary>
        ''' Sends msg, waits for the pad's ACK, then collects input until a complete frame arrives,
        ''' which it acknowledges. msgTimeout is in milliseconds for the frame wait; the ACK wait is
        ''' fixed at 5 seconds. NAK or EOT anywhere in the collected text ends the wait with that
        ''' status; b_DisableReceiveEvent stays True afterwards and is cleared by the caller.
        ''' </summary>
        Private Function SendMessageWithReply(ByVal msg As String, ByVal msgTimeout As Integer, ByVal discardBuffer As Boolean) As DeviceHandler.Result
            objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.info, 2, "Enter")
            objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.info, 2, "TimeOut: " & msgTimeout.ToString)
            b_DisableReceiveEvent = True
            Dim message As String = String.Empty
            Dim result As New DeviceHandler.Result(False)
            Try
                With SP
                    ' Discarding first keeps leftover bytes from being taken as the reply.
                    If discardBuffer Then .DiscardInBuffer()
                    ' The buffer was already emptied, so SendSimpleMessage is told not to discard
                    ' again and drop an early reply.
                    Dim msgResult As DeviceHandler.Result = SendSimpleMessage(msg, 5, False)

                    If msgResult.Result Then
                        ' Milliseconds become seconds: 60000 gives a 60-second deadline.
                        Dim timeoutTime As DateTime = Now.AddSeconds((msgTimeout / 1000))
                        Dim regPattern As String
                        Do
                            Try
                                message = message + .ReadExisting
                                ' A frame counts as complete once one character follows ETX, the
                                ' check character, which is not verified here.
                                regPattern = STX & ".+" & ETX & "."
                                If Regex.IsMatch(message, regPattern) Then
                                    result.ResultText = message
                                    result.Result = True
                                    result.ResultStatus = DeviceHandler.Result.RStatus.OK
                                    WriteToPort(ACK)
                                    Exit Do
                                Else
                                    If message.Contains(NAK) Then
                                        result.ResultText = message
                                        result.Result = False
                                        result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_NAK
                                        Exit Do
                                    ElseIf message.Contains(EOT) Then
                                        result.ResultText = message
                                        result.Result = False
                                        result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_EOT
                                        Exit Do
                                    End If
                                End If
                            Catch ex As TimeoutException
                                objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.ErrorSeverity, 0, ex.Message)
                            End Try

                            ' On the deadline the status becomes TIMEOUT while Result stays False.
                            If timeoutTime < Now Then
                                result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT
                                Exit Do
                            End If

                            Sleep(1)
                        Loop
                    End If
                End With
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.info, 2, "Return.Result: " & result.Result)
            objLog.LogText(Me.GetType.Name & ".SendMessageWithReply", LogSeverity.info, 2, "Exit")

            Return result
        End Function

        ''' <summary>
        ''' Writes msg and waits up to msgTimeout seconds for an ACK (OK) or NAK; other characters
        ''' are read and ignored. It sets b_DisableReceiveEvent so SP_DataReceived does not consume
        ''' the reply, and does not clear it. Each ReadChar can block for the port's ReadTimeout
        ''' (5000 ms as set by Initialize and OpenPort), so the real wait can exceed msgTimeout by
        ''' up to that much.
        ''' </summary>
        Private Function SendSimpleMessage(ByVal msg As String, ByVal msgTimeout As Integer, ByVal discardBuffer As Boolean) As DeviceHandler.Result
            objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.info, 2, "Enter")
            objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.info, 2, "TimeOut: " & msgTimeout.ToString)
            b_DisableReceiveEvent = True
            Dim result As New DeviceHandler.Result(False)
            Try
                With SP
                    ' A closed port is opened with whatever settings SP last had; it is not
                    ' reconfigured here.
                    If Not .IsOpen Then .Open()
                    If discardBuffer Then .DiscardInBuffer()
                    WriteToPort(msg)
                    Dim ch As Integer
                    Dim timeoutTime As DateTime = Now.AddSeconds(msgTimeout)
                    Do
                        Try
                            ch = .ReadChar()
                            Select Case ChrW(ch)
                                Case NAK
                                    result.ResultStatus = DeviceHandler.Result.RStatus.RECIEVED_NAK
                                    Exit Do
                                Case ACK
                                    result.ResultStatus = DeviceHandler.Result.RStatus.OK
                                    result.Result = True
                                    Exit Do
                            End Select
                        Catch ex As TimeoutException
                            objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.ErrorSeverity, 0, ex.Message)
                        End Try

                        If timeoutTime < Now Then
                            result.ResultStatus = DeviceHandler.Result.RStatus.TIMEOUT
                            Exit Do
                        End If

                        Sleep(1)
                    Loop
                End With
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
            objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.info, 2, "Return.Result: " & result.Result)
            objLog.LogText(Me.GetType.Name & ".SendSimpleMessage", LogSeverity.info, 2, "Exit")
            Return result
        End Function
        ''' <summary>
        ''' Takes a keyed card number on SC5000 and Vx810 models through ExecuteCommand and SPData.
        ''' The pad must first ACK the Z500 request; then the method waits m_Timeout seconds for the
        ''' entry frame, stores the text between the code and ETX in m_Card, and ACKs it. EOT, NAK,
        ''' "?" or an empty reply give False; a reply that is not an STX frame falls through to the
        ''' buffer discards and the function returns False, the Boolean default.
        ''' </summary>
        Private Function SC5K_CardEntry() As Boolean
            Dim HostString As String = String.Empty
            Dim sc5_timeout As Integer
            Dim TimeOutTime As Date
            Dim ReplyString As String = String.Empty
            Dim ret_ok As Boolean
            Dim tempstr As String = String.Empty
            ret_ok = False
            ' The conversion runs before the Try, so an empty or non-numeric m_Timeout throws out
            ' to the caller.
            sc5_timeout = CInt(m_Timeout) 'Timeout value in seconds.

            ChangeDisplay("ENTER CARD")

            Try
                With SP
                    'Once we have set the display message of what to do
                    'then lets wait for the pin pad to return something
                    'This will be to verify or deny the information.

                    HostString = STX & "Z500" & sc5_timeout.ToString("000") & ETX
                    ' The request carries the timeout as three digits, e.g. m_Timeout "30" gives
                    ' "Z500030"; ExecuteCommand waits up to 60 seconds for the pad to accept it.
                    ReplyString = ExecuteCommand(HostString, 60)
                    If Len(ReplyString) > 0 Then
                        Select Case Asc(ReplyString)
                            Case Asc(ACK)
                                'Got the ack
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.info, 2, "Initial ACK received")
                            Case Asc(NAK)
                                'Got the nak
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card Entry failed. NAK Recieved")
                                Return False
                            Case Else
                                'No response
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card Entry failed. May have timeout")
                                Return False
                        End Select
                    End If

                    'Reset the host string for the next request to the pin pad
                    HostString = String.Empty
                    ReplyString = String.Empty
                    ' Cleared so the loop below reacts only to the message that carries the entry.
                    SPData = String.Empty

                    objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.warning, 1, "Prompting for manual card entry in the SC5000")

                    'This loop will continue for as long as the timeout has not been reached,
                    'or the customer has hit enter.
                    TimeOutTime = Date.Now.AddMilliseconds(Me.m_Timeout * 1000)
                    ' Waits m_Timeout seconds for SP_DataReceived to store a message; its first
                    ' character decides the outcome, and any message not starting with EOT or NAK
                    ' ends the wait.
                    Do While Date.Now < TimeOutTime
                        ReplyString = SPData
                        If Len(ReplyString) > 0 Then
                            'Check for ack
                            Select Case Asc(ReplyString)
                                Case Asc(EOT)
                                    'The SC5000 set the cancel key
                                    g_ErrorCode = Errors.Process_Cancelled_by_User
                                    g_ErrorDesc = INFO_CUST_CANC
                                    objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                    'Cancel the pan entry
                                    Return False
                                Case Asc(ACK)
                                    objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.info, 2, "Customer entered information")
                                    'The SC5000 set the enter key
                                    Exit Do
                                Case Asc(NAK)
                                    g_ErrorCode = 20
                                    g_ErrorDesc = ERR_CARDENT_FAILED
                                    objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card entry failed")
                                    'The SC5000 entered an invalid card number
                                    Return False
                                Case Else
                                    objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.info, 2, "Message received")
                                    Exit Do
                            End Select
                        End If

                        Application.DoEvents()
                    Loop

                    'If we made it to this point without entering one of the case statements then
                    'the time must of expired. For now lets treat it as all the others and send out
                    'the card entry failed message.

                    If ReplyString.Length > 0 Then
                        'Found the answer
                        If ReplyString.StartsWith(STX) And ReplyString.IndexOf(ETX) > 0 Then
                            ' Drops STX and the three-character code in front and ETX plus the
                            ' check character at the end. Example: STX "Z51" + 16 digits + ETX +
                            ' check is 22 characters, so Substring(4, 16) is the number.
                            tempstr = ReplyString.Substring(4, ReplyString.Length - 6)
                            If tempstr = "?" Then
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card Entry failed. Response received but nothing entered. May have entry timeout")
                                WriteToPort(ACK)
                                Return False
                            Else
                                'We need to parse the replystring for the pan
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.info, 2, "Full response received")

                                If Not String.IsNullOrEmpty(tempstr) Then
                                    m_Card = tempstr
                                    ret_ok = True

                                    WriteToPort(ACK)
                                    Return True
                                Else
                                    WriteToPort(NAK)
                                    Return False

                                End If
                            End If
                        End If
                    Else
                        'No response
                        g_ErrorCode = 29
                        g_ErrorDesc = ERR_CARDENT_FAILED
                        objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card Entry failed. May have timeout")
                        Return False
                    End If

                    .DiscardInBuffer()
                    .DiscardOutBuffer()
                End With

            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Takes a keyed expiry date the same way SC5K_CardEntry takes the account: the pad must
        ''' ACK the Z500 request, then the entry frame is cut between the code and ETX, stored in
        ''' m_Expdate and acknowledged. EOT, NAK, "?" or an empty reply give False.
        ''' </summary>
        Private Function SC5K_ExpEntry() As Boolean
            Dim HostString As String = String.Empty
            Dim sc5_timeout As Integer
            Dim TimeOutTime As Date
            Dim ReplyString As String = String.Empty
            Dim ret_ok As Boolean
            Dim tempstr As String = String.Empty
            ret_ok = False
            sc5_timeout = CInt(m_Timeout) 'Timeout value in seconds.

            ChangeDisplay("ENTER EXPIR DATE")

            Try
                With SP
                    'Once we have set the display message of what to do
                    'then lets wait for the pin pad to return something
                    'This will be to verify or deny the information.

                    HostString = STX & "Z500" & sc5_timeout.ToString("000") & "04" & ETX
                    ' The request is the three-digit timeout followed by "04", e.g. m_Timeout "30"
                    ' gives "Z50003004"; the pad has up to 60 seconds to accept it.
                    ReplyString = ExecuteCommand(HostString, 60)
                    If Len(ReplyString) > 0 Then
                        Select Case Asc(ReplyString)
                            Case Asc(ACK)
                                'Got the ack
                                objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.info, 2, "Initial ACK received")
                            Case Asc(NAK)
                                'Got the nak
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.ErrorSeverity, 0, "Card Entry failed. NAK Recieved")
                                Return False
                            Case Else
                                'No response
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.ErrorSeverity, 0, "Card Entry failed. May have timeout")
                                Return False
                        End Select
                    End If

                    'Reset the host string for the next request to the pin pad
                    HostString = String.Empty
                    ReplyString = String.Empty
                    SPData = String.Empty

                    objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.warning, 1, "Prompting for manual card entry in the SC5000")

                    'This loop will continue for as long as the timeout has not been reached,
                    'or the customer has hit enter.
                    TimeOutTime = Date.Now.AddMilliseconds(Me.m_Timeout * 1000)
                    ' Waits m_Timeout seconds for the entry message in SPData, deciding by its
                    ' first character as in SC5K_CardEntry.
                    Do While Date.Now < TimeOutTime
                        ReplyString = SPData
                        If Len(ReplyString) > 0 Then
                            'Check for ack
                            Select Case Asc(ReplyString)
                                Case Asc(EOT)
                                    'The SC5000 set the cancel key
                                    g_ErrorCode = Errors.Process_Cancelled_by_User
                                    g_ErrorDesc = INFO_CUST_CANC
                                    objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.warning, 1, "Customer hit cancel or clear button")
                                    'Cancel the pan entry
                                    Return False
                                Case Asc(ACK)
                                    objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.info, 2, "Customer entered information")
                                    'The SC5000 set the enter key
                                    Exit Do
                                Case Asc(NAK)
                                    g_ErrorCode = 20
                                    g_ErrorDesc = ERR_CARDENT_FAILED
                                    objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.ErrorSeverity, 0, "Card entry failed")
                                    'The SC5000 entered an invalid card number
                                    Return False
                                Case Else
                                    objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.info, 2, "Message received")
                                    Exit Do
                            End Select
                        End If

                        Application.DoEvents()
                    Loop

                    'If we made it to this point without entering one of the case statements then
                    'the time must of expired. For now lets treat it as all the others and send out
                    'the card entry failed message.

                    If ReplyString.Length > 0 Then
                        'Found the answer
                        If ReplyString.StartsWith(STX) And ReplyString.IndexOf(ETX) > 0 Then
                            ' Same framing cut as the account step: four characters removed in
                            ' front and two at the end.
                            tempstr = ReplyString.Substring(4, ReplyString.Length - 6)
                            objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.info, 2, "Full response received")
                            If tempstr = "?" Then
                                g_ErrorCode = 29
                                g_ErrorDesc = ERR_CARDENT_FAILED
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.ErrorSeverity, 0, "Card Entry failed. Response received but nothing entered. May have entry timeout")
                                WriteToPort(ACK)
                                Return False
                            Else
                                objLog.LogText(Me.GetType.Name & ".SC5kC", LogSeverity.info, 2, "Full response received")
                                If Not String.IsNullOrEmpty(tempstr) Then
                                    m_Expdate = tempstr
                                    ret_ok = True
                                    WriteToPort(ACK)
                                    Return True
                                Else
                                    WriteToPort(NAK)
                                    Return False
                                End If

                            End If
                        End If
                    Else
                        'No response
                        g_ErrorCode = 29
                        g_ErrorDesc = ERR_CARDENT_FAILED
                        objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.ErrorSeverity, 0, "Exp Date Entry failed. May have timeout")
                        Return False
                    End If

                    .DiscardInBuffer()
                    .DiscardOutBuffer()
                End With

            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                objLog.LogText(Me.GetType.Name & ".SC5kE", LogSeverity.ErrorSeverity, 0, ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Sends a raw command to an Mx device and returns the handler's reply text.
        ''' WaitForFormEvent takes precedence over ResponseExpected, and neither gives a send
        ''' without a reply. FormEventTimeout becomes the handler timeout in every case, default
        ''' "60". objMx800Series must already exist from Initialize.
        ''' </summary>
        Public Function SendMxCommand(ByVal Command As String, ByVal ResponseExpected As Boolean, ByVal WaitForFormEvent As Boolean, Optional ByVal FormEventTimeout As String = "60") As String
            Dim result As String = String.Empty
            objLog.LogText(Me.GetType.Name & ".SendMxCommand", LogSeverity.info, 2, "WaitForFormEvent: " & WaitForFormEvent.ToString)
            objLog.LogText(Me.GetType.Name & ".SendMxCommand", LogSeverity.info, 2, "ResponseExpected: " & ResponseExpected.ToString)
            objMx800Series.TimeOut = FormEventTimeout
            If WaitForFormEvent Then
                result = objMx800Series.POSSendWithEvent(Command)
            ElseIf ResponseExpected Then
                result = objMx800Series.POSSendAndReceive(Command)
            Else
                result = objMx800Series.POSSend(Command)
            End If

            Return result
        End Function
        Public Function RetrieveMultiMXResponse() As Byte()
            Throw New Exception("Method has been deprecated.")
        End Function
        ''' <summary>
        ''' Cancels whatever the pad is doing. b_cancelled is set first so the waiting loops and
        ''' Process see the cancel even if the device call fails. Handler models are reset; other
        ''' models get STX "72" ETX plus check character, but only after Initialize. Exceptions are
        ''' not reported.
        ''' </summary>
        Public Sub PinPadCancel()
            b_cancelled = True
            Try

                Select Case m_Device
                    Case DeviceType.ppdVerifone_Mx880, DeviceType.ppdVerifone_Mx830, DeviceType.ppdVerifone_Mx850, DeviceType.ppdVerifone_MX870, DeviceType.ppdVerifone_MX860, DeviceType.ppdVerifone_Mx760
                        objMx800Series.Reset()
                    Case DeviceType.ppdVerifone_Vx700
                        objVx700.Reset()
                    Case DeviceType.ppdVerifone_VSP200
                        objVSP200.Reset()
                    Case Else
                        Dim lrcv As String
                        Dim hoststring As String
                        With SP
                            If IsInitialized Then
                                hoststring = STX & "72" & ETX

                                ' Worked check character: '7' (0x37) XOR '2' (0x32) is 0x05, XOR
                                ' ETX (0x03) is 0x06, so the frame ends with Chr(6), the same
                                ' character as ACK.
                                lrcv = GetLrc(hoststring)
                                If lrcv = String.Empty Then
                                Else
                                    'If we had an lrc then add it to the end of the hoststring
                                    hoststring &= lrcv
                                End If

                                WriteToPort(hoststring)
                            End If
                        End With
                End Select

            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Closes the Mx handler's IP connection; objMx800Series must have been created by
        ''' Initialize.
        ''' </summary>
        Public Sub CloseMXIPConnection()
            objMx800Series.CloseMXIPConnection()
        End Sub
        ''' <summary>
        ''' Returns the check character for a frame: the XOR of every character from the second to
        ''' the last, so the leading STX or SI is left out and the closing ETX or SO is included.
        ''' Example: STX "11" ETX gives 0x31 XOR 0x31 XOR 0x03 = Chr(3). Empty input gives an empty
        ''' string; a one-character input would hand Asc an empty string, which throws, so callers
        ''' pass either nothing or a whole frame.
        ''' </summary>
        Public Function GetLrc(ByVal Msg As String) As String

            If Len(Msg) = 0 Then GetLrc = String.Empty : Exit Function

            Dim lrcv As Integer
            Dim myChar As Integer
            Dim i As Integer
            lrcv = Asc(Mid(Msg, 2, 1))
            For i = 3 To Len(Msg)
                myChar = Asc(Mid(Msg, i, 1))
                lrcv = myChar Xor lrcv
            Next i
            GetLrc = Chr(lrcv)

        End Function
        ''' <summary>
        ''' Sends command with its check character and waits cmdTimeout seconds (default "10") for
        ''' SP_DataReceived to store a reply in SPData, which it returns; an empty string means
        ''' timeout. The port is closed and reopened by OpenPort on every call, with 250 ms and 200
        ''' ms pauses around it. b_DisableReceiveEvent must be False, or SPData is never filled and
        ''' the call always times out. Exceptions are logged and rethrown.
        ''' </summary>
        Private Function ExecuteCommand(ByVal command As String, ByVal cmdTimeout As String) As String
            objLog.LogText(Me.GetType.Name & ".ExecuteCommand", LogSeverity.info, 2, "Enter")
            Dim TimeOutTime As Date
            Dim ReplyString As String = String.Empty
            Dim RtnVal As Boolean = False
            Sleep(250)
            If String.IsNullOrEmpty(cmdTimeout) Then cmdTimeout = "10"
            Try
                With SP

                    ' Cleared before sending so an older message is not taken as the reply.
                    SPData = String.Empty
                    OpenPort()
                    Dim lrcv As String = GetLrc(command)
                    If lrcv = String.Empty Then
                        'Do nothing
                    Else
                        'If we had an lrc then add it to the end of the hoststring
                        command &= lrcv
                    End If

                    WriteToPort(command)

                    TimeOutTime = Date.Now.AddMilliseconds(CDbl(cmdTimeout) * 1000)
                    ' RtnVal becomes True as soon as SPData has any length; DoEvents keeps the
                    ' caller's window responsive while waiting.
                    Do While Date.Now < TimeOutTime And RtnVal = False
                        RtnVal = Len(SPData)
                        Application.DoEvents()
                    Loop

                    If Not RtnVal Then
                        objLog.LogText(Me.GetType.Name & ".ExecuteCommand", LogSeverity.info, 2, "Timeout")
                    Else
                        ReplyString = SPData
                    End If

                End With
            Catch ex As Exception
                objLog.LogText(Me.GetType.Name & ".Exec", LogSeverity.ErrorSeverity, 0, "Exception : " & ex.Message)
                Throw ex
            End Try

            objLog.LogText(Me.GetType.Name & ".ExecuteCommand", LogSeverity.info, 2, "Exit")
            Return ReplyString
        End Function

        ''' <summary>
        ''' Closes SP if open, applies the stored settings and opens it again, pausing 200 ms before
        ''' and after. Parity letters other than "E", "O" and "N" leave the earlier parity. A
        ''' failure records code 20 and raises PinError rather than throwing.
        ''' </summary>
        Private Function OpenPort() As Boolean
            Dim RtnVal As Boolean = Nothing
            Try
                With SP
                    Sleep(200)
                    If .IsOpen Then .Close()

                    .BaudRate = CInt(m_Baud)
                    .PortName = m_ComPort
                    .DataBits = CInt(m_DataBits)
                    .ReadTimeout = 5000
                    .StopBits = StopBits.One

                    Select Case m_Parity
                        Case "E"
                            .Parity = IO.Ports.Parity.Even
                        Case "O"
                            .Parity = IO.Ports.Parity.Odd
                        Case "N"
                            .Parity = IO.Ports.Parity.None

                    End Select


                    .Open()

                    If Not .IsOpen Then
                        objLog.LogText("Sc5x.OP", LogSeverity.info, 2, "Unable to open " & m_ComPort)
                    Else
                        Sleep(200)
                    End If
                End With
            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message
                RaiseEvent PinError()
            End Try
        End Function

        ''' <summary>
        ''' Assembles one message from SP. It reads until a frame (STX or SI, body, ETX or SO, then
        ''' one check character) is complete, or until a lone ACK, NAK, EOT or SO arrives with
        ''' nothing after it. Swipe frames starting STX "81." are parsed and raised as CardSwipe; a
        ''' lone EOT on an SC5000 raises Cancel; everything else is stored in SPData. Returns at
        ''' once while b_DisableReceiveEvent is set.
        ''' </summary>
        Private Sub SP_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SP.DataReceived
            objLog.LogText("SP.DataRec", LogSeverity.info, 2, "DisableReceiveEvent: " & b_DisableReceiveEvent.ToString)
            If b_DisableReceiveEvent Then Exit Sub
            Dim currentChar As Char
            Dim completeMessage As String
            Dim swipemsg = STX & "81."
            Dim mymsg As New System.Text.StringBuilder
            Try
                Do
                    Try
                        currentChar = Chr(SP.ReadChar)
                        mymsg.Append(currentChar)
                        ' The final "." in the pattern requires the check character, so the loop
                        ' stops only once it has been read too.
                        If Regex.IsMatch(mymsg.ToString(), "[" & STX & SI & "][^" & ETX & SO & "]*[" & ETX & SO & "].") Then
                            Exit Do
                        End If
                    Catch ex As Exception
                        objLog.LogText("SP.DataRec", LogSeverity.ErrorSeverity, 0, "Exception : " & ex.Message)
                        Exit Do
                    End Try
                    Application.DoEvents()
                    Select Case currentChar
                        Case ACK, NAK
                            If SP.BytesToRead = 0 Then Exit Do
                        Case EOT, SO
                            If SP.BytesToRead = 0 Then Exit Do
                    End Select
                Loop Until currentChar = ETX AndAlso SP.BytesToRead = 1

                If SP.IsOpen Then
                    If SP.BytesToRead > 1 Then
                    End If
                End If

                If currentChar = ETX Then
                    currentChar = Chr(SP.ReadChar)
                    mymsg.Append(currentChar)
                End If


            Catch ex As TimeoutException
                'We don't care that we timedout
                objLog.LogText(Me.GetType.Name & ".DataRec", LogSeverity.ErrorSeverity, 0, "Exception: " & ex.Message)
                mymsg.Append("")
            End Try

            ' Anything still buffered after the message is dropped, along with unsent output.
            If SP.IsOpen Then
                SP.DiscardInBuffer()
                SP.DiscardOutBuffer()
            End If

            completeMessage = mymsg.ToString

            If completeMessage.Length >= 4 Then
                ' The fourth character must be a literal "."; other messages of four or more
                ' characters go to SPData.
                If completeMessage.Substring(0, 4) = swipemsg Then
                    If completeMessage.IndexOf(ETX) > 0 Then
                        If ParseData(completeMessage) Then
                            objLog.LogText(Me.GetType.Name & ".DataRec", LogSeverity.warning, 1, "Card swipe received for 2000 or SC5000")
                            RaiseEvent CardSwipe()
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End If
                Else
                    SPData = completeMessage
                End If
            Else
                ' Shorter messages, such as a lone ACK or NAK, go to SPData; only a lone EOT on an
                ' SC5000 is turned into the Cancel event and clears SPData.
                If completeMessage = EOT AndAlso m_Device = DeviceType.ppdVerifone_SC5000 Then
                    SPData = String.Empty
                    RaiseEvent Cancel()
                Else
                    SPData = completeMessage
                End If
            End If


        End Sub
        ''' <summary>
        ''' Records a serial error in the global error fields; the exchange in progress is not
        ''' stopped.
        ''' </summary>
        Private Sub SP_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles SP.ErrorReceived
            g_ErrorCode = Errors.ERR_DEVICE_ERROR
            g_ErrorDesc = "Serial Port Error"
            objLog.LogText(Me.GetType.Name & ".SPErr", LogSeverity.ErrorSeverity, 0, g_ErrorDesc)
        End Sub
        ''' <summary>
        ''' Parses a swipe frame from a direct serial pad into m_Member, m_Track, m_Card and
        ''' m_Expdate, and answers the pad. Code 81 is answered with ACK on SC5000 and Vx810 models,
        ''' other codes with NAK; the remaining models get SI or SO matching the frame's opening
        ''' character, plus a check character. Returns False when the frame does not match or an
        ''' exception occurs, recording code 20 for the exception.
        ''' </summary>
        Function ParseData(ByVal strInString As String) As Boolean
            objLog.LogText("SP.ParseData", LogSeverity.info, 2, "Enter")
            Dim reply As String
            Dim RtnVal As Boolean = False

            Try
                Select Case m_Device
                    Case DeviceType.ppdVerifone_1000, DeviceType.ppdVerifone_2000, DeviceType.ppdVerifone_SC5000, DeviceType.ppdVerifone_Vx810, DeviceType.ppdVerifone_Vx810_Duet
                        Dim regMember As String = "[\^](?<member>[^\^]+)[\^]"
                        ' Frame layout: one opening STX or SI, a two-digit code, any one
                        ' character, the data up to ETX or SO, that closing character and one
                        ' check character.
                        Dim regPattern As String = "(?<format>[" & STX & SI & "]{1})(?<code>[\d]{2}).(?<data>[^" & ETX & SO & "]*)[" & ETX & SO & "]{1}.{1}"
                        ' A track is the account up to "=" or FS, optionally followed by "=" with
                        ' two digits of year and two of month. Example: "1234567890123456=2512..."
                        ' gives account 1234567890123456, year 25, month 12, so m_Expdate becomes
                        ' "1225".
                        Dim regTrack As String = "(?<track>(?<account>[^=" & FS & "]+)(?:=(?<year>[0-9]{2})(?<month>[0-9]{2})[^" & FS & "]*)*)"

                        Dim regMatch As Match = Regex.Match(strInString, regPattern)
                        If regMatch.Success Then
                            Dim format As String
                            Dim unparsed As String
                            format = regMatch.Groups("format").Value
                            unparsed = regMatch.Groups("data").Value
                            If regMatch.Groups("code").Value = "81" Then
                                If Me.Device = DeviceType.ppdVerifone_SC5000 Or
                                   Me.Device = DeviceType.ppdVerifone_Vx810 Or
                                   m_Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                    reply = ACK
                                Else
                                    If format = STX Then
                                        reply = SI
                                    Else
                                        reply = SO
                                    End If
                                    reply = StringUtils.AddLRC(reply)
                                End If
                                WriteToPort(reply)
                            Else
                                If Me.Device = DeviceType.ppdVerifone_SC5000 Or
                                    Me.Device = DeviceType.ppdVerifone_Vx810 Or
                                    m_Device = DeviceType.ppdVerifone_Vx810_Duet Then
                                    reply = NAK
                                Else
                                    If format = STX Then
                                        reply = SI
                                    Else
                                        reply = SO
                                    End If
                                    reply = StringUtils.AddLRC(reply)
                                End If
                                WriteToPort(reply)
                            End If

                            regMatch = Regex.Match(unparsed, regMember)
                            If regMatch.Success Then
                                m_Member = regMatch.Groups("member").Value
                            End If
                            Dim trMatches = Regex.Matches(unparsed, regTrack)
                            For Each itm As Match In trMatches
                                ' Matches containing "^" are skipped, so the first caret-free
                                ' track supplies the fields.
                                If Not itm.Groups("track").Value.Contains("^") Then
                                    m_Track = itm.Groups("track").Value
                                    m_Card = itm.Groups("account").Value
                                    m_Expdate = itm.Groups("month").Value & itm.Groups("year").Value
                                    Exit For
                                End If
                            Next
                            ' Account numbers with this prefix are replaced by
                            ' StringUtils.BuildValuelinkAcctNum applied to the track.
                            If m_Card.StartsWith("601056") Then
                                m_Card = StringUtils.BuildValuelinkAcctNum(m_Track)
                            End If
                            RtnVal = True
                        Else
                            objLog.LogText("SP.ParseData", LogSeverity.info, 2, "Invalid swipe response.")
                            objLog.LogText("SP.ParseData", LogSeverity.info, 2, "Exit")
                            Exit Function
                        End If

                    Case DeviceType.ppdVerifone_VSP200

                End Select
                RtnVal = True
            Catch ex As Exception
                g_ErrorCode = 20
                g_ErrorDesc = ex.Message

            End Try
            objLog.LogText("SP.ParseData", LogSeverity.info, 2, "Exit")
            Return RtnVal
        End Function
        ''' <summary>
        ''' Writes msg only when SP exists and is open; otherwise the data is logged as not sent and
        ''' dropped.
        ''' </summary>
        Private Function WriteToPort(ByVal msg As String) As Boolean
            Dim RtnVal As Boolean = True

            If SP IsNot Nothing Then
                If SP.IsOpen Then
                    SP.Write(msg)
                Else
                    objLog.LogText(Me.GetType.Name & ".WriteToPort", LogSeverity.info, 2, "Port closed, data not sent.")
                End If
            Else
                objLog.LogText(Me.GetType.Name & ".WriteToPort", LogSeverity.info, 2, "SP is null, data not sent.")
            End If

            Return RtnVal
        End Function
        ''' <summary>
        ''' Apart from UNKNOWN the values are distinct powers of two. BuildPaymentTypeTable uses
        ''' them as Hashtable keys, and RequestPaymentType810 returns them.
        ''' </summary>
        Friend Enum PaymentType
            UNKNOWN = 0
            CREDIT = 1
            DEBIT = 2
            CHECK = 4
            EBT = 8
            GIFT = 16
            AMXACRED = 32
        End Enum

    End Class
End Namespace
