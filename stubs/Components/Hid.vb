' Stand-in for the managed Win32 HID library (namespaces Hid and Hid.Win32), which can't be had here.
' It presents one magnetic-stripe card reader. Read returns one raw input report as such a reader
' sends it: byte 0 is the report ID (0), then the track text as ASCII ending in CR, zero-filled to
' InputLength. The card is the text of environment variable SIM_HID_SWIPE, exactly as the stripe
' holds it, e.g. "%B4111111111111111^DOE/JOHN^2512101?;4111111111111111=2512101?" (a text without
' ';' or '%' ... '?' reads as a bad swipe). While it is unset or empty no card is swiped: Read waits.
' A swipe comes no sooner than 300 ms after Read starts, as a customer's would.
Imports System.Threading

Namespace Hid
    Public Interface IDevice
        Inherits IDisposable
    End Interface

    Public Class DeviceFactory
        Public Shared Function Enumerate() As IDevice()
            Return New IDevice() {New Win32.Win32DeviceSet()}
        End Function

        Public Shared Function Enumerate(ByVal vid As UInt16, ByVal pid As UInt16) As IDevice()
            If vid = Win32.Win32Device.ReaderVendorID AndAlso pid = Win32.Win32Device.ReaderProductID Then Return Enumerate()
            Return New IDevice() {}
        End Function
    End Class
End Namespace

Namespace Hid.Win32
    ''' <summary>The HID interfaces of one physical device.</summary>
    Public Class Win32DeviceSet
        Implements Global.Hid.IDevice
        Private m_Devices As Win32Device() = {New Win32Device()}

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

        ''' <summary>Waits for a swipe and fills buffer with its report; returns the bytes used.</summary>
        Public Function Read(ByVal buffer As Byte()) As Integer
            Dim earliest As Date = Now.AddMilliseconds(300)
            Do
                Dim swipe As String = Environment.GetEnvironmentVariable("SIM_HID_SWIPE")
                If Not String.IsNullOrEmpty(swipe) AndAlso Now >= earliest Then
                    Array.Clear(buffer, 0, buffer.Length)
                    Dim data As Byte() = Text.Encoding.ASCII.GetBytes(swipe & vbCr)
                    Dim count As Integer = Math.Min(data.Length, buffer.Length - 1)
                    Array.Copy(data, 0, buffer, 1, count)
                    Return count + 1
                End If
                Thread.Sleep(50)
            Loop
        End Function
    End Class
End Namespace
