' Tests whether a string matches a regular expression through
' System.Text.RegularExpressions.Regex. Private constants give the defaults for the optional case,
' global and multiline flags. The single Test method turns these flags into RegexOptions.
Imports System.Text

Namespace SIM
    Class RegExp
        Private Const CON_DEFAULT_IGNORECASE As Boolean = True
        Private Const CON_DEFAULT_GLOBAL As Boolean = True
        Private Const CON_DEFAULT_MULTILINE As Boolean = True
        Private Const CON_DEFAULT_MULTIPARSE As Boolean = False

        ''' <summary>
        ''' string regular expression matching
        ''' </summary>
        ''' <param name="szString">search string</param>
        ''' <param name="szExpression">reg expression</param>
        ''' <returns>boolean</returns>
        ''' <remarks>string regular expression matching</remarks>
        Public Function Test(ByVal szString As String, ByVal szExpression As String, _
                      Optional ByVal blnIgnoreCase As Boolean = CON_DEFAULT_IGNORECASE, _
                      Optional ByVal blnGlobal As Boolean = CON_DEFAULT_GLOBAL, _
                      Optional ByVal blnMultiLine As Boolean = CON_DEFAULT_MULTILINE) As Boolean


            ' A new Regex is built on every call, and RightToLeft is always set. Multiline makes ^
            ' and $ match at each line break. A malformed pattern makes the constructor throw
            ' ArgumentException.
            Dim objReg As New System.Text.RegularExpressions.Regex(szExpression, System.Text.RegularExpressions.RegexOptions.RightToLeft Or If(blnMultiLine, System.Text.RegularExpressions.RegexOptions.Multiline, System.Text.RegularExpressions.RegexOptions.None) Or If(blnIgnoreCase, System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None))
            Dim blnReturn As Boolean

            ' The result is True when any match is found; a Nothing input string makes IsMatch
            ' throw ArgumentNullException.
            blnReturn = objReg.IsMatch(szString)
            objReg = Nothing

            'return status
            Return blnReturn
        End Function
    End Class
End Namespace
