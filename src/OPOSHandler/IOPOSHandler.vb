Namespace SIM.OPOSHandler

    ''' <summary>
    ''' What every OPOS handler offers its caller: the OPOS device name to open and the wait, in
    ''' seconds, for the device's data. OPOSHandlerBase implements both.
    ''' </summary>
    Friend Interface IOPOSHandler
        Property TimeOut() As String
        Property DeviceName() As String
    End Interface

End Namespace
