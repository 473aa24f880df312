' Provides an abstract base for OPOS device handlers and a Result holder for the outcome of an
' operation. The base class supplies OPOS status codes and the TimeOut and DeviceName properties
' that IOPOSHandler requires. Result carries a success flag, an RStatus code, optional text and a
' table of returned values. Its shorter constructors chain into the three-argument one, so every
' instance sets its flag and status in one place.
Namespace SIM.OPOSHandler
Public MustInherit Class OPOSHandlerBase
    Inherits SIM.BELTERIX.Utils.StringUtils.CharConstants
    Implements IOPOSHandler

#Region " Constants "
    'local constants
    Protected Const OPOSERR As Long = 100
    Protected Const OPOSERREXT As Long = 200

    'OPOS global constants
    Protected Const OPOS_SUCCESS As Long = 0
    ''' <summary>
    ''' Error codes are offsets from OPOSERR, so OPOS_E_CLOSED is 100 + 1 = 101 and OPOS_E_EXTENDED
    ''' is 100 + 14 = 114; changing OPOSERR shifts every one of them.
    ''' </summary>
    Protected Const OPOS_E_CLOSED As Long = (OPOSERR + 1)
    Protected Const OPOS_E_CLAIMED As Long = (OPOSERR + 2)
    Protected Const OPOS_E_NOTCLAIMED As Long = (OPOSERR + 3)
    Protected Const OPOS_E_NOSERVICE As Long = (OPOSERR + 4)
    Protected Const OPOS_E_DISABLED As Long = (OPOSERR + 5)
    Protected Const OPOS_E_ILLEGAL As Long = (OPOSERR + 6)
    Protected Const OPOS_E_NOHARDWARE As Long = (OPOSERR + 7)
    Protected Const OPOS_E_OFFLINE As Long = (OPOSERR + 8)
    Protected Const OPOS_E_NOEXIST As Long = (OPOSERR + 9)
    Protected Const OPOS_E_EXISTS As Long = (OPOSERR + 10)
    Protected Const OPOS_E_FAILURE As Long = (OPOSERR + 11)
    Protected Const OPOS_E_TIMEOUT As Long = (OPOSERR + 12)
    Protected Const OPOS_E_BUSY As Long = (OPOSERR + 13)
    Protected Const OPOS_E_EXTENDED As Long = (OPOSERR + 14)
#End Region

#Region " Properties "
    ''' <summary>
    ''' Auto-implemented, so the timeout is held as a string and stays Nothing until a caller sets
    ''' it.
    ''' </summary>
    Friend Property TimeOut() As String Implements IOPOSHandler.TimeOut

    Friend Property DeviceName() As String Implements IOPOSHandler.DeviceName

#End Region

End Class

Friend Class Result
    Private _ResultHash As Collections.Hashtable
    Private _Result As Boolean
    Private _ResultText As String
    ''' <summary>
    ''' UNINIT (-1) marks a status that was never set to a real outcome; the one-argument
    ''' constructor passes it explicitly, so it is not only a field default.
    ''' </summary>
    Private _ResultStatus As RStatus = RStatus.UNINIT

#Region " Contants "
    Friend Enum RStatus
        UNINIT = -1
        OK = 0
        TIMEOUT = 1
        RECIEVED_NAK = 2
        RECIEVED_EOT = 3
        BAD_LRC = 4
        VSP_DISABLED = 5
        TRANSACTION_CANCELED = 6
        ''' <summary>
        ''' GENERAL_ERROR sits at 100, apart from the specific codes 0 to 6.
        ''' </summary>
        GENERAL_ERROR = 100
    End Enum
#End Region

#Region " Properties "
    Friend Property ReturnValues() As Collections.Hashtable
        Get
            Return _ResultHash
        End Get
        Set(ByVal Value As Collections.Hashtable)
            _ResultHash = Value
        End Set
    End Property

    Friend Property Result() As Boolean
        Get
            Return _Result
        End Get
        Set(ByVal Value As Boolean)
            _Result = Value
        End Set
    End Property

    Friend Property ResultText() As String
        Get
            Return _ResultText
        End Get
        Set(ByVal Value As String)
            _ResultText = Value
        End Set
    End Property

    Friend Property ResultStatus() As RStatus
        Get
            Return _ResultStatus
        End Get
        Set(ByVal Value As RStatus)
            _ResultStatus = Value
        End Set
    End Property
#End Region

#Region " constructors "
    Sub New(ByVal defaultResult As Boolean)
        Me.New(defaultResult, RStatus.UNINIT, Nothing)
    End Sub

    Sub New(ByVal defaultResult As Boolean, ByVal resultStatus As RStatus)
        Me.New(defaultResult, resultStatus, Nothing)
    End Sub

    Sub New(ByVal defaultResult As Boolean, ByVal resultStatus As RStatus, ByVal resulttext As String)
        _Result = defaultResult
        _ResultStatus = resultStatus
        ' Null or empty text is skipped, which leaves _ResultText as Nothing, so callers get
        ' Nothing rather than an empty string.
        If Not String.IsNullOrEmpty(resulttext) Then
            _ResultText = resulttext
        End If
    End Sub

#End Region

End Class
End Namespace
