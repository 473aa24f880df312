' Holds the state of a single device payment transaction as it moves through prompting and
' authorization. MACData gathers the fields that ToString packs into a fixed-width string, and
' each DeviceTransaction creates its own MACData, reachable through the MAC property.
' DeviceTransaction records the payment type, prompt progress, card, track and check data, PIN
' data, amounts and status. Every constructor chains to the four-argument one, which marks the
' transaction InProcess and not complete. Amount is the running total, while OriginalAmount keeps
' the total given at construction. The CashBackAmount and TipAmount setters adjust Amount by the
' change in their own value.
Option Explicit On 

Namespace SIM
	
	''' <summary>
	''' A mutable set of public fields. ToString reads only MID, TID, command, cashback flag, PAN,
	''' amount and sequence number; the other fields are carried for callers.
	''' </summary>
	Friend Class MACData
		Public _MID As String = Nothing
		
		Public _TID As String = Nothing
		
		Public _PAN As String = Nothing
		
		Public _Amount As String = Nothing
		
		Public _SequenceNum As String = Nothing
		
		Public _LanguageCode As String = Nothing
		
		Public _AccountSelection As String = Nothing
		
		Public _MACBlock As String = Nothing
		
		''' <summary>
		''' UNKNOWN is rejected by ToString, so a SALE, RETURN or VOID command must be assigned
		''' before ToString can give a non-empty string.
		''' </summary>
		Public _Command As TransactionCommand = TransactionCommand.UNKNOWN
		
		Public _SerialNum As String = Nothing
		
		Public _MACData As String = Nothing
		
		Public _TPKKey As String = Nothing
		
		Public _TAKKey As String = Nothing
		
		Public _MSG1 As String = Nothing
		Public _MSG2 As String = Nothing
		
		Public _KeyPointer As String = Nothing
		
		''' <summary>
		''' Matters only for SALE, where True selects code "28" instead of "27"; RETURN and VOID
		''' ignore it.
		''' </summary>
		Public _Cashback As Boolean = False
		
		''' <summary>
		''' Builds a fixed layout: MID (12), TID (3), a 2-character command code, PAN (19), amount
		''' (8), sequence (6), then "*D". With in-range values the result is 12+3+2+19+8+6+2 = 52
		''' characters; a missing or invalid field gives an empty string.
		''' </summary>
		Public Overrides Function ToString() As String
			Dim buf As New System.Text.StringBuilder
			' Every validation failure throws, and the catch below turns any exception into
			' String.Empty, so callers must test the result for emptiness rather than catch
			' errors.
			Try
				If (_MID Is Nothing) OrElse (_MID.Length <> 12) Then
					Throw New ApplicationException("Invalid MID")
				End If
				buf.Append(_MID)
				
				If (_TID Is Nothing) OrElse (_TID.Length <> 3) Then
					Throw New ApplicationException("Invalid TID")
				End If
				
				buf.Append(_TID)
				
				Select Case _Command
					Case TransactionCommand.SALE
						If _Cashback = True Then
							buf.Append("28")
						Else
							buf.Append("27")
						End If
					Case TransactionCommand.RETURN
						buf.Append("29")
					Case TransactionCommand.VOID
						buf.Append("44")
					Case Else
						Throw New ApplicationException("Invalid Command Code.")
					
				End Select
				
				' A PAN shorter than 19 characters is right-padded with spaces, so a 16-digit PAN
				' gains three trailing spaces; an empty PAN becomes 19 spaces.
				If (_PAN Is Nothing) OrElse (_PAN.Length > 19) Then
					Throw New ApplicationException("Invalid PAN")
				End If
				
				buf.Append(_PAN.PadRight(19, " "c))
				
				If (_Amount Is Nothing) Then
					Throw New ApplicationException("Invalid Amount")
				End If
				
				' Amount and sequence are left-padded with zeros, so "1500" becomes "00001500" and
				' "42" becomes "000042". Their lengths are not checked, so a longer value is
				' appended whole and lengthens the result beyond 52 characters.
				buf.Append(_Amount.PadLeft(8, "0"c))
				
				If _SequenceNum Is Nothing Then
					Throw New ApplicationException("Invalid Sequence Num")
				End If
				
				buf.Append(_SequenceNum.PadLeft(6, "0"c))
				
				buf.Append("*D")
			Catch exp As Exception
				Return String.Empty
			End Try
			Return buf.ToString
		End Function
	End Class
	
	Friend Class DeviceTransaction
		''' <summary>
		''' InProcess is -1 and is the status every constructor sets; the other values are assigned
		''' from outside through TransactionStatus.
		''' </summary>
		Public Enum DeviceTransactionStatus
			InProcess = -1
			Declined = 0
			Approved = 1
			MACUpdatePending = 2
			UserCancelled = 8
			Failed = 9
		End Enum
		
        Private _isCustInit As Boolean
		''' <summary>
		''' Stays 0 unless the track-data constructor sets it to 1 or a caller assigns it.
		''' </summary>
		Private _nextPromptIndex As Integer
        Private _paymentType As PaymentType = PaymentType.UNKNOWN
        Private _isComplete As Boolean
        Private _txStatus As DeviceTransactionStatus
		Private _isAmountOK As Boolean
        Private _trackData As String = String.Empty
        Private _track1 As String = String.Empty
        Private _track2 As String = String.Empty
		Private _micrData As String = String.Empty
        Private _cardHolderName As String = String.Empty
        Private _cardNumber As String = String.Empty
        Private _expYear As Integer
        Private _expMonth As Integer
		Private _amount As Decimal
		''' <summary>
		''' Set only in the constructor; the tip and cashback setters change _amount but never this
		''' field.
		''' </summary>
		Private _origAmount As Decimal
        Private _pinBlock As String = String.Empty
        Private _ksn As String = String.Empty
        Private _cashbackAmount As Decimal
        Private _tipAmount As Decimal
        Private _sigData As String = String.Empty
        Private _allowPmtSel As Boolean = True
		Private _deviceChangedPmtType As Boolean = False
		''' <summary>
		''' Created in the main constructor, so OtherFields is never Nothing for an instance built
		''' through any constructor.
		''' </summary>
		Private _otherFields As Dictionary(Of String, String)
        Private _trackDataPacket As String = String.Empty

        ''' <summary>
        ''' A fresh MACData exists for every transaction; the MAC setter can replace it, including
        ''' with Nothing.
        ''' </summary>
        Private _macData As MACData = New MACData()
		
		''' <summary>
		''' Has no initializer, so SurChargeAmount is Nothing until assigned, unlike the string
		''' fields that start as String.Empty.
		''' </summary>
		Private _surCharge_Amount As String
		
		Private _command As TransactionCommand
		
		''' <summary>
		''' Chains to a customer-initiated SALE with UNKNOWN payment type and zero amount, then sets
		''' the prompt index to 1 and keeps the raw packet. The chained call must come first in a
		''' Visual Basic constructor, so these assignments follow it.
		''' </summary>
		Protected Friend Sub New(ByVal trackDataPacket As String)
			Me.New(True, PaymentType.UNKNOWN, 0, TransactionCommand.SALE)
			_nextPromptIndex = 1
			_trackDataPacket = trackDataPacket
		End Sub
		
		''' <summary>
		''' Uses CREDIT as the payment type.
		''' </summary>
		Protected Friend Sub New(ByVal isCustomerInitiated As Boolean, ByVal totalAmount As Decimal, ByVal command As TransactionCommand)
			Me.New(isCustomerInitiated, PaymentType.CREDIT, totalAmount, command)
		End Sub
		
		''' <summary>
		''' Every other constructor ends here. It starts Amount and OriginalAmount at the same
		''' total, with status InProcess and prompts not complete.
		''' </summary>
		Protected Friend Sub New(ByVal isCustomerInitiated As Boolean, ByVal paymentType As PaymentType, ByVal totalAmount As Decimal, ByVal command As TransactionCommand)
            _isCustInit = isCustomerInitiated
            _paymentType = paymentType
            _amount = totalAmount
			_origAmount = totalAmount
            _otherFields = New Dictionary(Of String, String)

            _isComplete = False
			_txStatus = DeviceTransactionStatus.InProcess
			_command = command
		End Sub
		
		Public ReadOnly Property IsCustomerInitiated() As Boolean
			Get
				Return _isCustInit
			End Get
		End Property
		
		Public Property PaymentType() As PaymentType
			Get
				Return _paymentType
			End Get
			Set(ByVal Value As PaymentType)
				_paymentType = value
			End Set
		End Property
		
		Public Property NextPromptIndex() As Integer
			Get
				Return _nextPromptIndex
			End Get
			Set(ByVal Value As Integer)
				_nextPromptIndex = Value
			End Set
		End Property
		
		Public Property PromptsComplete() As Boolean
			Get
				Return _isComplete
			End Get
			Set(ByVal Value As Boolean)
				_isComplete = Value
			End Set
		End Property
		
		Public Property TransactionStatus() As DeviceTransactionStatus
			Get
				Return _txStatus
			End Get
			Set(ByVal Value As DeviceTransactionStatus)
				_txStatus = Value
			End Set
		End Property
		
		Public Property IsAmountOK() As Boolean
			Get
				Return _isAmountOK
			End Get
			Set(ByVal Set_Value As Boolean)
				_isAmountOK = Set_Value
			End Set
		End Property
		
		Public Property TrackData() As String
			Get
				Return _trackData
			End Get
            Set(ByVal value As String)
                _trackData = value
            End Set
		End Property
		
        Public Property Track1() As String
            Get
                Return _track1
            End Get
            Set(ByVal Value As String)
                _track1 = Value
            End Set
        End Property

        Public Property Track2() As String
            Get
                Return _track2
            End Get
            Set(ByVal Value As String)
                _track2 = Value
            End Set
        End Property

		Public Property MICRData() As String
			Get
				Return _micrData
			End Get
            Set(ByVal value As String)
                _micrData = value
            End Set
		End Property
		
		Public Property CardHolderName() As String
			Get
				Return _cardHolderName
			End Get
            Set(ByVal value As String)
                _cardHolderName = value
            End Set
		End Property
		
		Public Property CardNumber() As String
			Get
				Return _cardNumber
			End Get
            Set(ByVal Set_Value As String)
                _cardNumber = Set_Value
            End Set
		End Property
		
        Public Property ExpirationMonth() As Integer
            Get
                Return _expMonth
            End Get
            Set(ByVal Set_Value As Integer)
                _expMonth = Set_Value
            End Set
        End Property

        Public Property ExpirationYear() As Integer
            Get
                Return _expYear
            End Get
            Set(ByVal Set_Value As Integer)
                _expYear = Set_Value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return _amount
            End Get
            Set(ByVal Value As Decimal)
                _amount = Value
            End Set
        End Property
		
		Public Property SurChargeAmount() As String
			Get
				Return _surCharge_Amount
			End Get
			Set(ByVal Value As String)
				_surCharge_Amount = Value
			End Set
		End Property
		
		Public ReadOnly Property OriginalAmount() As Decimal
			Get
				Return _origAmount
			End Get
		End Property
		
		Public Property PinBlock() As String
			Get
				Return _pinBlock
			End Get
            Set(ByVal set_value As String)
                _pinBlock = set_value
            End Set
		End Property
		
		Public Property KSN() As String
			Get
				Return _ksn
			End Get
			Set(ByVal set_value As String)
				_ksn = set_value
			End Set
		End Property
		
        ''' <summary>
        ''' Setting this also adds the cashback to Amount, in place of any cashback set before. For
        ''' example, a 20.00 total with 10.00 cashback gives Amount 30.00, while OriginalAmount stays
        ''' 20.00.
        ''' </summary>
        Public Property CashBackAmount() As Decimal
            Get
                Return _cashbackAmount
            End Get
            Set(ByVal set_value As Decimal)
                _amount -= _cashbackAmount
                _cashbackAmount = set_value
                _amount += _cashbackAmount
            End Set
        End Property

        ''' <summary>
        ''' Works like CashBackAmount: it removes the old tip and adds the new one. With a 20.00
        ''' total, 10.00 cashback and a 5.00 tip, Amount is 35.00; changing the tip to 3.00 gives 35
        ''' - 5 + 3 = 33.00. Cashback stays included, so Amount equals OriginalAmount plus the tip
        ''' only when no cashback is set. Assigning Amount directly replaces the total, and a later
        ''' tip change subtracts the old tip from that new value.
        ''' </summary>
        Public Property TipAmount() As Decimal
            Get
                Return _tipAmount
            End Get
            Set(ByVal set_val As Decimal)
                _amount -= _tipAmount
                _tipAmount = set_val
                ' increment _amount field, so that _amount = tipAmount + origAmount
                _amount += _tipAmount
            End Set
        End Property
		
		Public Property SignatureData() As String
			Get
				Return _sigData
			End Get
            Set(ByVal set_value As String)
                _sigData = set_value

            End Set
		End Property
		
		Public Property AllowPaymentTypeSelection() As Boolean
			Get
				Return _allowPmtSel
			End Get
			Set(ByVal value As Boolean)
				_allowPmtSel = value
			End Set
		End Property
		
		Public Property DeviceChangedPaymentType() As Boolean
			Get
				Return _deviceChangedPmtType
			End Get
			Set(ByVal value As Boolean)
				_deviceChangedPmtType = value
			End Set
		End Property
		
		Public Property Command() As TransactionCommand
			Get
				Return _command
			End Get
			Set(ByVal Set_Value As TransactionCommand)
				_command = Set_Value
			End Set
		End Property
		
		''' <summary>
		''' Returns the live dictionary, so callers add or change entries directly rather than
		''' through a setter.
		''' </summary>
		Public ReadOnly Property OtherFields() As Dictionary(Of String, String)
			Get
				Return _otherFields
			End Get
		End Property
		
		''' <summary>
		''' Holds the packet given to the track-data constructor; the other constructors leave it as
		''' String.Empty.
		''' </summary>
		Public ReadOnly Property TrackDataPacket() As String
			Get
				Return _trackDataPacket
			End Get
		End Property
		
		Public Property MAC() As MACData
			Get
				Return _macData
			End Get
			Set(ByVal Set_Value As MACData)
                _macData = Set_Value
			End Set
		End Property
	End Class
	
	Public Class PaymentTransaction
		
	End Class
End Namespace
