' Holds the shared enumerations, delegates, constants and a fixed-layout record used across the
' partial Charge class, plus two attributes that tag result members with a field prefix. Several
' enums take their numbers from objLog or Errors constants rather than literals, so values stay in
' step with those types. Command codes are explicit and grouped by payment kind, not sorted, and
' the numbering has gaps.
Imports SaxComm8
Imports Hid.Net

Namespace SIM
Partial Public Class Charge

    Public Enum LanguageCode
        English = 0
        French = 1
    End Enum

    Public Enum DeviceType
        ''' <summary>
        ''' ppdNONE is -1 to mark that no device is chosen, keeping it apart from the model codes
        ''' that start at 0; no member uses 3.
        ''' </summary>
        ppdNONE = -1
        ppdVerifone_1000 = 0
        ppdVerifone_2000 = 1
        ppdVerifone_SC5000 = 2
        ppdVerifone_Mx830 = 4
        ppdVerifone_Mx850 = 5
        ppdVerifone_Mx870 = 6
        ppdVerifone_SC5000_Interac = 7
        ppdVerifone_Mx860 = 8
        ppdVerifone_Vx810 = 9
        ppdVerifone_Vx810_Duet = 10
        ppdVerifone_Vx810_Interac = 11
        ppdVerifone_Vx810_Duet_Interac = 12
        ppdVerifone_Mx880 = 13
        ppdVerifone_VSP200 = 14
        ppdVerifone_Mx760 = 15
        ppdVerifone_Vx700 = 16
        ppdVerifone_POSAPP = 17
    End Enum

    Public Enum Mime_Type
        jpg = 0
        bmp = 1
        png = 2
        tiff = 3
    End Enum

    ''' <summary>
    ''' With no explicit values, VB numbers these from zero, so Serial is 0 and IP is 1.
    ''' </summary>
    Public Enum MxCommType
        Serial
        IP
    End Enum

    ''' <summary>
    ''' Idle gets 0 by default, so a new Payment_State field starts out Idle.
    ''' </summary>
    Private Enum Payment_State
        Idle
        Processing
    End Enum

    ''' <summary>
    ''' Declaration order is not numeric order: Gift_Refund (77) and Gift_Deactivate (76) come after
    ''' Gift_Block_Activate (103). Casting an integer that no member uses, such as 11, gives an
    ''' unnamed Command value without an error.
    ''' </summary>
    Public Enum Command

        'Debit
        Debit_Sale = 41
        Debit_Return = 42
        Debit_Void = 43
        Debit_Void_Return = 46

        'Credit
        Credit_Sale = 1
        Credit_Return = 2
        Credit_Void = 3
        Credit_Pre_Auth = 4
        Credit_Post_Auth = 5
        Credit_Void_Return = 6
        Credit_Void_Post_Auth = 7
        Credit_Commercial_Card_Sale = 8
        Credit_Commercial_Card_Return = 9
        Credit_Commercial_Card_Post_Auth = 10
        Credit_Gratuity = 13
        Credit_Sale_with_Gratuity = 14

        'EBT
        EBT_Inquiry = 60
        EBT_Cash_Withdrawal = 61
        EBT_Food_Stamp_Purchase = 62
        EBT_Food_Stamp_Return = 63
        EBT_Cash_Post_Auth = 64
        EBT_Food_Stamp_Post_Auth = 65
        EBT_Food_Stamp_Credit_Post_Auth = 66
        EBT_Cash_Void = 67
        EBT_Food_Stamp_Void = 68
        EBT_Food_Stamp_Credit_Void = 69
        EBT_Purchase = 70
        EBT_Food_Stamp_Purchase_Recovery = 71
        EBT_Food_Stamp_Credit_Recovery = 72
        EBT_Food_Stamp_Post_Auth_Recovery = 73
        EBT_Cash_Withdrawal_Recovery = 74
        EBT_Cash_Purchase_Recovery = 75

        'Gift Card
        Gift_Balance_Inquiry = 18
        Gift_Register = 26
        Gift_Add_Value = 27
        Gift_Activate = 28
        Gift_Void = 29
        Gift_Previous_Day_Total = 79
        Gift_Totals_Inquiry = 78
        Gift_Post_Auth = 85
        Gift_Redemption = 25
        Gift_Balance_with_Lock = 80
        Gift_Redeem_Points = 86
        Gift_Balance_Merge = 87
        Gift_Balance_Adjustment = 88
        Gift_Balance_Transfer = 89
        Gift_Report_Lost_Stolen = 96
        Gift_Cashout = 97
        Gift_AddTip = 98
        Gift_PreAuth = 99
        Gift_Completion = 100
        Gift_Decrement = 101
        Gift_Close = 102
        Gift_Block_Activate = 103

        Gift_Refund = 77
        Gift_Deactivate = 76

        'Check
        Check_MICR_Verify = 20
        Check_COD_Phone_Verify = 21
        Check_Drivers_License = 22
        Check_Double_ID_Verify = 23
        Check_MICR_Truncation = 50
        Check_Manager_Override = 54
        Check_Void_Check = 24
        Check_Sale_MICR = 51
        Check_Void_MICR = 52
        Check_Force_MICR = 53
        Check_Settle_MICR = 59

        Check_ECA_Adjustment = 56
        Check_ECA_Authroization = 55
        Check_ECA_Completion_Accepted = 57
        Check_ECA_Completetion_Refused = 58

        'Batch

        Batch_Settle = 31
        Batch_Inquiry = 30
        Batch_Credit_Settle = 34
        Batch_Debit_Settle = 35
        Batch_Local_Settle = 36

        'Reloadable Debit

        Debit_Sale_Recovery = 48
        Debit_Return_Recovery = 49

        'Check Services
        Check_Credit = 120
        Check_Status = 121
        Check_Inquiry = 122


        'Credit card services
        Credit_Completion = 91
        Credit_Voice_Auth = 92
        Credit_Add_Tip = 93
        Credit_Commercial = 94
        Credit_Reset_Tip = 95

        'Credit Store Signature
        Credit_Store_Signature = 110

        'Loss Prevention Services 
        Loss_Prevention_Token_Inquiry = 111
        Loss_Prevention_Token_Registration_Inquiry = 112
        Loss_Prevention_Token_Registration = 113
        Loss_Prevention_Token_Export = 114
        Loss_Prevention_Token_Summary = 115

        'Emv Services
        All_Reversal = 150
        Last_Tran = 151
        PCC_OUX_Query = 152
        PCC_OUX_Delete = 153

        'Admin services
        Admin_Setup_Request_V2 = 200

    End Enum

    Public Enum EBT_Type
        ''' <summary>
        ''' None is 0, which is also the default value of any EBT_Type field that is never set.
        ''' </summary>
        None = 0
        Food_Stamp = 1
        Cash_Benefits = 2
    End Enum

    Public Enum PaymentSoftware
        PCCharge = 0
        RiTA_PAYware = 1
        IPCharge = 2
    End Enum

    ''' <summary>
    ''' These delegates take no parameters, so a handler gets no details about the error, cancel or
    ''' swipe.
    ''' </summary>
    Delegate Sub ErrEventHandler()
    Delegate Sub CancelEventHandler()
    Delegate Sub CardSwipeEventHandler()

    ''' <summary>
    ''' The same numbers as Communications.CommType, since the code casts between the two.
    ''' </summary>
    Public Enum CommType
        IP = 0
        URL = 1
        DIAL = 2
        RetryURL = 3
    End Enum

    ''' <summary>
    ''' Copies the device error code into a local constant; its initializer must itself be a
    ''' constant.
    ''' </summary>
    Private Const GEC_DEVICE_ERR As Integer = Errors.ERR_DEVICE_ERROR

    Private Enum ErrorCodes
        ''' <summary>
        ''' NO_ERROR is 0, so an ErrorCodes field that was never set reads as no error.
        ''' </summary>
        NO_ERROR = 0
        ERR_INVALID_CC_NUMBER = 21
    End Enum

    Private Enum ActionType
        ''' <summary>
        ''' STANDARD has the same number as LogLevels.Error and DebugLevels.Major.
        ''' </summary>
        STANDARD = objLog.ERRLOG
    End Enum

    Private Enum LogLevels
        ''' <summary>
        ''' Error needs brackets because it is a VB keyword.
        ''' </summary>
        [Error] = objLog.ERRLOG
        Informational = objLog.INFO
        Debug = objLog.DEBUG
    End Enum

    ''' <summary>
    ''' Each member has the same number as one LogLevels member: Major as Error, Minor as
    ''' Informational, Detailed as Debug.
    ''' </summary>
    Private Enum DebugLevels
        Major = objLog.ERRLOG
        Minor = objLog.INFO
        Detailed = objLog.DEBUG
    End Enum

    ''' <summary>
    ''' How PinPad.ResetPinPad shows its text.
    ''' </summary>
    Private Enum DisplayOptions
        CenterDisplay = 0
        Warning = 1
    End Enum

    Private Enum MxToneSet
        TONESET_FAIL = 1
    End Enum

    Structure GSARDebitMsg
        ''' <summary>
        ''' The fixed lengths total 64 characters (16+1+6+1+8+32). VBFixedString only sets a field's
        ''' width when the structure is read or written with VB file functions or marshaled.
        ''' Assigning a longer or shorter string in code does not pad or cut it.
        ''' </summary>
        <VBFixedString(16)> Public ChipSerialNum As String
        <VBFixedString(1)> Public EncryptedKeyIndex As String
        <VBFixedString(6)> Public POSSeqNum As String
        <VBFixedString(1)> Public KSNInitialized As String
        <VBFixedString(8)> Public RetrievalReferenceNumber As String
        <VBFixedString(32)> Public Blank As String
    End Structure

End Class

''' <summary>
''' Marks a Get* result as one the RiTA or PCCharge reply fills, with the prefix of its field.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property)>
Friend NotInheritable Class RitatokenAttribute
    Inherits Attribute
    ''' <summary>
    ''' Set once by the constructor and read-only afterwards, so a member's prefix can't change
    ''' after the attribute is built.
    ''' </summary>
    Public ReadOnly Prefix As String
    Public Sub New(ByVal prefix As String)
        Me.Prefix = prefix
    End Sub
End Class

''' <summary>
''' Same shape as RitatokenAttribute but for PCCharge fields. AllowMultiple is left at its default
''' of false, so a member can carry at most one of each attribute.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property)>
Friend NotInheritable Class PcctokenAttribute
    Inherits Attribute
    Public ReadOnly Prefix As String
    Public Sub New(ByVal prefix As String)
        Me.Prefix = prefix
    End Sub
End Class
End Namespace
