' Answers configuration questions by reading SIMData.xml from the folder of the executing
' assembly, and checks card numbers against a fixed list of prefixes. Each lookup loads and parses
' the file again, so nothing is cached and an edit to the file counts from the next call. When the
' file is missing or malformed, objLog gets two error entries, the message and then the stack
' trace. The lookup then gives the same result as a file that lacks the element. The card check
' reads no file and keeps no state.
Imports System.Xml
Imports System.Reflection
Imports System.IO
Namespace SIM.BELTERIX.Configuration
    Friend Class Config


        ''' <summary>
        ''' This is only the file name. Config and Device both join it to the executing assembly's
        ''' folder, so the file must sit next to that assembly.
        ''' </summary>
        Public Const SIMDATAFILE = "SIMData.xml"

        ''' <summary>
        ''' Returns True when at least one VFBrands element exists at any depth, without reading its
        ''' content. If the file fails to load or parse, node stays Nothing and the result is False.
        ''' </summary>
        Friend Shared Function isVFBrands() As Boolean
            Dim node As XmlNode = Nothing

            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\\" & SIMDATAFILE)
                node = xmlDoc.SelectSingleNode("//VFBrands")
            Catch ex As Exception
                objLog.LogText("Config.isVFBrands", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("Config.isVFBrands", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)
            End Try
            Return Not node Is Nothing
        End Function

        ''' <summary>
        ''' Runs the same presence test as isVFBrands, for an NCR element. The Enter, found and Exit
        ''' entries use level DEBUG, which LogText writes only when LoggingLevel is 3.
        ''' </summary>
        Friend Shared Function isNCR() As Boolean
            objLog.LogText("Config.isNCR", objLog.DEBUG, objLog.DEBUG, "Enter")
            Dim node As XmlNode = Nothing

            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\\" & SIMDATAFILE)
                node = xmlDoc.SelectSingleNode("//NCR")
            Catch ex As Exception
                objLog.LogText("Config.isNCR", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("Config.isNCR", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)
            End Try
            If node Is Nothing Then
                objLog.LogText("Config.isNCR", objLog.DEBUG, objLog.DEBUG, "NCR node not found.")
            Else
                objLog.LogText("Config.isNCR", objLog.DEBUG, objLog.DEBUG, "NCR node found.")

            End If

            objLog.LogText("Config.isNCR", objLog.DEBUG, objLog.DEBUG, "Exit")
            Return Not node Is Nothing
        End Function

        Friend Shared Function NCRMSRName() As String
            objLog.LogText("Config.NCRMSRName", objLog.DEBUG, objLog.DEBUG, "Enter")
            Dim node As XmlNode = Nothing
            Dim msrName As String = String.Empty

            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\\" & SIMDATAFILE)
                ' '//NCR//MSR' takes the first MSR element, in document order, that has an NCR
                ' ancestor at any depth.
                node = xmlDoc.SelectSingleNode("//NCR//MSR")
            Catch ex As Exception
                objLog.LogText("Config.NCRMSRName", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("Config.NCRMSRName", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)
            End Try
            If node Is Nothing Then
                objLog.LogText("Config.NCRMSRName", objLog.DEBUG, objLog.DEBUG, "MSR node not found.")
            Else
                objLog.LogText("Config.NCRMSRName", objLog.DEBUG, objLog.DEBUG, "MSR node found.")
            End If
            ' A missing MSR element and a missing name attribute both give String.Empty, never
            ' Nothing, so a caller cannot tell the two cases apart.
            If Not node Is Nothing Then
                node = node.Attributes.GetNamedItem("name")
                If Not node Is Nothing Then
                    msrName = node.InnerText
                End If
            End If
            objLog.LogText("Config.NCRMSRName", objLog.DEBUG, objLog.DEBUG, "Exit")
            Return msrName
        End Function

        Friend Shared Function UnmaskedBinRange(ByVal cardNum As String) As Boolean
            ' The function name serves as the result variable. It is set to False first, so
            ' Nothing, short input or an exception all return False.
            UnmaskedBinRange = False

            Try
                If Not cardNum Is Nothing Then
                    ' The trimmed value needs at least 7 characters, so a bare 6-character prefix
                    ' gives False. Example: " 6275081234567 " trims to 13 characters, its first
                    ' six match the first Case, and the result is True.
                    If cardNum.Trim.Length > 6 Then
                        Select Case cardNum.Trim.Substring(0, 6)
                            Case "627508", "603571", "603225"
                                UnmaskedBinRange = True
                            Case Else
                                UnmaskedBinRange = False
                        End Select
                    End If
                End If
            Catch ex As Exception
                objLog.LogText("UnmaskedBinRange", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("UnmaskedBinRange", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)
            End Try
            Return UnmaskedBinRange
        End Function

    End Class
End Namespace
