' Declares the SIM device contract with two enums: the payment kinds a device can process and the
' transaction commands it can be sent. An IDevice reports connection state, initializes, exposes
' its supported payment types as an Integer and prints a receipt for a PaymentTransaction.
Namespace SIM
    Interface IDevice
        Function IsConnected() As Boolean
        Function Initialize() As Boolean

        ''' <summary>
        ''' An Integer can carry an Or-combination of PaymentType values; for example, CREDIT Or
        ''' GIFT gives 1 + 16 = 17.
        ''' </summary>
        Property PaymentTypes() As Integer
        ''' <summary>
        ''' Because tx is passed ByRef, an implementation may replace the caller's transaction
        ''' reference.
        ''' </summary>
        Function PrintReceipt(ByRef tx As PaymentTransaction) As Boolean
    End Interface

    ''' <summary>
    '''     The types of payments that a Device is capable of processing.
    ''' </summary>
    Enum PaymentType
        ''' <summary>
        ''' Each non-zero value is a distinct power of two, so the values combine with Or and are
        ''' tested with And; UNKNOWN sets no bit.
        ''' </summary>
        UNKNOWN = 0
        CREDIT = 1
        DEBIT = 2
        CHECK = 4
        EBT = 8
        GIFT = 16
        AMXACRED = 32
    End Enum

    Enum TransactionCommand
        UNKNOWN = 0
        SALE = 1
        PRE_AUTH = 2
        [CREDIT] = 3
        [RETURN] = 4
        VOID = 5
        VOICE_AUTH = 6
        POST_AUTH = 7
        COMPLETION = 8
        INCREMENTAL = 9
        REVERSAL = 10
        COMMERCIAL = 11
        VERIFY = 12
        ADD_TIP = 13

        ''' <summary>
        ''' No member has the value 14.
        ''' </summary>
        REGISTER = 15
        ADD_VALUE = 16
        ACTIVATE = 17
        DEACTIVATE = 18
        ''' <summary>
        ''' No member has the value 19.
        ''' </summary>
        REACTIVATE = 20
        POINTS = 21
        POINTS_REDEEM = 22
        POINTS_CANCEL = 23
        GIFT_CLOSE = 24

        BLOCK_ACTIVATE = 25
        AUTHORIZE = 26
        REPRINT = 27
        SAF_COMPLETION = 28
        SIGNATURE = 29

        ADD_LEVEL3_VS = 30
        ADD_LEVEL3_LINE_VS = 31
        ADD_LEVEL3_MC = 32
        ADD_LEVEL3_LINE_MC = 33
        DELETE_LEVEL3_HEADER = 34
        DELETE_LEVEL3_LINES = 35
        BALANCE = 36
        SALE_CB = 37 'Sale with Cash Back
        SALE_FS = 38
        REMOVE_VALUE = 39
        FORCE = 40
        TABLE = 41  'Restaurant
        VOID_CB = 42  'Void cash back
        VOID_FS = 43
        CASH_OUT = 44
        VERIFY_PAYROLL = 45
        VERIFY_DL = 46
        ''' <summary>
        ''' These members take the previous value plus one: MAC_UPDATE is 47, MAC_REVERSAL is 48 and
        ''' KEY_LOAD is 49.
        ''' </summary>
        MAC_UPDATE   'Update MAC key
        MAC_REVERSAL
        KEY_LOAD     ' PIN Pad: Injection of PIN Pad key
    End Enum


End Namespace
