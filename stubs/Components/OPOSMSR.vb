' Stand-in for the OPOS MSR control (the OPOS common control object for a magnetic-stripe reader),
' which can't be had here; CreateObject("OPOS.MSR") finds it by its ProgId. Methods return and
' ResultCode holds the OPOS result codes (0 success, 101 closed, 103 not claimed, 106 illegal, 109 no
' such device). Once claimed, enabled and with DataEventEnabled, it waits for a swipe: the text of
' environment variable SIM_OPOS_SWIPE, as the stripe holds it, e.g.
' "%B4111111111111111^DOE/JOHN^2512101?;4111111111111111=2512101?". Unset or empty: no card is swiped.
' A readable swipe (no sooner than 300 ms after enabling) sets the data properties, clears
' DataEventEnabled and raises DataEvent; text with no ';' or '%' ... '?' track raises ErrorEvent.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace OPOS
    <ProgId("OPOS.MSR")>
    Public Class MSR
        Private m_Open, m_Claimed, m_Enabled, m_DataEventEnabled As Boolean
        Private m_Watch As Integer

        Public Event DataEvent(ByVal Status As Integer)
        Public Event ErrorEvent(ByVal ResultCode As Integer, ByVal ResultCodeExtended As Integer, ByVal ErrorLocus As Integer, ByRef ErrorResponse As Integer)

        Public ReadOnly Property ResultCode As Integer
        Public ReadOnly Property Track1Data As String = ""
        Public ReadOnly Property Track2Data As String = ""
        Public ReadOnly Property AccountNumber As String = ""
        ''' <summary>YYMM, as OPOS gives it.</summary>
        Public ReadOnly Property ExpirationDate As String = ""

        Public Function Open(ByVal DeviceName As String) As Integer
            If m_Open Then Return Done(106)
            If String.IsNullOrEmpty(DeviceName) Then Return Done(109)
            m_Open = True
            Return Done(0)
        End Function

        Public Function ClaimDevice(ByVal Timeout As Integer) As Integer
            If Not m_Open Then Return Done(101)
            m_Claimed = True
            Return Done(0)
        End Function

        Public Function ReleaseDevice() As Integer
            If Not m_Claimed Then Return Done(103)
            m_Claimed = False
            m_Enabled = False
            Return Done(0)
        End Function

        Public Function Close() As Integer
            If Not m_Open Then Return Done(101)
            If m_Claimed Then ReleaseDevice()
            m_Open = False
            Return Done(0)
        End Function

        Public Property DeviceEnabled As Boolean
            Get
                Return m_Enabled
            End Get
            Set(ByVal value As Boolean)
                If Not m_Claimed Then
                    Done(103)
                Else
                    m_Enabled = value
                    Done(0)
                    Watch()
                End If
            End Set
        End Property

        Public Property DataEventEnabled As Boolean
            Get
                Return m_DataEventEnabled
            End Get
            Set(ByVal value As Boolean)
                m_DataEventEnabled = value
                Done(0)
                Watch()
            End Set
        End Property

        Private Function Done(ByVal code As Integer) As Integer
            _ResultCode = code
            Return code
        End Function

        ''' <summary>While enabled for data, polls for the swipe on its own thread.</summary>
        Private Sub Watch()
            Dim watchNo As Integer = Interlocked.Increment(m_Watch)
            If Not (m_Enabled AndAlso m_DataEventEnabled) Then Return
            Dim worker As New Thread(Sub()
                                         Thread.Sleep(300)
                                         Do While watchNo = m_Watch AndAlso m_Enabled AndAlso m_DataEventEnabled
                                             Dim swipe As String = Environment.GetEnvironmentVariable("SIM_OPOS_SWIPE")
                                             If Not String.IsNullOrEmpty(swipe) Then
                                                 Swiped(swipe)
                                                 Return
                                             End If
                                             Thread.Sleep(100)
                                         Loop
                                     End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Swiped(ByVal swipe As String)
            m_DataEventEnabled = False
            Dim t1 As Match = Regex.Match(swipe, "%([^?]*)\?")
            Dim t2 As Match = Regex.Match(swipe, ";([^?]*)\?")
            If Not (t1.Success OrElse t2.Success) Then
                Dim response As Integer = 12
                RaiseEvent ErrorEvent(114, 201, 2, response)
                Return
            End If
            _Track1Data = t1.Groups(1).Value
            _Track2Data = t2.Groups(1).Value
            Dim parts As Match = Regex.Match(_Track2Data, "^(\d+)=(\d{4})")
            If Not parts.Success Then parts = Regex.Match(_Track1Data, "^B(\d+)\^[^^]*\^(\d{4})")
            _AccountNumber = parts.Groups(1).Value
            _ExpirationDate = parts.Groups(2).Value
            RaiseEvent DataEvent(_Track1Data.Length + (_Track2Data.Length << 8))
        End Sub
    End Class
End Namespace
