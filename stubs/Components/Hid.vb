' Stand-in for the managed Win32 HID library (namespaces Hid and Hid.Win32), which can't be had here.
' It presents one magnetic-stripe card reader. Read returns one raw input report as such a reader
' sends it: byte 0 is the report ID (0), then the track text as ASCII ending in CR, zero-filled to
' InputLength. The card is the text of environment variable SIM_HID_SWIPE, exactly as the stripe
' holds it, e.g. "%B4111111111111111^DOE/JOHN^2512101?;4111111111111111=2512101?" (a text without
' ';' or '%' ... '?' reads as a bad swipe). While it is unset or empty no card is swiped: Read waits.
' With SIM_HID_KEYBOARD set, a keyboard is plugged in too, listed before the reader.
' A swipe comes no sooner than 300 ms after Read starts, as a customer's would. Thread.Abort does not
' end a waiting Read, as it does not end the native read.
Imports System.Threading

Namespace Hid
    Public Interface IDevice
        Inherits IDisposable
    End Interface

    Public Class DeviceFactory
        Public Shared Function Enumerate() As IDevice()
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SIM_HID_KEYBOARD")) Then Return New IDevice() {New Win32.Win32DeviceSet()}
            Return New IDevice() {New Win32.Win32DeviceSet(New Win32.Win32Device("USB Keyboard (HID)", &H1111US, &H2222US)), New Win32.Win32DeviceSet()}
        End Function

        Public Shared Function Enumerate(ByVal vid As UInt16, ByVal pid As UInt16) As IDevice()
            If vid = Win32.Win32Device.ReaderVendorID AndAlso pid = Win32.Win32Device.ReaderProductID Then Return New IDevice() {New Win32.Win32DeviceSet()}
            Return New IDevice() {}
        End Function
    End Class
End Namespace

Namespace Hid.Win32
    ''' <summary>The HID interfaces of one physical device.</summary>
    Public Class Win32DeviceSet
        Implements Global.Hid.IDevice
        Private m_Devices As Win32Device() = {New Win32Device()}

        Public Sub New()
        End Sub

        Public Sub New(ByVal device As Win32Device)
            m_Devices = {device}
        End Sub

        Public ReadOnly Property UnallocatedDevices As Win32Device()
            Get
                Return m_Devices
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Devices = New Win32Device() {}
        End Sub
    End Class

    Public Class Win32Device
        Public Const ReaderVendorID As UInt16 = &H801US
        Public Const ReaderProductID As UInt16 = &H2US

        Public ReadOnly Property Name As String = "USB Swipe Reader (HID)"
        Public ReadOnly Property VendorID As UInt16 = ReaderVendorID
        Public ReadOnly Property ProductID As UInt16 = ReaderProductID
        Public ReadOnly Property InputLength As Integer = 256

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal vendorID As UInt16, ByVal productID As UInt16)
            Me.Name = name : Me.VendorID = vendorID : Me.ProductID = productID
        End Sub

        ''' <summary>Waits for a swipe and fills buffer with its report; returns the bytes used. Like the
        ''' native read it stands in for, the wait cannot be aborted: it runs in a Finally block.</summary>
        Public Function Read(ByVal buffer As Byte()) As Integer
            Dim earliest As Date = Now.AddMilliseconds(300)
            Dim count As Integer
            Try
            Finally
                Do
                    Dim swipe As String = Environment.GetEnvironmentVariable("SIM_HID_SWIPE")
                    If Not String.IsNullOrEmpty(swipe) AndAlso Now >= earliest Then
                        Array.Clear(buffer, 0, buffer.Length)
                        Dim data As Byte() = Text.Encoding.ASCII.GetBytes(swipe & vbCr)
                        count = Math.Min(data.Length, buffer.Length - 1)
                        Array.Copy(data, 0, buffer, 1, count)
                        Exit Do
                    End If
                    If Environment.HasShutdownStarted Then Exit Do
                    Thread.Sleep(50)
                Loop
            End Try
            Return count + 1
        End Function
    End Class
End Namespace
