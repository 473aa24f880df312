Option Strict Off
Option Explicit On

Imports System

Namespace SIM
Partial Public Class Charge

#Region "API Declarations"
#End Region 'API Declarations

#Region "Local Variable Definitions"

#End Region 'Local Variable Definitions

#Region "Public Properties"

#End Region


#Region "Local Method Definitions"

    ''' <summary>
    ''' Checks that a debit sale has its data. Every other command passes without checks.
    ''' </summary>
    Private Function VerifyTransData() As Boolean

        ' verify that all of the variables were set for command
        ' if not, return FALSE
        If (m_Command = Command.Debit_Sale) Then
            ' A debit sale always needs an amount, whatever the device.
            If (m_Amount = String.Empty) Then

                ' Returns an Integer into a Boolean result, so 0 becomes False and 1 becomes True.
                Return (0)

            End If
            ' Track, card and expiry date are required only for the ppdVerifone_1000 device. Any
            ' one of them being empty fails the check.
            If (m_Device = DeviceType.ppdVerifone_1000) AndAlso ((m_Track = String.Empty) Or (m_Card = String.Empty) Or (m_Expdate = String.Empty)) Then

                Return (0)

            End If
        End If


        Return (1)

    End Function 'VerifyTransData


    '///////////////////////////////////////////////////////////////////////////////////////
    '/ DOCUMENTATION

    ' Parameters:

    ' CardNumber:   Credit card number to verify with
    '               modulus 10 double-add-double.
    '               If parameter is NULL, then the
    '               global value for card number 
    '               is used to verify.

    ' Purpose:      To verify a given credit card number.

    ' Returns:      TRUE:    Valid credit card number
    '               FALSE:   Not a valid credit card 
    '                        number. (Invalid C/C Number)

    ' Summary: 

    '  This function is used to verify that the credit  
    '  card number entered has been a valid number.
    '  We check for proper length, first two digits
    '  to match up with known credit card companies,
    '  and number must pass modulus 10 double-add-
    '  double test.
    '

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Public Function VerifyCreditCard(ByVal CardNumber As String) As Boolean

        Dim CardDigit As Integer
        Dim strCardNumber As String
        Dim JumpPosition As Integer
        Dim TotalDigitSumResult As Integer
        Dim DoubleAddDoubleTotal As Integer
        Dim Index As Integer
        Dim strCardIssuer As String
        Dim xstrCardNumber As String
        Dim DoubleAddDoubleString As String
        Dim DigitIndex As Integer

        ' Stays False unless the checksum and length both pass, and it is the value returned on an
        ' early exit from the loop.
        Dim blnValid As Boolean

        blnValid = False

        'UPGRADE_WARNING: Couldn't resolve default property of object Len(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Len(CardNumber) = 0 Then
            ' An empty argument falls back to the card set on the object. The argument is not
            ' trimmed before this test, so an all-space argument trims to empty and fails below.
            strCardNumber = Trim(m_Card)
        Else
            strCardNumber = Trim(CardNumber)
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Len(strCardNumber) = 0 Then
            g_ErrorCode = ErrorCodes.ERR_INVALID_CC_NUMBER
            g_ErrorDesc = "Invalid Credit Card Number"
            objLog.LogText("VerifyCC", ErrorCodes.NO_ERROR, ActionType.STANDARD, g_ErrorDesc)
            Return False
        End If

        ' A leading F and then a leading E are stripped, at most one of each and only in that
        ' order. ValidCardLength does the same, so lengths count only what follows.
        If Left(strCardNumber, 1) = "F" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            strCardNumber = Mid(strCardNumber, 2, Len(strCardNumber) - 1)
        End If
        If Left(strCardNumber, 1) = "E" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            strCardNumber = Mid(strCardNumber, 2, Len(strCardNumber) - 1)
        End If

        ' Keeps the stripped number for the length checks below.
        xstrCardNumber = strCardNumber

        'Get the Card Issuer, based on the first two digits of the card:
        strCardIssuer = GetCreditCardType(strCardNumber)

        'save this for later
        If strCardIssuer = "FUEL" And ValidCardLength(strCardNumber) Then
            ' FUEL numbers of the expected length return True here without the mod-10 test and
            ' without logging.
            Return True
        End If

        ' Perform the modulus 10 double-add-double test on card number:
        DoubleAddDoubleTotal = 0
        ' The digit just left of the check digit is doubled first, then every second digit
        ' leftward.
        JumpPosition = 2

        ' Runs from the second-to-last character to the first, so the check digit is left out of
        ' the sum. Example: 4111111111111111 doubles the 4 and seven of the 1s and adds the other
        ' seven 1s once. That gives 8 + 14 + 7 = 29, so the expected check digit is 1.
        For Index = Len(strCardNumber) - 1 To 1 Step -1

            ' Asc(ch) - 48 maps "0" to "9" onto 0 to 9. Any other character falls outside that
            ' range.
            CardDigit = Asc(Mid(strCardNumber, Index, 1)) - 48

            ' A non-digit returns False at once, without setting g_ErrorCode or writing to the
            ' log.
            If (CardDigit < 0 Or CardDigit > 9) Then Return blnValid

            ' Multiply by 2 skipping each other space
            CardDigit = CardDigit * JumpPosition

            ' Jump to next space
            If (JumpPosition = 2) Then
                JumpPosition = 1
            Else
                JumpPosition = 2
            End If

            ' Is it greater than 9 after doubling?
            If (CardDigit > 9) Then
                ' Convert to string
                'UPGRADE_WARNING: Couldn't resolve default property of object CardDigit. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                DoubleAddDoubleString = LTrim(Str(CardDigit))
                ' Reset so the digits of the product can be summed. A product is at most 18, whose
                ' digits give 1 + 8 = 9.
                CardDigit = 0

                'Loop through and get each digit in the number
                For DigitIndex = 1 To Len(DoubleAddDoubleString)

                    ' LTrim removes the leading space that Str adds for a positive number, so only
                    ' digits are summed here.
                    CardDigit = CardDigit + Asc(Mid(DoubleAddDoubleString, DigitIndex, 1)) - 48

                Next
            End If

            ' Add the result of the multiplication, double digit, etc.
            DoubleAddDoubleTotal = DoubleAddDoubleTotal + CardDigit

        Next Index

        ' If at second last position in number, subtract string from next number ending in 0 
        TotalDigitSumResult = (10 * ((DoubleAddDoubleTotal + 9) \ 10)) - DoubleAddDoubleTotal

        ' if the check digit matches the checksum, verify the length
        If Right(strCardNumber, 1) = CStr(TotalDigitSumResult) Then

            ' Verify Length
            If ValidCardLength(xstrCardNumber) Then
                ' Reached when the last digit equals the amount that lifts the total to the next
                ' multiple of ten. A total of 29 gives 30 - 29 = 1, and a total of 70 gives 70 -
                ' 70 = 0.
                blnValid = True
            Else
                g_ErrorCode = ErrorCodes.ERR_INVALID_CC_NUMBER
                g_ErrorDesc = "Invalid Credit Card Number"
                objLog.LogText("VerifyCC", ErrorCodes.NO_ERROR, ActionType.STANDARD, g_ErrorDesc)
                blnValid = False
            End If
        End If

        ' Verify Length
        If blnValid Then
            If Not ValidCardLength(xstrCardNumber) Then
                blnValid = False
            End If
        End If

        ' did not pass modulus 10 double-add-double test
        If Not blnValid Then
            ' Every failure after the loop ends here, with g_ErrorCode set and a log entry
            ' written.
            g_ErrorCode = ErrorCodes.ERR_INVALID_CC_NUMBER
            g_ErrorDesc = "Invalid Credit Card Number"
            objLog.LogText("VerifyCC", ErrorCodes.NO_ERROR, ActionType.STANDARD, g_ErrorDesc)
            Return False
        Else
            'UPGRADE_WARNING: VerifyCreditCard is changing its return constant from 1 to True. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2"'
            Return True

        End If

    End Function

    '///////////////////////////////////////////////////////////////////////////////////////
    '/ DOCUMENTATION

    ' Parameters:

    ' CardNumber:   Credit card number to get issuer for
    '               If parameter is NULL, then the
    '               card number from class level 
    '               variable is used.

    ' Purpose:      To determine credit card issuer.

    ' Returns:      String containing:   "VISA"
    '                                    "MC" (Master Card)
    '                                    "AMEX" (American Express)
    '                                    "DISC" (Discover)
    '                                    "DCCB" (Diners Club Carte Blanch)
    '                                    "CBLN" (Carte Blanche)

    ' Summary: 

    '  This function is used to determine the Card Issuer,
    '  based on the value of the first 2 digits of the 
    '  credit card number.  This number would self check
    '  using VerifyCreditCard()
    '

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

    Public Function GetCreditCardType(ByVal CardNumber As String) As String

        Dim strCardNumber As String

        'Use the Global value for card number if none is passed
        'UPGRADE_WARNING: Couldn't resolve default property of object Len(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Len(Trim(CardNumber)) = 0 Then
            ' The argument is trimmed before the empty test, so an all-space argument also falls
            ' back to m_Card.
            strCardNumber = Trim(m_Card)
        Else
            strCardNumber = Trim(CardNumber)
        End If

        ' GetIssuer returns mixed-case codes such as "Visa" and "Disc", so callers compare with
        ' UCase.
        Return GetIssuer(strCardNumber)

    End Function

    '///////////////////////////////////////////////////////////////////////////////////////
    '/ DOCUMENTATION

    ' Parameters:

    ' CardNumber:   Credit card number to check the length of.
    '               If parameter is NULL, then the
    '               global value for card number 
    '               is used.

    ' Purpose:      To verify the length of a given credit card number.

    ' Returns:      TRUE:    Length is valid for the card issuer
    '               FALSE:   Length is not valid for the card
    '                        issuer, or the issuer is unknown.

    ' Summary: 

    '  This function is used to verify that the credit  
    '  card number entered has the proper length
    '  for the card issuer found from its first digits.
    '

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function ValidCardLength(ByVal CardNumber As String) As Boolean

        Dim strCardNumber As String
        Dim strCardIssuer As String

        'Use the Global value for card number if none is passed
        'UPGRADE_WARNING: Couldn't resolve default property of object Len(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Len(CardNumber) = 0 Then
            ' An empty argument falls back to Card, as in VerifyCreditCard.
            strCardNumber = Trim(Card)
        Else
            strCardNumber = Trim(CardNumber)
        End If

        ' Strips the same prefixes as VerifyCreditCard, so lengths count only the digits.
        If Left(strCardNumber, 1) = "F" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            strCardNumber = Mid(strCardNumber, 2, Len(strCardNumber) - 1)
        End If
        If Left(strCardNumber, 1) = "E" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            strCardNumber = Mid(strCardNumber, 2, Len(strCardNumber) - 1)
        End If

        ' Stays False for any issuer not listed below, such as ENRT, ABC, CFNA or UnKn.
        ' VerifyCreditCard then rejects those numbers.
        Dim validLength As Boolean

        validLength = False

        'Get the Card Issuer, based on the first two digits of the card:
        strCardIssuer = GetCreditCardType(strCardNumber)

        ' Comparing with UCase lets "Visa" and "Disc" match. The codes "JAL " and "JCB " keep a
        ' trailing space, which must match GetIssuer exactly because UCase does not trim.
        If UCase(strCardIssuer) = "VISA" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 13 Or Len(Trim(strCardNumber)) = 16 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "MC" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 16 Or Len(Trim(strCardNumber)) = 14 Or Len(Trim(strCardNumber)) = 20 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "AMEX" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 15 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "DISC" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 16 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "DCCB" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 14 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "CBLN" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 14 Then
                validLength = True
            End If


        ElseIf UCase(strCardIssuer) = "JAL " Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 15 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "JCB " Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 16 Then
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "VGER" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 19 Then
                validLength = True
            End If
        ElseIf UCase(strCardIssuer) = "WEX" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 19 Then
                validLength = True
            End If
        ElseIf UCase(strCardIssuer) = "FUEL" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 17 Then
                ' 17 is the only FUEL length accepted. VerifyCreditCard accepts FUEL numbers on
                ' this check alone.
                validLength = True
            End If

        ElseIf UCase(strCardIssuer) = "FLT1" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(strCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If Len(Trim(strCardNumber)) = 19 Then
                validLength = True
            End If

        End If


        Return (validLength)

    End Function

    '///////////////////////////////////////////////////////////////////////////////////////
    '/ DOCUMENTATION

    ' Parameters:

    ' strCardNumber:   The card number to get the issuer 
    '                  of.  An entire number is not needed.  
    '                  Logic is based on the first two digits
    '                  of the card number.  


    ' Purpose:      To get the Credit Card Issuer based
    '               on the first two digits of a 
    '               Credit Card Number.
    '
    ' Returns: String consisting of card issuer, or "UnKn"
    '          if not a known card. (for unknown).

    ' Summary: 

    '  This function is used to verify that the credit  
    '  card number entered has been a valid card.
    '

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

    Public Function GetIssuer(ByVal strCardNumber As String) As String
        ' A runtime error here does not raise. Execution continues with the next statement.
        On Error Resume Next

        Dim strCardIssuer As String
        Dim xstrCardNumber As String

        ' "UnKn" is returned when no prefix range matches, including for an empty number.
        strCardIssuer = "UnKn"
        xstrCardNumber = strCardNumber

        'UPGRADE_WARNING: Couldn't resolve default property of object Len(stCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Len(xstrCardNumber) = 0 Then
            'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            GetIssuer = strCardIssuer
            Exit Function
        End If

        ' Only one leading F or E is stripped here, whichever comes first.
        If Left(xstrCardNumber, 1) = "F" Or Left(xstrCardNumber, 1) = "E" Then
            'UPGRADE_WARNING: Couldn't resolve default property of object Len(xstrCardNumber). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            xstrCardNumber = Mid(xstrCardNumber, 2, Len(xstrCardNumber) - 1)
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object Val(Left()). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Select Case Val(Left(xstrCardNumber, 4))

            '----------------------------------------------------'
            Case 2014 To 2015, 2140 To 2150 'EnRoute
                ' Val reads digits only up to the first non-digit. A number shorter than four
                ' digits gives a smaller value, such as 41, and matches none of these ranges.
                ' Select Case takes the first Case that matches, so the order of the Cases decides
                ' any overlap.
                strCardIssuer = "ENRT"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            ' This Case comes before the Mastercard one, so prefixes 3600 to 3699 return DCCB.
            Case 3000 To 3059, 3800 To 3899, 3600 To 3699 'Diners Club Carte Blanche
                strCardIssuer = "DCCB"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 5100 To 5599, 3600 To 3699 'Mastercard
                strCardIssuer = "MC"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 3400 To 3499, 3700 To 3799 'American Express
                strCardIssuer = "AMEX"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 4000 To 4999   'Visa
                strCardIssuer = "Visa"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 5100 To 5599, 3600 To 3699 'Master Card -- corrected from original request.
                strCardIssuer = "MC"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 6011, 6500 To 6599 'Discover
                strCardIssuer = "Disc"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 3930 To 3949 'Carte Blanche
                strCardIssuer = "CBLN"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 1800 To 2131 'JAL
                strCardIssuer = "JAL "
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 5610 To 5610 'ABC
                strCardIssuer = "ABC "
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 3088 To 3094, 3096 To 3102, 3112 To 3120, 3158 To 3159, 3337 To 3349, 3528 To 3589 'JCB
                strCardIssuer = "JCB "
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 5002 'CFNA
                strCardIssuer = "CFNA"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
        End Select

        'UPGRADE_WARNING: Couldn't resolve default property of object Val(Left()). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Select Case Val(Left(xstrCardNumber, 6))
            ' Reached only when no four-digit prefix matched.
            Case 601100 To 601109, 601120 To 601149, 601174, 601177 To 601179, 601186 To 601199, 622126 To 622925, 644000 To 649999, 650000 To 659999
                strCardIssuer = "Disc"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
        End Select

        'UPGRADE_WARNING: Couldn't resolve default property of object Val(Left()). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Select Case Val(Left(xstrCardNumber, 8))
            ' VGER, WEX and FLT1 fall through to the final assignment. FUEL exits early, and the
            ' result is the same either way.
            Case 70888500 To 70888999  'VGS
                strCardIssuer = "VGER"
            Case 70764900 To 70764999, 70768500 To 70768599, 70794300 To 70794399  'VGS
                strCardIssuer = "FUEL"
                'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                GetIssuer = strCardIssuer
                Exit Function
            Case 69004600 To 69004699  'Wright Express
                strCardIssuer = "WEX"
            Case 50148600 To 50148699  'FLT1
                strCardIssuer = "FLT1"
            Case Else
                ' Any eight-digit prefix outside these ranges leaves the issuer as "UnKn".
                strCardIssuer = "UnKn"
        End Select

        'UPGRADE_WARNING: Couldn't resolve default property of object GetIssuer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        GetIssuer = strCardIssuer
    End Function


#End Region 'Local Method Definitions

End Class
End Namespace
