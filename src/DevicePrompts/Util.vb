' Looks up the prompt entry that matches a payment type, in either the cashier-initiated or the
' customer-initiated list of a prompts definition. Each lookup maps the PaymentType to one of six
' predicates and passes it to Array.Find, which returns the first element whose type text matches,
' or Nothing if none does. The predicates upper-case the entry's type before comparing, so the
' text in the definition may use any letter case. The class has only shared members and cannot be
' instantiated.
Namespace SIM.DevicePrompts
Public NotInheritable Class Util
    ''' <summary>
    ''' The private constructor, together with NotInheritable, means the class cannot be created or
    ''' derived from, so callers use only its shared lookups.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each Is* predicate compares the upper-cased type with an upper-case literal, so "credit",
    ''' "Credit" and "CREDIT" all match; every entry's type must be non-null for ToUpper to run.
    ''' </summary>
    Protected Shared Function IsCredit(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("CREDIT")
    End Function

    Protected Shared Function IsDebit(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("DEBIT")
    End Function

    Protected Shared Function IsCheck(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("CHECK")
    End Function

    Protected Shared Function IsEBT(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("EBT")
    End Function

    Protected Shared Function IsGift(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("GIFT")
    End Function

    ''' <summary>
    ''' The "ALL" entry is the one chosen when the requested payment type is UNKNOWN.
    ''' </summary>
    Protected Shared Function IsAll(ByVal value As payment) As Boolean
        Return value.type.ToUpper().Equals("ALL")
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException when prompts is Nothing; otherwise returns the first
    ''' cashierInit entry that matches the mapped type. For example, a GIFT request over entries
    ''' typed "credit" and "Gift" returns the second entry, and a DEBIT request over the same list
    ''' returns Nothing.
    ''' </summary>
    Friend Shared Function GetCashierInitiatedPrompts(ByVal paymentType As PaymentType, ByVal prompts As promptsDefinition) As payment
        If prompts Is Nothing Then
            Throw New ArgumentNullException("prompts")
        End If

        Dim found As payment

        Select Case paymentType
            Case PaymentType.DEBIT
                found = Array.Find(prompts.cashierInit, AddressOf IsDebit)
            Case PaymentType.CHECK
                found = Array.Find(prompts.cashierInit, AddressOf IsCheck)
            Case PaymentType.GIFT
                found = Array.Find(prompts.cashierInit, AddressOf IsGift)
            Case PaymentType.EBT
                found = Array.Find(prompts.cashierInit, AddressOf IsEBT)
            Case PaymentType.UNKNOWN
                found = Array.Find(prompts.cashierInit, AddressOf IsAll)
            ' CREDIT and any enum value not named above fall through to the "CREDIT" entry.
            Case Else
                found = Array.Find(prompts.cashierInit, AddressOf IsCredit)
        End Select

        Return found
    End Function

    ''' <summary>
    ''' Works like GetCashierInitiatedPrompts, with the same type mapping and the same null check,
    ''' but searches customerInit instead of cashierInit.
    ''' </summary>
    Friend Shared Function GetCustomerInitiatedPrompts(ByVal paymentType As PaymentType, ByVal prompts As promptsDefinition) As payment
        If prompts Is Nothing Then
            Throw New ArgumentNullException("prompts")
        End If
        Dim found As payment
        Select Case paymentType
            Case PaymentType.DEBIT
                found = Array.Find(prompts.customerInit, AddressOf IsDebit)
            Case PaymentType.CHECK
                found = Array.Find(prompts.customerInit, AddressOf IsCheck)
            Case PaymentType.GIFT
                found = Array.Find(prompts.customerInit, AddressOf IsGift)
            Case PaymentType.EBT
                found = Array.Find(prompts.customerInit, AddressOf IsEBT)
            Case PaymentType.UNKNOWN
                found = Array.Find(prompts.customerInit, AddressOf IsAll)
            Case Else
                found = Array.Find(prompts.customerInit, AddressOf IsCredit)
        End Select
        Return found
    End Function
End Class
End Namespace
