' Writes tab-separated log entries to SIMEvent.log in the application base folder, and replaces
' the contents of account, key, PIN, expiry, track and similar fields in request text with
' asterisks. Each LogText call opens the file and filters the entry by comparing its level with
' LoggingLevel. When the file has grown past MaxLogSize million bytes, the call first rolls it
' over to a timestamped copy, then writes and closes the file. Both properties are module-wide
' state read on every call, so a change applies from the next entry. MaskRequest keeps no state:
' it masks through the XML DOM, switches to string offsets for malformed text, then runs fixed
' string passes over a list of tags.
Imports System.Threading
Imports System.IO
Imports System.Runtime.CompilerServices
Namespace SIM
    Module objLog

        '-------------------------------------------------------------------------------
        'The following code deals with logging the requests and responses that pass
        'through this application
        '-------------------------------------------------------------------------------

        Public Const DEBUG = 2
        ''' <summary>
        ''' These constants serve as the type that picks the label and as the level that LogText
        ''' filters on. A lower number is more severe, and an entry is written when its level is at
        ''' or below the threshold that LoggingLevel maps to.
        ''' </summary>
        Public Const INFO = 1
        Public Const ERRLOG = 0

        ''' <summary>
        ''' A value of 0 turns logging off. A value of 1 keeps only ERRLOG entries, 2 adds INFO, and
        ''' 3, the default, adds DEBUG. Any other value opens and closes the file without writing
        ''' anything.
        ''' </summary>
        Private m_LoggingLevel As Integer = 3

        Public Property LoggingLevel() As Integer
            Get
                Return m_LoggingLevel
            End Get
            Set(ByVal value As Integer)
                m_LoggingLevel = value
            End Set
        End Property

        ''' <summary>
        ''' This is the rollover threshold in millions of bytes, compared as MaxLogSize * 1000000
        ''' with the file length. The default of 3 rolls the file once it passes 3,000,000 bytes.
        ''' </summary>
        Private m_MaxLogSize As Integer = 3

        Public Property MaxLogSize() As Integer
            Get
                Return m_MaxLogSize
            End Get
            Set(ByVal value As Integer)
                m_MaxLogSize = value
            End Set
        End Property

        'Method for logging to a text file
        <MethodImpl(MethodImplOptions.Synchronized)>
        Public Sub LogText(ByVal procedure As String, ByVal type As Integer, ByVal level As Integer, ByVal [statement] As String)
            ' The type argument picks only the label, and the level argument alone decides whether
            ' the entry is written. The Synchronized attribute makes every call take a lock on the
            ' module's type, so concurrent callers open, write and close the file one at a time.
            Dim logType As String
            Dim LOG_FILE_NAME As String = "SIMEvent.log"
            Dim logFileSize As Long
            Dim fi As FileInfo
            Dim pathString As String = AppDomain.CurrentDomain.BaseDirectory()
            Dim logFileWriter As StreamWriter = Nothing
            fi = New FileInfo(pathString & LOG_FILE_NAME)

            ' CR-LF pairs are removed so an entry stays on one line, while a lone CR or LF is
            ' kept. The statement must not be Nothing, because this runs before the Try block.
            [statement] = [statement].Replace(vbCrLf, "")

            ' An unknown type value is labelled Error, and the label has no effect on filtering.
            Select Case type
                Case objLog.ERRLOG
                    logType = "Error"
                Case objLog.INFO
                    logType = "Info"
                Case objLog.DEBUG
                    logType = "Debug"
                Case Else
                    logType = "Error"
            End Select

            Try
                ' With logging off, no file is created or opened, and Case 0 below returns before
                ' the writer is used.
                If Not File.Exists(pathString & LOG_FILE_NAME) Then
                    If m_LoggingLevel <> 0 Then
                        logFileWriter = File.CreateText(pathString & LOG_FILE_NAME)
                    End If
                Else
                    If m_LoggingLevel <> 0 Then
                        logFileSize = fi.Length
                        ' Example: with MaxLogSize at 3, a file of 3,000,001 bytes is rolled over,
                        ' while one of exactly 3,000,000 bytes is appended to.
                        If logFileSize > (MaxLogSize * 1000000) Then
                            ' The copy's name is SIMEvent.log followed by a dot, the year, a
                            ' two-digit month and day, another dot, and a two-digit hour, minute
                            ' and second.
                            Dim sFilename As String = LOG_FILE_NAME & "." & DateTime.Now.Year & DateTime.Now.Month.ToString.PadLeft(2, "0"c) & DateTime.Now.Day.ToString.PadLeft(2, "0"c) & "." & DateTime.Now.Hour.ToString.PadLeft(2, "0"c) & DateTime.Now.Minute.ToString.PadLeft(2, "0"c) & DateTime.Now.Second.ToString.PadLeft(2, "0"c)
                            File.Copy(pathString & LOG_FILE_NAME, pathString & sFilename)
                            ' Copying, deleting and recreating the file leaves the active log name
                            ' unchanged and starts it empty.
                            File.Delete(pathString & LOG_FILE_NAME)
                            logFileWriter = File.CreateText(pathString & LOG_FILE_NAME)
                        Else
                            logFileWriter = File.AppendText(pathString & LOG_FILE_NAME)
                        End If
                    End If
                End If

                ' Procedure names shorter than 8 characters are padded with spaces to line up the
                ' columns, and longer names are kept whole.
                procedure = procedure.PadRight(8)

                ' Each line written is the timestamp from Now, the managed thread id in brackets,
                ' the label, the padded procedure, an empty column and the statement, separated by
                ' tabs. Example: at LoggingLevel 2, a DEBUG call takes the Else branch and closes
                ' the writer with nothing written, while INFO and ERRLOG calls are written.
                Select Case m_LoggingLevel
                    Case 0
                        ' This returns from inside the Try with no writer to close, since level 0
                        ' never opened one.
                        Exit Sub
                    Case 1
                        If level <= objLog.ERRLOG Then
                            logFileWriter.WriteLine(Now & "" & vbTab & "[" & Thread.CurrentThread.ManagedThreadId & "]" & vbTab & logType & vbTab & procedure & vbTab & vbTab & [statement])
                        Else
                            logFileWriter.Close()
                            Exit Sub
                        End If
                    Case 2
                        If level <= objLog.INFO Then
                            logFileWriter.WriteLine(Now & "" & vbTab & "[" & Thread.CurrentThread.ManagedThreadId & "]" & vbTab & logType & vbTab & procedure & vbTab & vbTab & [statement])
                        Else
                            logFileWriter.Close()
                            Exit Sub
                        End If
                    Case 3
                        If level <= objLog.DEBUG Then
                            logFileWriter.WriteLine(Now & "" & vbTab & "[" & Thread.CurrentThread.ManagedThreadId & "]" & vbTab & logType & vbTab & procedure & vbTab & vbTab & [statement])
                        Else
                            logFileWriter.Close()
                            Exit Sub
                        End If
                End Select

                ' The file is closed here after a write in Cases 1 to 3, or with nothing written
                ' when LoggingLevel is outside 0 to 3.
                logFileWriter.Close()
            Catch ex As Exception
                ' A writer left open by a failed write is closed, so the next call can reopen the
                ' file.
                Try
                    If logFileWriter IsNot Nothing Then logFileWriter.Close()
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Returns the request with field contents replaced by asterisks; account numbers keep some
        ''' leading and trailing characters. The request must not be Nothing, because the string
        ''' passes below call IndexOf on it outside any Try.
        ''' </summary>
        Public Function MaskRequest(ByVal request As String) As String
            Dim endIndex As Integer
            Dim startIndex As Integer = 0
            endIndex = 0
            Dim fieldData As String = String.Empty

            Dim value As String = request
            Dim xmlVal As New System.Xml.XmlDocument
            ' With no resolver, DTD and external entity references in the request are not fetched
            ' during parsing.
            xmlVal.XmlResolver = Nothing

            Dim xmlN As System.Xml.XmlNode
            Dim xmlList As System.Xml.XmlNodeList

            Try
                xmlVal.LoadXml(value)
                xmlN = xmlVal.FirstChild

                ' A path starting with '//' searches the whole document, so every DEVICEKEY
                ' element is masked wherever it sits, not only below xmlN.
                xmlList = xmlN.SelectNodes("//DEVICEKEY")
                For Each xmlChildNode As System.Xml.XmlNode In xmlList
                    ' Each character of the value becomes an asterisk, so the masked value keeps
                    ' its length.
                    xmlChildNode.InnerText = New String("*"c, xmlChildNode.InnerText.Length)
                Next

                xmlList = xmlN.SelectNodes("//ACCT_NUM")
                For Each xmlChildNode As System.Xml.XmlNode In xmlList

                    Dim MaskEx As String
                    Dim ExpEx As String = String.Empty
                    Dim ReplaceEx As String
                    Dim SubStr As String
                    Dim iChars As Integer = 0

                    SubStr = xmlChildNode.InnerText

                    ' A value that already holds four asterisks in a row is left as it is, so
                    ' masking it again changes nothing.
                    If SubStr.Contains("****") Then
                    Else

                        ' Examples: a 16-character value keeps its first 6 and last 4 characters.
                        ' A 10-character value falls to the next branch and keeps its first 3 and
                        ' last 2. A 6-character value keeps only its first 2.
                        If SubStr.Length > 14 Then
                            MaskEx = "^(.{6}).*(.{4})$"
                            iChars = 10
                        ElseIf SubStr.Length > 7 Then
                            MaskEx = "^(.{3}).*(.{2})$"
                            iChars = 5
                        ElseIf SubStr.Length > 4 Then
                            MaskEx = "^(.{2}).*()$"
                            iChars = 2
                        Else
                            ' For 0 to 4 characters nothing is kept and iChars stays 0, so "1234"
                            ' becomes "****".
                            MaskEx = "^().*()$"
                        End If

                        ' The asterisk count is the length minus the characters kept in the two
                        ' groups, so the output keeps the input's length. For 16 characters this
                        ' gives the first 6, then 6 asterisks, then the last 4.
                        ReplaceEx = "$1" & New String("*"c, SubStr.Length - iChars) & "$2"
                        ExpEx = System.Text.RegularExpressions.Regex.Replace(SubStr, MaskEx, ReplaceEx)

                        xmlChildNode.InnerText = ExpEx
                    End If
                Next
                ' The DOM is serialized back into request, and every later string pass works on
                ' this text. Any exception other than XmlException leaves request exactly as it
                ' was passed in.
                request = xmlVal.InnerXml

            Catch x As System.Xml.XmlException
                ' Fallback for text that is not well-formed XML. The opening tag is 10 characters,
                ' so +16 keeps the first 6 value characters and -4 keeps the last 4. For example,
                ' with the tag at 5 and a 16-digit value, characters 21 to 26 become 6 asterisks.
                ' A value shorter than 10 characters is masked whole.
                If request.IndexOf("<ACCT_NUM>") > 0 Then
                    startIndex = request.IndexOf("<ACCT_NUM>")
                    endIndex = request.IndexOf("</ACCT_NUM>")
                    If endIndex < 0 Then endIndex = request.Length
                    Dim iHead As Integer = 16, iTail As Integer = 4
                    If endIndex - (startIndex + 10) < 10 Then iHead = 10 : iTail = 0
                    fieldData = fieldData.PadLeft(endIndex - iTail - (startIndex + iHead), "*"c)
                    request = request.Remove(startIndex + iHead, endIndex - iTail - (startIndex + iHead))
                    request = request.Insert(startIndex + iHead, fieldData)
                    fieldData = String.Empty
                    startIndex = 0
                    endIndex = 0

                End If
            Catch ex As Exception
            End Try

            ' Each string pass offsets by the length of the opening tag, here 13 for
            ' "<MERCHANTKEY>". fieldData is reset to empty so PadLeft builds a mask of exactly the
            ' removed length. A field with no closing tag is masked to the end of the text.
            If request.IndexOf("<MERCHANTKEY>") > 0 Then

                ' Only the first occurrence of each tag is masked, and a tag at index 0 counts as
                ' absent because of the > 0 test. Example: "<MERCHANTKEY>ABCD</MERCHANTKEY>" at
                ' index 3 gives startIndex 3 and endIndex 20, and four asterisks replace ABCD.
                startIndex = request.IndexOf("<MERCHANTKEY>")
                endIndex = request.IndexOf("</MERCHANTKEY>")
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 13), "*"c)
                request = request.Remove(startIndex + 13, endIndex - (startIndex + 13))
                request = request.Insert(startIndex + 13, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If

            If request.IndexOf("<PIN_BLOCK>") > 0 Then

                ' The PIN_BLOCK opening tag is 11 characters long, so masking starts 11 characters
                ' after startIndex.
                startIndex = request.IndexOf("<PIN_BLOCK>")
                endIndex = request.IndexOf("</PIN_BLOCK>")
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 11), "*"c)
                request = request.Remove(startIndex + 11, endIndex - (startIndex + 11))
                request = request.Insert(startIndex + 11, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If

            If request.IndexOf("<EXP_MONTH>") > 0 Then

                ' Example: "<EXP_MONTH>07</EXP_MONTH>" at index 5 gives a content start of 16 and
                ' endIndex 18, so "07" becomes "**".
                startIndex = request.IndexOf("<EXP_MONTH>")
                endIndex = request.IndexOf("</EXP_MONTH>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 11), "*"c)
                request = request.Remove(startIndex + 11, endIndex - (startIndex + 11))
                request = request.Insert(startIndex + 11, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If

            If request.IndexOf("<USER_PW>") > 0 Then

                ' The USER_PW opening tag is 9 characters long.
                startIndex = request.IndexOf("<USER_PW>")
                endIndex = request.IndexOf("</USER_PW>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 9), "*"c)
                request = request.Remove(startIndex + 9, endIndex - (startIndex + 9))
                request = request.Insert(startIndex + 9, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If
            If request.IndexOf("<EXP_YEAR>") > 0 Then

                ' The EXP_YEAR opening tag is 10 characters long, as is the EXP_DATE tag in the
                ' next pass.
                startIndex = request.IndexOf("<EXP_YEAR>")
                endIndex = request.IndexOf("</EXP_YEAR>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 10), "*"c)
                request = request.Remove(startIndex + 10, endIndex - (startIndex + 10))
                request = request.Insert(startIndex + 10, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If
            If request.IndexOf("<EXP_DATE>") > 0 Then

                startIndex = request.IndexOf("<EXP_DATE>")
                endIndex = request.IndexOf("</EXP_DATE>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 10), "*"c)
                request = request.Remove(startIndex + 10, endIndex - (startIndex + 10))
                request = request.Insert(startIndex + 10, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If
            If request.IndexOf("<KEY_SERIAL_NUM>") > 0 Then

                ' "<KEY_SERIAL_NUM>" never matches inside "<KEY_SERIAL_NUMBER>", because there the
                ' text after NUM is "ER" rather than ">". The two passes therefore mask different
                ' elements, with offsets of 16 and 19.
                startIndex = request.IndexOf("<KEY_SERIAL_NUM>")
                endIndex = request.IndexOf("</KEY_SERIAL_NUM>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 16), "*"c)
                request = request.Remove(startIndex + 16, endIndex - (startIndex + 16))
                request = request.Insert(startIndex + 16, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If

            If request.IndexOf("<KEY_SERIAL_NUMBER>") > 0 Then

                startIndex = request.IndexOf("<KEY_SERIAL_NUMBER>")
                endIndex = request.IndexOf("</KEY_SERIAL_NUMBER>")
                If endIndex < 0 Then endIndex = request.Length

                fieldData = fieldData.PadLeft(endIndex - (startIndex + 19), "*"c)
                request = request.Remove(startIndex + 19, endIndex - (startIndex + 19))
                request = request.Insert(startIndex + 19, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0

            End If

            'Mask Track Data
            If request.IndexOf("<TRACK_DATA>") > 0 Then
                startIndex = request.IndexOf("<TRACK_DATA>")
                ' From this pass on, the closing tag is looked for only after the opening tag. The
                ' TRACK_DATA opening tag is 12 characters long.
                endIndex = request.IndexOf("</TRACK_DATA>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 12), "*"c)
                request = request.Remove(startIndex + 12, endIndex - (startIndex + 12))
                request = request.Insert(startIndex + 12, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            If request.IndexOf("<CVV2>") > 0 Then
                ' The CVV2 opening tag is 6 characters long, so a three-digit value becomes three
                ' asterisks.
                startIndex = request.IndexOf("<CVV2>")
                endIndex = request.IndexOf("</CVV2>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 6), "*"c)
                request = request.Remove(startIndex + 6, endIndex - (startIndex + 6))
                request = request.Insert(startIndex + 6, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            'Updating to stop full capture of MAC
            If request.IndexOf("<MAC_DATA>") > 0 Then
                ' The MAC_DATA opening tag is 10 characters long, and the MAC_BLOCK tag in the
                ' next pass is 11.
                startIndex = request.IndexOf("<MAC_DATA>")
                endIndex = request.IndexOf("</MAC_DATA>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 10), "*"c)
                request = request.Remove(startIndex + 10, endIndex - (startIndex + 10))
                request = request.Insert(startIndex + 10, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If
            If request.IndexOf("<MAC_BLOCK>") > 0 Then
                startIndex = request.IndexOf("<MAC_BLOCK>")
                endIndex = request.IndexOf("</MAC_BLOCK>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 11), "*"c)
                request = request.Remove(startIndex + 11, endIndex - (startIndex + 11))
                request = request.Insert(startIndex + 11, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            If request.IndexOf("<KEY_POINTER>") > 0 Then
                ' The KEY_POINTER opening tag is 13 characters long.
                startIndex = request.IndexOf("<KEY_POINTER>")
                endIndex = request.IndexOf("</KEY_POINTER>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 13), "*"c)
                request = request.Remove(startIndex + 13, endIndex - (startIndex + 13))
                request = request.Insert(startIndex + 13, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            If request.IndexOf("<TAK>") > 0 Then
                ' The TAK and TPK opening tags are each 5 characters long.
                startIndex = request.IndexOf("<TAK>")
                endIndex = request.IndexOf("</TAK>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 5), "*"c)
                request = request.Remove(startIndex + 5, endIndex - (startIndex + 5))
                request = request.Insert(startIndex + 5, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            If request.IndexOf("<TPK>") > 0 Then
                startIndex = request.IndexOf("<TPK>")
                endIndex = request.IndexOf("</TPK>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 5), "*"c)
                request = request.Remove(startIndex + 5, endIndex - (startIndex + 5))
                request = request.Insert(startIndex + 5, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            If request.IndexOf("<DEVICEKEY>") > 0 Then
                ' After a successful XML pass, DEVICEKEY contents are already asterisks, so this
                ' pass changes the text only when parsing failed. In that case only the first
                ' DEVICEKEY element is masked.
                startIndex = request.IndexOf("<DEVICEKEY>")
                endIndex = request.IndexOf("</DEVICEKEY>", startIndex)
                If endIndex < 0 Then endIndex = request.Length
                fieldData = fieldData.PadLeft(endIndex - (startIndex + 11), "*"c)
                request = request.Remove(startIndex + 11, endIndex - (startIndex + 11))
                request = request.Insert(startIndex + 11, fieldData)
                fieldData = String.Empty
                startIndex = 0
                endIndex = 0
            End If

            Return request
        End Function

    End Module
End Namespace
