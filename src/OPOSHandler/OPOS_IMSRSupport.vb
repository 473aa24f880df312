Namespace SIM.OPOSHandler

    ''' <summary>
    ''' This has the same members as IMSRSupport in SIM.DeviceHandler but is a separate type, so
    ''' implementing one does not satisfy the other.
    ''' </summary>
    Friend Interface OPOS_IMSRSupport
        'This interface is used to provide the default mso reader events
        'and methods to the subclasses.

        'Declaring the MSR class variables
        Event SwipeError() 'Error occured on the MSR
        Event SwipeTimout() 'The MSR timedout but is still active
        Event SwipeCancel() 'The MSR was cancelled by the user

        Event CardSwipe(ByVal vals As HashTable) 'A successful card swipe occured

        'This is the default way the application needs to handle MSR activation.

        Function ActivateMSR(ByVal argList As HashTable) As Result 'Interface function used to active the MSR
        Function DeactivateMSR(ByVal argList As HashTable) As Result 'Interface function used to inactive the MSR

        ''' <summary>
        ''' Nested here, this is a distinct type from IMSRSupport.MSRState.
        ''' </summary>
        Enum MSRState 'Represent the state of the reader
            CON_MSR_STATE_INACTIVE
            CON_MSR_STATE_ACTIVE
        End Enum
    End Interface

End Namespace
