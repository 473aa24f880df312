' Reads magnetic card swipes from a USB HID reader and splits the track text into cardholder name,
' account, track-2 text and expiry. RequestCardSwipe picks a device from the parallel lists filled
' by GetDeviceList, connects, attaches DataIncoming to the Shared usbBuffer and starts a one-shot
' reader thread. That thread reads one report, turns zero bytes into DEL and adds the ASCII text
' to usbBuffer. Adding to usbBuffer raises Changed, so DataIncoming trims the text to the part
' between sentinels and stores it in trackdata. RequestCardSwipe polls trackdata until it fills,
' the timeout passes or Shutdown cancels. It then runs ParseData and reports through CardSwipe or
' USBError, setting g_ErrorCode and g_ErrorDesc on failure.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Hid
Imports Hid.Win32
Imports SIM.BELTERIX.Utils


Namespace SIM
''' <summary>
''' Card-swipe front end over USBInterface: callers set USBDeviceListIndex, call RequestCardSwipe
''' and read GetCard, GetTrackData, GetExpDate and GetMember after CardSwipe fires.
''' </summary>
<ComVisible(True)> _
    Friend Class USB_HID
    Inherits USB_HID_Driver.USBInterface
    ''' <summary>
    ''' Parsed fields filled by ParseData; m_Card also acts as the guard that keeps only the first
    ''' track-2 segment of a swipe.
    ''' </summary>
    Private m_Card As String
    Private m_Track As String
    Private m_Member As String
    Private m_Expdate As String
    Public Event USBError()
    Public Event CardSwipe()
    ''' <summary>
    ''' -1 means no device chosen, and RequestCardSwipe then raises USBError with code 20 without
    ''' touching hardware; any other value must be a valid index into the lists GetDeviceList fills.
    ''' </summary>
    Private m_USBDevlceListIndex As Integer = -1
    ''' <summary>
    ''' Set by Shutdown and polled every 100 ms by the wait loop in RequestCardSwipe; Clear resets
    ''' it, so a cancel made before a request starts is lost.
    ''' </summary>
    Public b_cancelled As Boolean
    ''' <summary>
    ''' Cancels a pending request from another thread: the flag ends the wait loop, the abort stops
    ''' a reader still blocked in the device read, and detaching DataIncoming keeps a late report
    ''' from writing trackdata. dataReadingThread keeps its reference, which StartRead's branches
    ''' then see.
    ''' </summary>
    Public Sub Shutdown()
        b_cancelled = True
        objLog.LogText("USBInterface.Shutdown", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Aborting read thread...")
        If (Not (dataReadingThread) Is Nothing) AndAlso (dataReadingThread.IsAlive = True) Then
            dataReadingThread.Abort()
        End If
        DisableUSBBufferEvent(AddressOf DataIncoming)
    End Sub

    ''' <summary>
    ''' Blocks the caller until a swipe arrives, the timeout in seconds runs out or Shutdown sets
    ''' b_cancelled, and ends by raising CardSwipe or USBError, except after a cancel, which returns
    ''' with no event.
    ''' </summary>
    Public Sub RequestCardSwipe(ByVal timeout As Integer)
        objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter")
        Try
            If m_USBDevlceListIndex >= 0 Then

                ' Clear must come first: it empties m_Card, without which ParseData skips track 2,
                ' and resets trackdata and b_cancelled left from an earlier request.
                Clear()
                ' The ID lists are filled only by GetDeviceList, so they are loaded here when the
                ' caller never listed devices.
                If m_DeviceList Is Nothing Then GetDeviceList()
                objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "USB DEVICE: " & m_DeviceList(m_USBDevlceListIndex).ToString)
                ' VID, PID and report length are kept as text; Connect parses the first two with
                ' UInt16.Parse and readDataThread sizes its buffer from the third.
                usbVID = m_VendorIDList.Item(m_USBDevlceListIndex).ToString
                usbPID = m_ProductIDList.Item(m_USBDevlceListIndex).ToString
                usbInputLength = m_InputLength.Item(m_USBDevlceListIndex).ToString

                ' Connect reuses a device found by an earlier call, so once one device is held a
                ' changed index does not select another.
                If Connect() = True Then
                    ' DataIncoming must be attached before the reader starts, because the reader's
                    ' Add raises Changed only once per report.
                    EnableUSBBufferEvent(AddressOf DataIncoming)
                    StartRead()
                    Dim start As Date = Now
                    ' The deadline is one second short of timeout: with timeout 10 the loop gives
                    ' up 9 seconds after start, polling every 100 ms; with timeout 1 or less the
                    ' condition already holds and no wait happens.
                    Do Until Now >= start.AddSeconds(timeout - 1)
                        If Not String.IsNullOrEmpty(trackdata) Then
                            Exit Do
                        ElseIf b_cancelled = True Then
                            StopRead()
                            Return
                        Else
                            Thread.Sleep(100)
                        End If
                    Loop

                    ' VB's = treats Nothing and empty alike, so this branch covers every case
                    ' where no report arrived in time; the later branches see only text written by
                    ' DataIncoming.
                    If trackdata = String.Empty Then
                        g_ErrorCode = 36
                        g_ErrorDesc = "Timeout waiting for swipe"
                        objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Timeout waiting for swipe. Raising USBError")
                        objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
                        StopRead()
                        RaiseEvent USBError()
                        Return
                    ElseIf String.IsNullOrEmpty(trackdata) OrElse trackdata.Equals("BAD_READ") Then
                        objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Bad card read. Raising USBError")
                        g_ErrorCode = 20
                        g_ErrorDesc = "Card read error"
                        trackdata = String.Empty
                        StopRead()
                        RaiseEvent USBError()
                        Return
                    Else
                        ' ParseData returns False only when it throws; a report with no
                        ' recognizable track still counts as a swipe, with empty fields.
                        If ParseData(trackdata) Then
                            trackdata = String.Empty
                            objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_MININT, Log.TraceLevel.TraceWarnings, "Card swipe received from USB Device. Raising CardSwipe")
                            StopRead()
                            RaiseEvent CardSwipe()
                            Return
                        Else
                            objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_MININT, Log.TraceLevel.TraceWarnings, "ParseData() returned false. Raising USBError")
                            trackdata = String.Empty
                            StopRead()
                            RaiseEvent USBError()
                            Return
                        End If
                    End If
                Else
                    g_ErrorCode = 36
                    g_ErrorDesc = "Could not connect to USB Device: "
                    objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, g_ErrorDesc)
                    objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
                    RaiseEvent USBError()
                    Return
                End If
            Else
                g_ErrorCode = 20
                g_ErrorDesc = "No USB device was configured.  Please configure USB device "
                objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, g_ErrorDesc)
                objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
                RaiseEvent USBError()
            End If
        Catch ex As Exception
            ' Handlers of CardSwipe and USBError run inside this Try, so an exception they throw
            ' also lands here and raises USBError with code 36.
            g_ErrorCode = 36
            g_ErrorDesc = ex.Message
            objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, g_ErrorDesc)
            objLog.LogText("USB_HID.RequestCardSwipe", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
            RaiseEvent USBError()
        Finally
            ' usbBuffer is Shared: a handler left attached would take the next reader's swipe.
            DisableUSBBufferEvent(AddressOf DataIncoming)
        End Try
    End Sub

    ''' <summary>
    ''' Shared between threads: DataIncoming writes it on the reader thread and RequestCardSwipe
    ''' polls it on the caller's; it holds either trimmed track text or BAD_READ.
    ''' </summary>
    Private trackdata As String = String.Empty
    ''' <summary>
    ''' Runs on the reader thread while that thread holds the lock on usbBuffer, because
    ''' ListWithEvent.Add raises Changed synchronously; the nested SyncLock re-enters the same
    ''' monitor. Only the first non-empty entry is used and the buffer is then emptied, which does
    ''' not raise Changed again.
    ''' </summary>
    Public Sub DataIncoming(ByVal sender As Object, ByVal e As EventArgs)

        objLog.LogText("USB_HID.DataIncoming", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter [" & dataReadingThread.ManagedThreadId & "]")
        If usbBuffer.Count > 0 Then
            Dim row As Integer, data As String = Nothing
            row = 0
            While (String.IsNullOrEmpty(usbBuffer(row)))
                SyncLock usbBuffer.SyncRoot
                    usbBuffer.RemoveAt(0)
                End SyncLock
            End While

            data = usbBuffer(0)
            usbBuffer.Clear()
            Dim ParsedString As String = data
            ' The three replacements keep the span from the first ; or % through the last ?, then
            ' strip CR, LF and DEL; for example DEL %B1^DOE/J^? CR ;1234=2512? DEL DEL becomes
            ' %B1^DOE/J^?;1234=2512?.
            ParsedString = Regex.Replace(ParsedString, "^[^;%]*", "")
            ParsedString = Regex.Replace(ParsedString, "[^?]*$", "")
            ParsedString = Regex.Replace(ParsedString, "[\r\n\u007F]*", "")
            ' Input with no ; or % loses everything to the first replacement, and input with no ?
            ' loses everything to the second, so either case ends as BAD_READ.
            If String.IsNullOrEmpty(ParsedString) Then
                ParsedString = "BAD_READ"
                objLog.LogText("USB_HID.DataIncoming", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Bad track read...")
            End If
            trackdata = ParsedString
        End If

        objLog.LogText("USB_HID.DataIncoming", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit [" & dataReadingThread.ManagedThreadId & "]")

    End Sub

    ''' <summary>
    ''' Splits msg into segments that run from a sentinel to a ?, takes the cardholder from track 1
    ''' and the account, track text and expiry from the first track-2 segment. It returns True
    ''' whenever no exception occurs, whether or not any field was found. Example:
    ''' %B1234^DOE/J^2512?;1234=2512101? gives m_Member DOE/J, m_Track 1234=2512101, m_Card 1234 and
    ''' m_Expdate 1225.
    ''' </summary>
    Public Function ParseData(ByVal msg As String) As Boolean
        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter")

        Dim result As Boolean = False

        'Declare member patterns
        Dim memPattern As String = "[\^](?<member>[^\^]+)[\^]"
        ' Each match runs from a ; or % to the next ?; a segment holding both sentinels is treated
        ' as track 1 because % is tested first.
        Dim trackPattern As String = "(?<track>[;%][^?]+[?])"
        ' The account runs from ; to the first =, and the four digits after = are read as year
        ' then month, so =2512 gives year 25 and month 12; the = part is optional.
        Dim trackTwoPattern As String = ";(?<track>(?<account>[^=;]+)(?:=(?<year>[0-9]{2})(?<month>[0-9]{2})[^?]*)*)\?"

        Try
            ' Regex.Matches throws on a Nothing msg, which the Catch turns into False with code
            ' 20.
            Dim mcRegEx As MatchCollection = Regex.Matches(msg, trackPattern)

            ' Only lengths and presence flags are logged, never the track text itself.
            If msg IsNot Nothing Then
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "msg.Length: " & msg.Length.ToString)
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track I sentinel: " & msg.Contains("%").ToString)
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II sentinel: " & msg.Contains(";").ToString)
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II delimiter: " & msg.Contains("=").ToString)
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "End sentinel: " & msg.Contains("?").ToString)
            Else
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "msg is null.")
            End If

            If mcRegEx IsNot Nothing Then
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "MatchCollection.count: " & mcRegEx.Count.ToString)
            Else
                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "MatchCollection is null.")
            End If

            For Each rMatch As Match In mcRegEx
                If Not String.IsNullOrEmpty(rMatch.Groups("track").Value) Then
                    If rMatch.Groups("track").Value.Contains("%") Then
                        Dim trackOneData As String = rMatch.Groups("track").Value
                        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track I detected...")
                        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track I.length: " & trackOneData.Length.ToString)

                        ' Each track-1 segment overwrites m_Member with the text between its first
                        ' two carets; a segment without two carets leaves it unchanged.
                        If Regex.IsMatch(trackOneData, memPattern) = True Then
                            m_Member = Regex.Match(trackOneData, memPattern).Groups("member").Value
                            objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Cardholder.length: " & m_Member.Length.ToString)
                        End If
                    ElseIf rMatch.Groups("track").Value.Contains(";") Then
                        Dim trackTwoData As String = rMatch.Groups("track").Value
                        Dim trackTwoMatch As Match = Regex.Match(trackTwoData, trackTwoPattern)
                        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II detected...")
                        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II.length: " & trackTwoData.Length.ToString)

                        If Not trackTwoMatch Is Nothing Then
                            objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II match group count: " & trackTwoMatch.Groups.Count.ToString)
                        Else
                            objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II match is null.")
                        End If

                        ' When trackTwoPattern does not match, the named groups have empty values,
                        ' so m_Track and m_Card are set to empty and a later track-2 segment can
                        ' still fill them.
                        If ((Not trackTwoMatch Is Nothing) AndAlso (trackTwoMatch.Groups.Count > 0)) Then
                            ' After Clear only the first track-2 segment that yields an account is
                            ' used; once m_Card holds a value, later segments are skipped.
                            If String.IsNullOrEmpty(m_Card) Then
                                m_Track = IIf(trackTwoMatch.Groups("track") Is Nothing, "", trackTwoMatch.Groups("track").Value)
                                m_Card = IIf(trackTwoMatch.Groups("account") Is Nothing, "", trackTwoMatch.Groups("account").Value)

                                ' For accounts with this prefix the account number is rebuilt from
                                ' the whole track-2 text by StringUtils.BuildValuelinkAcctNum
                                ' instead of taken from the account group.
                                If m_Card.StartsWith("601056") Then
                                    m_Card = StringUtils.BuildValuelinkAcctNum(m_Track)
                                End If

                                Dim month As String = IIf(trackTwoMatch.Groups("month") Is Nothing, "", trackTwoMatch.Groups("month").Value)
                                Dim year As String = IIf(trackTwoMatch.Groups("year") Is Nothing, "", trackTwoMatch.Groups("year").Value)

                                ' The pattern captures year and month together, so both are
                                ' present or both are empty; m_Expdate puts the month first, so
                                ' year 25 and month 12 give 1225, and it stays empty when there is
                                ' no = part.
                                If Not (String.IsNullOrEmpty(month) And String.IsNullOrEmpty(year)) Then
                                    m_Expdate = month & year
                                End If

                                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Track II: " & (IIf(String.IsNullOrEmpty(m_Track), "Not Found", "Found")))
                                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Account: " & (IIf(String.IsNullOrEmpty(m_Card), "Not Found", "Found")))
                                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Month: " & (IIf(String.IsNullOrEmpty(month), "Not Found", "Found")))
                                objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Year: " & (IIf(String.IsNullOrEmpty(year), "Not Found", "Found")))

                            End If
                        End If

                    End If
                End If
            Next

            result = True
        Catch ex As Exception

            objLog.LogText("USB_HID.ParseData", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, ex.Message)
            g_ErrorCode = 20
            g_ErrorDesc = "Card read error"
            result = False
        End Try

        objLog.LogText("USB_HID.ParseData", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
        Return result
    End Function

    ''' <summary>
    ''' Resets the parsed fields, trackdata and the cancel flag; RequestCardSwipe calls it on entry.
    ''' </summary>
    Public Sub Clear()
        m_Card = String.Empty
        m_Track = String.Empty
        m_Member = String.Empty
        m_Expdate = String.Empty
        trackdata = String.Empty
        b_cancelled = False
    End Sub

    ''' <summary>
    ''' These getters return the fields as ParseData left them, so they keep the previous swipe's
    ''' values until Clear runs.
    ''' </summary>
    Public Overloads ReadOnly Property GetMember() As String
        Get
            Return m_Member
        End Get
    End Property

    Public Overloads ReadOnly Property GetTrackData() As String
        Get
            Return m_Track
        End Get
    End Property

    Public Overloads ReadOnly Property GetExpDate() As String
        Get
            Return m_Expdate
        End Get
    End Property

    Public Overloads ReadOnly Property GetCard() As String
        Get
            Return m_Card
        End Get
    End Property

    Public Property USBDeviceListIndex() As Integer
        Get
            Return m_USBDevlceListIndex
        End Get
        Set(ByVal value As Integer)
            m_USBDevlceListIndex = value
        End Set
    End Property

End Class
End Namespace

Namespace SIM.USB_HID_Driver
''' <summary>
''' Device side: GetDeviceList enumerates HID devices into parallel lists, Connect opens one by the
''' VID and PID strings a subclass sets, and StartRead runs a one-shot thread that pushes a single
''' report into the Shared usbBuffer.
''' </summary>
Friend Class USBInterface
    Public HidHandle As Integer = -1
    ''' <summary>
    ''' Device names from the last GetDeviceList that completed; Nothing until then.
    ''' </summary>
    Protected m_DeviceList As Array
    Protected m_ProductIDList As New ArrayList()
    Protected m_VendorIDList As New ArrayList()
    Protected m_InputLength As New ArrayList()
    ''' <summary>
    ''' Shared across all instances, so reports and attached handlers are common to every reader in
    ''' the process.
    ''' </summary>
    Public Shared usbBuffer As New List.ListWithEvent()
    Protected usbVID As String = String.Empty
    Protected usbPID As String = String.Empty
    Protected usbInputLength As String = String.Empty
    ''' <summary>
    ''' Becomes True once usbdevice is set and is not reset afterwards.
    ''' </summary>
    Private isConnected As Boolean = False
    Protected dataReadingThread As Thread

    Private b_BufferHasHandler As Boolean = False
    ''' <summary>
    ''' Cached by the first Connect that finds a device and reused by later calls and by
    ''' readDataThread.
    ''' </summary>
    Private usbdevice As Win32Device = Nothing


    ''' <summary>
    ''' Enumerates HID devices matching usbVID and usbPID only while no device is cached. Exit For
    ''' leaves only the inner loop, so with several matching sets the first unallocated device of
    ''' the last such set is kept. Parse errors, such as an empty usbVID, are caught and logged, and
    ''' the previous isConnected is returned.
    ''' </summary>
    Protected Function Connect() As Boolean

        objLog.LogText("USBInterface:Connect", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter")

        Try

            If usbdevice Is Nothing Then
                ' Get all attached HID devices
                Dim devices As Global.Hid.IDevice() = DeviceFactory.Enumerate(UInt16.Parse(usbVID), UInt16.Parse(usbPID))
                If devices.Length < 1 Then
                    objLog.LogText("USBInterface:Connect", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "No devices found.")
                Else
                    Dim winDevice As Win32Device = Nothing
                    For Each dev As Global.Hid.IDevice In devices
                        For Each winDevice In (CType(dev, Win32DeviceSet)).UnallocatedDevices
                            objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Found: " & winDevice.Name & ":" & CStr(CUInt(winDevice.VendorID)) & ":" & CStr(CUInt(winDevice.ProductID)))
                            usbdevice = winDevice
                            Exit For
                        Next winDevice
                    Next dev
                End If
            End If
            If Not (usbdevice Is Nothing) Then
                isConnected = True
            End If
        Catch ex As Exception
            objLog.LogText("USBInterface:Connect", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, "Error: " & ex.Message)
        Finally
            objLog.LogText("USBInterface:Connect", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
        End Try

        Return isConnected

    End Function

    Public Sub Disconnect()
        If isConnected = True Then
        End If
    End Sub


    ''' <summary>
    ''' Lists the name of every attached HID device and records VID, PID and report length at the
    ''' same index, disposing each device set once read. On an exception the lists may be partly
    ''' filled while m_DeviceList keeps its previous value, which is what is returned.
    ''' </summary>
    Public Function GetDeviceList() As Array
        objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter")
        Dim deviceList As New ArrayList()

        Try
            ' Get all attached HID devices
            Dim devices As Global.Hid.IDevice() = DeviceFactory.Enumerate()
            m_VendorIDList.Clear()
            m_ProductIDList.Clear()
            m_InputLength.Clear()
            If devices.Length < 1 Then
                objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "No devices found.")
            Else
                Dim winDevice As Win32Device = Nothing
                For Each dev As Global.Hid.IDevice In devices
                    For Each winDevice In (CType(dev, Win32DeviceSet)).UnallocatedDevices
                        objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Found: " & winDevice.Name & ":" & CStr(CUInt(winDevice.VendorID)) & ":" & CStr(CUInt(winDevice.ProductID)))
                        ' The three ID lists stay parallel to deviceList by index. Each call
                        ' empties them first.
                        deviceList.Add(winDevice.Name)
                        m_VendorIDList.Add(winDevice.VendorID)
                        m_ProductIDList.Add(winDevice.ProductID)
                        m_InputLength.Add(winDevice.InputLength)
                    Next winDevice
                    CType(dev, IDisposable).Dispose()
                Next dev
            End If
            m_DeviceList = deviceList.ToArray()
        Catch ex As Exception
            objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, "Error: " & ex.Message)
        Finally
            objLog.LogText("USBInterface:GetDeviceList", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
        End Try

        Return m_DeviceList
    End Function

    Public Function Write(ByVal bytes() As Byte) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Acts as a toggle on dataReadingThread. With none held it starts a background reader; with
    ''' one in the Unstarted state it aborts and joins it and starts a replacement. With one in any
    ''' other state, finished included, it aborts it, waits up to 200 ms and drops the reference
    ''' without starting another. So after a swipe StopRead clears the field and the next
    ''' RequestCardSwipe starts a fresh reader.
    ''' </summary>
    Public Sub StartRead()
        objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter")

        If dataReadingThread Is Nothing Then
            dataReadingThread = New Thread(AddressOf readDataThread)
            dataReadingThread.IsBackground = True
            objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Starting new read thread [" & dataReadingThread.ManagedThreadId & "]...")
            dataReadingThread.Start()

            ' Thread.Sleep
            ' to cause the current thread to immediately block and yield its processor 
            ' time slice. Until it blocks, a thread cannot be aborted. Hence, the calling of 
            ' Abort will not take effect until after the loop blocks through its sleep.
            Thread.Sleep(0)
        Else
            'Abort the read thread if it currently has not been able to abort
            objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "DataReadingThread.ThreadState: " & dataReadingThread.ThreadState.ToString())
            If dataReadingThread.ThreadState.ToString() = "Unstarted" Then
                objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Aborting read thread [" & dataReadingThread.ManagedThreadId & "]...")
                dataReadingThread.Abort()
                dataReadingThread.Join()
                objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Deallocating thread [" & dataReadingThread.ManagedThreadId & "]...")
                dataReadingThread = Nothing

                dataReadingThread = New Thread(AddressOf readDataThread)
                dataReadingThread.IsBackground = True
                objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Starting new read thread [" & dataReadingThread.ManagedThreadId & "]...")
                dataReadingThread.Start()

                ' Thread.Sleep
                ' to cause the current thread to immediately block and yield its processor 
                ' time slice. Until it blocks, a thread cannot be aborted. Hence, the calling of 
                ' Abort will not take effect until after the loop blocks through its sleep.
                Thread.Sleep(0)
            Else
                objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Aborting read thread [" & dataReadingThread.ManagedThreadId & "]...")
                dataReadingThread.Abort()
                ' A thread blocked in the device read takes the abort only when the read returns.
                dataReadingThread.Join(200)
                objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Deallocating thread [" & dataReadingThread.ManagedThreadId & "]...")
                dataReadingThread = Nothing
            End If
        End If

        objLog.LogText("USBInterface.StartRead", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit")
    End Sub

    ''' <summary>
    ''' Calls StartRead while a reader is held, so it takes the abort-and-drop branch; with no
    ''' reader held the same call starts one.
    ''' </summary>
    Public Sub StopRead()
        StartRead()
    End Sub

    ''' <summary>
    ''' The flag makes repeated calls on one instance attach the handler at most once.
    ''' </summary>
    Public Sub EnableUSBBufferEvent(ByVal eHandler As System.EventHandler)
        If b_BufferHasHandler = False Then
            ' The flag is per instance while usbBuffer is Shared, so RequestCardSwipe detaches
            ' its handler when it is done.
            AddHandler USBInterface.usbBuffer.Changed, eHandler
            b_BufferHasHandler = True
        End If
    End Sub

    ''' <summary>
    ''' Removal matches by target and method, so a fresh AddressOf DataIncoming detaches the
    ''' delegate added earlier; when the flag is clear this does nothing.
    ''' </summary>
    Public Sub DisableUSBBufferEvent(ByVal eHandler As System.EventHandler)
        If b_BufferHasHandler = True Then
            RemoveHandler USBInterface.usbBuffer.Changed, eHandler
            b_BufferHasHandler = False
        End If
    End Sub

    ''' <summary>
    ''' Produces at most one usbBuffer entry per run, then exits.
    ''' </summary>
    Public Sub readDataThread()


        objLog.LogText("USBInterface.readDataThread", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Enter [" & dataReadingThread.ManagedThreadId & "]")

        Dim dataOut As String = String.Empty



        Try

            If String.IsNullOrEmpty(usbInputLength) = True Then
                objLog.LogText("USBInterface.readDataThread", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "UsbInputLength is null or empty, returning...")
                Exit Sub
            End If

            ' usbInputLength converts implicitly to Integer, so a length of 65 gives a 65-byte
            ' buffer with indices 0 to 64.
            Dim buffer((usbInputLength - 1)) As Byte
            Dim index As Integer
            Dim relativeStart As Date = Now
            Dim relativeEnd As Date
            relativeEnd = relativeStart.AddMilliseconds(200)

            ' Keeps only a report that took at least 200 ms to arrive: a read finishing before its
            ' deadline is dropped, the buffer cleared and another read started with a deadline 200
            ' ms ahead. For example, reads returning at 50 ms and 60 ms are discarded, while a
            ' swipe read returning 5 s later ends the loop with its data kept.
            usbdevice.Read(buffer)
            While (Now < relativeEnd)
                Array.Clear(buffer, 0, buffer.Length)
                relativeStart = Now
                relativeEnd = relativeStart.AddMilliseconds(200)
                usbdevice.Read(buffer)
            End While
            ' Zero bytes become DEL (127) so the decoded text carries no NULs; DataIncoming strips
            ' DEL again.
            index = 0
            For Each tmpByte As Byte In buffer
                If tmpByte = CByte(0) Then
                    tmpByte = CByte(127) 'Set the 0 to DEL character
                    buffer(index) = CByte(127)
                End If
                index = index + 1
            Next


            ' Add raises Changed while this lock is held, so DataIncoming runs here on this thread
            ' before the lock is released.
            SyncLock usbBuffer.SyncRoot
                usbBuffer.Add(Text.Encoding.ASCII.GetString(buffer))
            End SyncLock
        Catch ex As Exception
            ' A read failure is logged and nothing is added to usbBuffer, so a waiting
            ' RequestCardSwipe runs to its timeout.
            objLog.LogText("USBInterface.readDataThread", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, ex.Message)
        End Try

        objLog.LogText("USBInterface.readDataThread", LOG_DEBUG_DEVICE, Log.TraceLevel.TraceInfo, "Exit [" & dataReadingThread.ManagedThreadId & "]")

    End Sub

End Class
End Namespace

Namespace SIM.USB_HID_Driver.List
''' <summary>
''' ArrayList that raises Changed after each Add; RemoveAt, Clear and the other inherited mutators
''' raise nothing, which lets DataIncoming empty the buffer without re-entering itself.
''' </summary>
Friend Class ListWithEvent
    Inherits ArrayList

    Public Event Changed As EventHandler

    Protected Overridable Sub OnChanged(ByVal e As EventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    ''' <summary>
    ''' Changed fires after the item is stored, so handlers already see it in the list.
    ''' </summary>
    Public Overrides Function Add(ByVal value As Object) As Integer
        Dim i As Integer
        i = MyBase.Add(value)
        OnChanged(EventArgs.Empty)
        Return i
    End Function

End Class
End Namespace
