Namespace SIM.DeviceHandler

    ''' <summary>
    ''' Contract for magnetic stripe readers: the caller starts the reader with ActivateMSR and then
    ''' waits for one of the events below.
    ''' </summary>
    Friend Interface IMSRSupport
        'This interface is used to provide the default mso reader events
        'and methods to the subclasses.

        'Declaring the MSR class variables
        Event SwipeError() 'Error occured on the MSR
        Event SwipeTimout() 'The MSR timedout but is still active
        Event SwipeCancel() 'The MSR was cancelled by the user

        ''' <summary>
        ''' Swipe data arrives as a Hashtable whose keys are chosen by the implementing class.
        ''' </summary>
        Event CardSwipe(ByVal vals As Hashtable) 'A successful card swipe occured

        'This is the default way the application needs to handle MSR activation.

        Function ActivateMSR(ByVal argList As Hashtable) As Result 'Interface function used to active the MSR
        Function DeactivateMSR(ByVal argList As Hashtable) As Result 'Interface function used to inactive the MSR
        Property EnableManualRollOver() As Boolean
        Property MaxSwipeAttempts() As Integer

        Enum MSRState 'Represent the state of the reader
            CON_MSR_STATE_INACTIVE
            CON_MSR_STATE_ACTIVE
        End Enum
    End Interface

    ''' <summary>
    ''' Each customer entry step takes its options in a Hashtable and reports back through a Result,
    ''' so one caller can drive any terminal.
    ''' </summary>
    Friend Interface IDataInputSupport

        Function GetManualAccount(ByVal argList As Hashtable) As Result 'used to get a manually entered account num
        Function GetManualExpDate(ByVal argList As Hashtable) As Result 'used to get and expiratio date
        Function GetCVV(ByVal argList As Hashtable) As Result 'used to get the cvv code
        Function GetZIP(ByVal argList As Hashtable) As Result 'used to get a zip code
        Function GetCashBack(ByVal argList As Hashtable) As Result 'used to get the cash back value for debit
        Function ConfirmAmount(ByVal argList As Hashtable) As Result 'used to confirm the charge amount on the terminal
        Function GetAccountType(ByVal argList As Hashtable) As Result 'used to confirm debit or credit
        Function GetSignature(ByVal argList As Hashtable) As Result 'used to get a signature
    End Interface

    Friend Interface IPINSupport
        Function GetPin(ByVal argList As Hashtable) As Result 'used to get a pin for a debit transaction
        ''' <summary>
        ''' Unlike GetPin, this works on a string that has already been received and takes no
        ''' argument table.
        ''' </summary>
        Function ParsePin(ByVal msg As String) As Result 'used to parse a pin value from a data string

    End Interface

    Friend Interface IDisplaySupport
        ''' <summary>
        ''' Takes the text directly rather than a Hashtable of arguments.
        ''' </summary>
        Function SetDisplay(ByVal displayString As String) As Result
    End Interface

End Namespace
