Namespace SIM
    ''' <summary>
    ''' The g_ErrorCode values the device handlers and the customer prompts set.
    ''' </summary>
    Friend Enum Errors
        ERR_DEVICE_ERROR = 27
        Process_Cancelled_by_User = 34
        Customer_Interogation_Error = 39
    End Enum
End Namespace
