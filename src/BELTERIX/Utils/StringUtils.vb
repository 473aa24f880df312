Namespace SIM.BELTERIX.Utils

    ''' <summary>
    ''' Framing helpers shared by the pad handlers, the card readers and the modem.
    ''' </summary>
    Public Class StringUtils

        ''' <summary>
        ''' The control characters of the pad frames. SYN is the start byte the MX frames and their
        ''' reply patterns use, the same byte as STX.
        ''' </summary>
        Public Class CharConstants
            Public Const STX As String = ChrW(2)
            Public Const ETX As String = ChrW(3)
            Public Const EOT As String = ChrW(4)
            Public Const ACK As String = ChrW(6)
            Public Const NAK As String = ChrW(&H15)
            Public Const SYN As String = STX
            Public Const [SUB] As String = ChrW(&H1A)
            Public Const FS As String = ChrW(&H1C)
        End Class

        ''' <summary>
        ''' The LRC of a frame: every character after the first (start) byte, XORed together.
        ''' </summary>
        Public Shared Function GetLRC(ByVal frame As String) As String
            If String.IsNullOrEmpty(frame) Then Return String.Empty
            Dim lrc As Integer = 0
            For i As Integer = 1 To frame.Length - 1
                lrc = lrc Xor AscW(frame.Chars(i))
            Next
            Return ChrW(lrc)
        End Function

        ''' <summary>
        ''' The frame with its LRC appended.
        ''' </summary>
        Public Shared Function AddLRC(ByVal frame As String) As String
            Return frame & GetLRC(frame)
        End Function

        ''' <summary>
        ''' A ValueLink account is the clean card number of its Track II: the digits before the
        ''' separator, without the extra digits added after the 16th.
        ''' </summary>
        Public Shared Function BuildValuelinkAcctNum(ByVal track As String) As String
            Dim account As String = System.Text.RegularExpressions.Regex.Match(track, "\d+").Value
            If account.Length > 16 Then account = account.Substring(0, 16)
            Return account
        End Function

    End Class

    ''' <summary>
    ''' The modem's control characters.
    ''' </summary>
    Friend Class ControlChars
        Public Const Stx As String = ChrW(2), Etx As String = ChrW(3), Eot As String = ChrW(4), Enq As String = ChrW(5)
        Public Const Ack As String = ChrW(6), Nak As String = ChrW(&H15), Cr As String = vbCr, CrLf As String = vbCrLf
    End Class

End Namespace
