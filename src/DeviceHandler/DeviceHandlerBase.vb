' Defines an abstract device handler that holds serial-port and IP-socket settings, together with
' a Result type that reports the outcome of handler operations. Every setting except CommType and
' UseSSL is stored as a string. Subclasses must supply Initialize, ClosePort and Reset. Result
' carries a success flag, an RStatus code, optional text and a hashtable of returned values.
Imports SIM.BELTERIX.Utils.StringUtils
Imports SIM.BELTERIX.Extensions.ExceptionExtensions

Namespace SIM.DeviceHandler

    Public MustInherit Class DeviceHandlerBase
        Inherits CharConstants
        Implements IDeviceHandler


#Region "General Communication Properites"

        Friend Property CommType() As PinPad.MxCommType

        Friend Property TimeOut() As String

        Protected _disableCommEvent As Boolean = False

#End Region

#Region "Serial Port Properites"
        Friend Property SerialStopBits() As String

        Friend Property SerialPort() As String

        Friend Property SerialParity() As String

        Friend Property SerialDataBits() As String

        Friend Property SerialBaud() As String

#End Region

#Region "IP Socket Properties"

        Friend Property SSLCertificate() As String

        Friend Property UseSSL() As Boolean

        Friend Property IPPort() As String

        Friend Property IPAddress() As String

#End Region

        ''' <summary>
        ''' The base version always throws NotImplementedException, so callers may invoke it only on
        ''' subclasses that override it.
        ''' </summary>
        Friend Overridable Function RequestDeviceID() As Result Implements IDeviceHandler.RequestDeviceID
            Throw New NotImplementedException("Method not supported by child class.")
        End Function

        ''' <summary>
        ''' Each concrete handler must implement these three operations, and each one reports back
        ''' through a Result.
        ''' </summary>
        Friend MustOverride Function Initialize() As Result
        Friend MustOverride Function ClosePort() As Result
        Friend MustOverride Function Reset() As Result

    End Class

    Friend Class Result

#Region "Private Properties"

        ''' <summary>
        ''' No constructor creates this hashtable, so ReturnValues stays Nothing until it is
        ''' assigned. Callers must check for Nothing before reading it.
        ''' </summary>
        Private _ResultHash As Hashtable
        Private _Result As Boolean
        Private _ResultText As String
        ''' <summary>
        ''' The default is UNINIT (-1), so a Result built without an explicit status reports UNINIT
        ''' rather than OK.
        ''' </summary>
        Private _ResultStatus As RStatus = RStatus.UNINIT

#End Region

#Region "Public Properties"

        Friend Property ReturnValues() As Hashtable
            Get
                Return _ResultHash
            End Get
            Set(ByVal value As Hashtable)
                _ResultHash = value
            End Set
        End Property

        Friend Property Result() As Boolean
            Get
                Return _Result
            End Get
            Set(ByVal value As Boolean)
                _Result = value
            End Set
        End Property

        Friend Property ResultText() As String
            Get
                Return _ResultText
            End Get
            Set(ByVal value As String)
                _ResultText = value
            End Set
        End Property

        Friend Property ResultStatus() As RStatus
            Get
                Return _ResultStatus
            End Get
            Set(ByVal value As RStatus)
                _ResultStatus = value
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Both shorter constructors forward to the three-argument one. For example, New(True)
        ''' yields Result True, status UNINIT and text Nothing.
        ''' </summary>
        Public Sub New(ByVal defaultResult As Boolean)
            Me.New(defaultResult, RStatus.UNINIT, Nothing)
        End Sub

        Public Sub New(ByVal defaultResult As Boolean, ByVal resultStatus As RStatus)
            Me.New(defaultResult, resultStatus, Nothing)
        End Sub

        Public Sub New(ByVal defaultResult As Boolean, ByVal resultStatus As RStatus, ByVal resulttext As String)
            Me._Result = defaultResult
            Me._ResultStatus = resultStatus
            ' Null or empty text is skipped, so passing an empty string leaves ResultText as
            ' Nothing rather than empty.
            If Not String.IsNullOrEmpty(resulttext) Then Me._ResultText = resulttext
        End Sub

#End Region

        ''' <summary>
        ''' Every value is assigned explicitly, so each member keeps its number even if the members
        ''' are reordered.
        ''' </summary>
        Friend Enum RStatus
            UNINIT = -1
            OK = 0
            TIMEOUT = 1
            RECIEVED_NAK = 2
            RECIEVED_EOT = 3
            BAD_LRC = 4
            VSP_DISABLED = 5
            TRANSACTION_CANCELED = 6
            GENERAL_ERROR = 100
        End Enum

    End Class

End Namespace
