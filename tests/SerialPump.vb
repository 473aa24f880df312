Imports System.IO.Ports
Imports System.Reflection

''' <summary>
''' Stands in for the runtime: Mono's SerialPort never raises DataReceived, which the pad handlers wait
''' on. While it runs, it raises that event on every open serial port held by the given object (a Charge
''' or a PinPad) or by the pad objects it holds, whenever bytes are waiting, as .NET does on Windows.
''' </summary>
Friend Class SerialPump
    Implements IDisposable

    Private Shared ReadOnly Raise As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
    Private ReadOnly m_Root As Object
    Private m_Stopped As Boolean

    Public Sub New(ByVal root As Object)
        m_Root = root
        Dim t As New Threading.Thread(AddressOf Run)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Run()
        Dim args = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {SerialData.Chars}, Nothing)
        Dim found As New List(Of SerialPort), nextScan As Date
        Do Until m_Stopped
            ' The ports are looked up once a second, so the 20 ms polls allocate nothing: Mono restarts
            ' a serial read's timeout after each garbage collection.
            If Now >= nextScan Then found = New List(Of SerialPort)(Ports(m_Root, 3)) : nextScan = Now.AddSeconds(1)
            For Each port In found
                Try
                    If port.IsOpen AndAlso port.BytesToRead > 0 Then Raise.Invoke(port, {args})
                Catch ex As Exception
                End Try
            Next
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Iterator Function Ports(ByVal owner As Object, ByVal depth As Integer) As IEnumerable(Of SerialPort)
        If owner Is Nothing OrElse depth = 0 Then Return
        For Each f In owner.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            Dim value = f.GetValue(owner)
            If TypeOf value Is SerialPort Then
                Yield CType(value, SerialPort)
            ElseIf value IsNot Nothing AndAlso value.GetType().Assembly Is GetType(Charge).Assembly Then
                For Each port In Ports(value, depth - 1)
                    Yield port
                Next
            End If
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Stopped = True
    End Sub
End Class
