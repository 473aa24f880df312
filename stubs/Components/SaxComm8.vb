' Stand-in for the SaxComm8 serial/TAPI modem ActiveX control, which can't be had here. Its one TAPI
' line (TapiLine) "dials" the PhoneNumber, written host:port, by opening a TCP connection there when
' PortOpen is set True; Input and Output then read and write that connection one byte per character
' (latin-1, so chars 0-255 pass unchanged). As on a Hayes modem, "+++" in Output enters command mode
' and a following "ATH" hangs up. The other settings (and the licence SerialNumber) are only stored.
Imports System.Net.Sockets
Imports System.Text

Namespace SaxComm8
    Public Enum PortType
        ptSerial = 1
        ptTapi = 2
    End Enum

    Public Class SaxComm
        Public Const TapiLine As String = "SIM TAPI Modem"
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private m_Client As TcpClient
        Private m_CommandMode As Boolean

        Public Property SerialNumber As String
        Public Property PhoneNumber As String
        Public Property CommPort As String
        Public Property RThreshold As Integer
        Public Property CTSTimeOut As Integer
        Public Property DSRTimeOut As Integer
        Public Property OutBufferSize As Integer
        Public Property AutoReceive As Boolean
        ''' <summary>0 reads everything waiting, otherwise at most this many characters per read.</summary>
        Public Property InputLen As Integer
        Public Property Handshaking As Integer
        Public Property DialStatusDialog As Integer
        Public Property CaptureMode As Integer

        ''' <summary>The machine's serial ports, then the TAPI line.</summary>
        Public ReadOnly Property CommPorts As String()
            Get
                Dim ports As New Collections.Generic.List(Of String)(IO.Ports.SerialPort.GetPortNames())
                ports.Add(TapiLine)
                Return ports.ToArray()
            End Get
        End Property

        Public Function GetPortType(ByVal port As Object) As PortType
            If String.Equals(CStr(port), TapiLine, StringComparison.OrdinalIgnoreCase) Then Return PortType.ptTapi
            Return PortType.ptSerial
        End Function

        Public Property PortOpen As Boolean
            Get
                Return m_Client IsNot Nothing AndAlso m_Client.Connected
            End Get
            Set(ByVal value As Boolean)
                If m_Client IsNot Nothing Then m_Client.Close()
                m_Client = Nothing
                m_CommandMode = False
                If Not value Then Return
                If Not String.IsNullOrEmpty(CommPort) AndAlso GetPortType(CommPort) <> PortType.ptTapi Then
                    Throw New InvalidOperationException("Port " & CommPort & " is not available")
                End If
                Dim number As String = If(PhoneNumber, "").Trim()
                Dim colon As Integer = number.LastIndexOf(":"c)
                If colon < 1 Then Throw New InvalidOperationException("No carrier: bad phone number " & number)
                Dim client As New TcpClient()
                client.Connect(number.Substring(0, colon), Integer.Parse(number.Substring(colon + 1)))
                m_Client = client
            End Set
        End Property

        ''' <summary>The characters received and not yet read; "" when none.</summary>
        Public ReadOnly Property Input As String
            Get
                If Not PortOpen Then Return ""
                Dim count As Integer = m_Client.Available
                If InputLen > 0 Then count = Math.Min(count, InputLen)
                If count = 0 Then Return ""
                Dim data(count - 1) As Byte
                count = m_Client.GetStream().Read(data, 0, count)
                Return Latin1.GetString(data, 0, count)
            End Get
        End Property

        Public WriteOnly Property Output As String
            Set(ByVal value As String)
                If Not PortOpen Then Throw New InvalidOperationException("Port is not open")
                If value.Contains("+++") Then
                    m_CommandMode = True
                ElseIf m_CommandMode Then
                    If value.ToUpper().StartsWith("ATH") Then PortOpen = False
                Else
                    Dim data As Byte() = Latin1.GetBytes(value)
                    m_Client.GetStream().Write(data, 0, data.Length)
                End If
            End Set
        End Property
    End Class
End Namespace
