Imports System.Xml

Namespace SIM.BELTERIX.Utils

    ''' <summary>
    ''' This class provides helper functionalities to fetch data in SIMData.xml.
    ''' </summary>
    Public Class PaywareSTSHelper

        ''' <summary>
        ''' This method fetches the different engine name
        ''' and returns the data in an XML node format.
        ''' </summary>
        ''' <returns>data node</returns>
        Public Shared Function GetSTSData() As XmlNode

            objLog.LogText("GetSTSData", LogLevel.DEBUG_LOG, UILogLevel.UI_LOG_DEBUG, "Enter")

            Dim objNodes As XmlNode = Nothing

            ' Any load or parse failure is logged and swallowed, and the caller then gets Nothing.
            Try
                Dim objDoc As New XmlDocument
                ' The file is read from this assembly's folder, not the working directory, so
                ' SIMData.xml must sit beside the DLL.
                objDoc.Load(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\\" + "SIMData.xml")

                ' Returns only the first PaywareSTS element anywhere in the document, or Nothing
                ' if there is none.
                objNodes = objDoc.SelectSingleNode("//PaywareSTS")

            Catch ex As Exception
                objLog.LogText("GetSTSData", LogLevel.ERROR_LOG, UILogLevel.UI_Log_ERROR, ex.Message)
                objLog.LogText("GetSTSData", LogLevel.ERROR_LOG, UILogLevel.UI_Log_ERROR, ex.StackTrace)
            End Try

            objLog.LogText("GetSTSData", LogLevel.DEBUG_LOG, UILogLevel.UI_LOG_DEBUG, "Exit")

            Return objNodes

        End Function

        ''' <summary>
        ''' This method fetches the different engine capability
        ''' and returns the data as an XML string.
        ''' </summary>
        ''' <returns>XML of the data node</returns>
        Public Shared Function GetEngineCapability(ByVal engineType As Charge.PaymentSoftware) As String

            objLog.LogText("GetEngineCapability", LogLevel.DEBUG_LOG, UILogLevel.UI_LOG_DEBUG, "Enter")

            Dim objNodes As XmlNode = Nothing

            Try
                Dim objDoc As New XmlDocument
                objDoc.Load(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\\" + "SIMData.xml")

                ' Matches on the enum member name, so member Foo finds ID value='Foo', not its
                ' numeric value.
                objNodes = objDoc.SelectSingleNode("//EngineCapability/ID[@value='" & engineType.ToString() & "']")

            Catch ex As Exception
                objLog.LogText("GetEngineCapability", LogLevel.ERROR_LOG, UILogLevel.UI_Log_ERROR, ex.Message)
                objLog.LogText("GetEngineCapability", LogLevel.ERROR_LOG, UILogLevel.UI_Log_ERROR, ex.StackTrace)
            End Try

            objLog.LogText("GetEngineCapability", LogLevel.DEBUG_LOG, UILogLevel.UI_LOG_DEBUG, "Exit")

            ' Nothing is returned both when the file fails to load and when no ID matches, and the
            ' caller cannot tell the two apart.
            If Not objNodes Is Nothing Then
                ' OuterXml includes the ID element itself as well as its children.
                Return objNodes.OuterXml
            End If

            Return Nothing

        End Function

    End Class

End Namespace
