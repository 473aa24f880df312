' Looks up a card's type by sending its account number to a remote service and mapping the reply
' to a category. GetCardType drives the flow: BuildBinMessage writes a LOOKUP request from Card,
' the shared Communications object sends it using the connection properties, and ParseBinMessage
' extracts the CARD_TYPE value from the reply. Card must be set before GetCardType is called, and
' GetCardType clears it again before returning.
Imports System.IO
Imports System.Xml
Imports System.Text

Namespace SIM
Class BinManager

    Private m_Port As String = String.Empty
    Private m_IPAddress As String = String.Empty
    Private m_SSL As Boolean = False
    Private m_Card As String = String.Empty
    Private m_SSLCertificate As String = String.Empty
    ''' <summary>
    ''' One Communications instance is reused for every lookup; GetCardType copies the connection
    ''' settings into it on each call, so changing them between calls takes effect on the next
    ''' lookup.
    ''' </summary>
    Private Comm As New Communications

    Property Port() As String
        Get
            Return m_Port
        End Get
        Set(ByVal Value As String)
            m_Port = Value
        End Set
    End Property

    Property SSL() As Boolean
        Get
            Return m_SSL
        End Get
        Set(ByVal Value As Boolean)
            m_SSL = Value
        End Set
    End Property

    Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal Value As String)
            m_IPAddress = Value
        End Set
    End Property

    Property Card() As String
        Get
            Return m_Card
        End Get
        Set(ByVal Value As String)
            m_Card = Value
        End Set
    End Property

    Property SSLCertificate() As String
        Get
            Return m_SSLCertificate
        End Get
        Set(ByVal Value As String)
            m_SSLCertificate = Value
        End Set
    End Property


    Function GetCardType() As String
        ' ==========================================================================
        ' Name:          GetCardType
        ' ==========================================================================

        Dim Request As String
        Dim Response As String
        Dim CardType As String = String.Empty

        objLog.LogText("BIN.GetCardType", LogLevelFlag.VerboseFlag, 2, "Enter")

        'build the request string
        Request = BuildBinMessage()

        If String.IsNullOrEmpty(Request) Then
            objLog.LogText("BIN", LogLevelFlag.ErrorFlag, 0, "Error building Bin Manager request")
        End If

        ' Settings are pushed to Comm here rather than in the property setters, so the values
        ' current at call time are used.
        Comm.IPAddress = Me.IPAddress
        Comm.Port = Me.Port
        Comm.SSL = Me.SSL
        Comm.Timeout = "15"
        Comm.SSLCertificate = Me.SSLCertificate
        Comm.UseTIMPassthrough = True

        objLog.LogText("BIN", LogLevelFlag.AllFlag, 1, "Connecting to Bin Manager")

        'send request and get reply, remove end of transmission periods
        Response = Comm.Send(Request)

        'parse reply here to ensure different responses for different tags etc
        CardType = ParseBinMessage(Response.Replace(".", String.Empty))

        objLog.LogText("BIN", LogLevelFlag.AllFlag, 1, "Card type retrieved: " & CardType)

        'calling method expects not found, debit, credit, other, suspect fraud.
        Select Case CardType
            Case "M", "V", "DB", "O" 'Credit, debit, other cards no bins stored.
                ' Card is cleared and passthrough turned off in both branches, so the account
                ' number is not retained after the lookup.
                Me.Card = String.Empty
                Comm.UseTIMPassthrough = False
                Return "DEBIT"
            Case Else
                Me.Card = String.Empty
                Comm.UseTIMPassthrough = False
                Return "OTHER"
        End Select

    End Function

    ''' <summary>
    ''' Produces text like
    ''' &lt;REQUEST&gt;&lt;COMMAND&gt;LOOKUP&lt;/COMMAND&gt;&lt;ACCT_NUM&gt;card&lt;/ACCT_NUM&gt;&lt;/REQUEST&gt;
    ''' followed by CRLF, a period and CRLF; on a writer exception it sets the global error fields
    ''' and returns "0" instead.
    ''' </summary>
    Function BuildBinMessage() As String
       
        objLog.LogText("BIN.BuildBinMessage", LogLevelFlag.VerboseFlag, 2, "Enter")

        Dim msgProtocol As New MemoryStream
        Dim xmlWriter As New XmlTextWriter(msgProtocol, Encoding.UTF8)
        Dim eleCount As Integer
        Dim Message As String


        'Start the RiTA/IPC message
        eleCount = 0

        Try
            With xmlWriter
                .WriteStartElement("REQUEST")
                .WriteElementString("COMMAND", "LOOKUP")
                .WriteElementString("ACCT_NUM", Me.Card)
                .WriteEndElement()
                ' Flush is required because the writer buffers output; without it the stream may
                ' still be empty when read below.
                .Flush()
            End With
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = "RiTA/IPCharge/PAYware Build Message Failure"
            objLog.LogText("RIPC.BuildXML", LogLevelFlag.ErrorFlag, 0, "Exception: " & ex.Message)
            Return "0"
        End Try

        ' Rewinding to the start lets the StreamReader read what the writer just produced rather
        ' than hitting end of stream.
        msgProtocol.Position = 0
        Dim srOutput As New StreamReader(msgProtocol)
        ' End the RiTA/IPC message with a newline and a period.  
        Message = srOutput.ReadToEnd() & vbCrLf & "." & vbCrLf
        msgProtocol.Close()

        objLog.LogText("BIN.BuildBinMessage", LogLevelFlag.VerboseFlag, 2, "Exit")

        Return Message

    End Function

    Function ParseBinMessage(ByVal XMLStream As String) As String

        'Purpose: Parses through the XMLString and finds the CARD_TYPE tag and
        '       returns its value.

        Dim NodeName As String
        Dim strCardType As String

        objLog.LogText("BIN.ParseBinMessage", LogLevelFlag.VerboseFlag, 2, "Enter")

        ' Parsing failures are caught and reported as an empty string, which GetCardType treats as
        ' "OTHER".
        Dim srXML As New StringReader(XMLStream)
        Dim xmlReader As New XmlTextReader(srXML)
        Dim trMessage As TextReader = TextReader.Synchronized(srXML)
        strCardType = String.Empty

        Try
            With xmlReader
                ' Clearing the resolver stops the reader from fetching external DTDs or entities
                ' referenced by the reply.
                .XmlResolver = Nothing
                ' Skipping whitespace ensures the Read after a CARD_TYPE start tag lands on its
                ' text node rather than on formatting whitespace.
                .WhitespaceHandling = WhitespaceHandling.None
                While .Read
                    NodeName = .LocalName
                    If .NodeType = XmlNodeType.Element Then
                        Select Case NodeName
                            Case "CARD_TYPE"
                                ' Advancing one node moves from the start tag to its content; for
                                ' an empty CARD_TYPE element this lands on the end tag, whose
                                ' Value is empty. If the tag repeats, the last value read wins.
                                .Read()
                                strCardType = .Value
                        End Select
                        If .NodeType = XmlNodeType.EndElement Then
                            Select Case NodeName
                                Case "RESPONSE"
                                    Exit While
                            End Select
                        End If
                    End If
                End While
            End With
        Catch ex As Exception
            g_ErrorCode = 20
            g_ErrorDesc = ex.Message
            objLog.LogText("BIN.ParseBinMessage", LogLevelFlag.ErrorFlag, 0, "Exception: " & ex.Message)
            strCardType = String.Empty
        End Try

        objLog.LogText("BIN.ParseBinMessage", LogLevelFlag.VerboseFlag, 2, "RiTA/IPC XML Response Parsed")
        objLog.LogText("BIN.ParseBinMessage", LogLevelFlag.VerboseFlag, 2, "Exit")

        Return strCardType

    End Function


End Class
End Namespace
