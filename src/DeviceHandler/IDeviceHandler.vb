' Declares an assembly-internal device handler contract whose one member requests a device ID and
' returns a Result.
Namespace SIM.DeviceHandler

    Friend Interface IDeviceHandler
        Function RequestDeviceID() As Result
    End Interface

End Namespace
