' Looks up device entries in the same SIMData.xml that Config reads, keyed by the name of a
' Charge.DeviceType value. GetDeviceCapabilityAsNode loads the file and runs the XPath query, and
' GetDeviceDisplayName reads the Name child of that result. GetSupportedDevicesByTable calls
' GetDeviceDisplayName once for each enum value to build a two-column table. Each lookup parses
' the file again, so building the table loads it once per enum member.
Imports System.Xml
Imports System.Reflection

Namespace SIM
    Public MustInherit Class Device

        Public Shared Function GetDeviceCapability(ByVal deviceType As Charge.DeviceType) As String
            objLog.LogText("GetDeviceCapability", objLog.DEBUG, objLog.DEBUG, "Enter")

            Dim resultNode As XmlNode = Nothing
            Try
                Dim xmlDoc As New XmlDocument()
                xmlDoc.Load(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\\" & BELTERIX.Configuration.Config.SIMDATAFILE)
                ' Matches the first ID element directly under a DeviceCapability element whose
                ' value attribute equals deviceType.ToString. For a defined value this is the
                ' member name, so the XML must spell it exactly, case included.
                resultNode = xmlDoc.SelectSingleNode("//DeviceCapability/ID[@value='" & deviceType.ToString & "']")
            Catch ex As Exception
                objLog.LogText("GetDeviceCapability", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("GetDeviceCapability", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)

            End Try

            objLog.LogText("GetDeviceCapability", objLog.DEBUG, objLog.DEBUG, "Exit")
            ' Returns the element's markup with its children, or Nothing when the load fails or no
            ' ID matches.
            If Not resultNode Is Nothing Then
                Return resultNode.OuterXml
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs the same query but returns the element itself, still attached to the document
        ''' loaded for this call, so relative paths such as "Name" work on it. Its log entries carry
        ''' the GetDeviceCapability label.
        ''' </summary>
        Public Shared Function GetDeviceCapabilityAsNode(ByVal deviceType As Charge.DeviceType) As XmlNode
            objLog.LogText("GetDeviceCapability", objLog.DEBUG, objLog.DEBUG, "Enter")

            Dim resultNode As XmlNode = Nothing
            Try
                Dim xmlDoc As New XmlDocument()
                xmlDoc.Load(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\\" & BELTERIX.Configuration.Config.SIMDATAFILE)
                resultNode = xmlDoc.SelectSingleNode("//DeviceCapability/ID[@value='" & deviceType.ToString & "']")
            Catch ex As Exception
                objLog.LogText("GetDeviceCapability", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
                objLog.LogText("GetDeviceCapability", objLog.ERRLOG, objLog.ERRLOG, ex.StackTrace)

            End Try

            objLog.LogText("GetDeviceCapability", objLog.DEBUG, objLog.DEBUG, "Exit")
            If Not resultNode Is Nothing Then
                Return resultNode
            End If
            Return Nothing
        End Function

        Public Shared Function GetDeviceDisplayName(ByVal deviceIndex As Charge.DeviceType) As String
            Dim resultNode As XmlNode
            Dim resultName As String = ""

            resultNode = GetDeviceCapabilityAsNode(deviceIndex)
            Dim deviceNameNode As XmlNode = Nothing

            If Not resultNode Is Nothing Then
                deviceNameNode = resultNode.SelectSingleNode("Name")
            End If
            ' A missing ID or Name element gives Nothing, not the initial empty string. An empty
            ' Name element gives an empty string.
            If Not deviceNameNode Is Nothing Then
                resultName = deviceNameNode.InnerText
            Else
                resultName = Nothing
            End If

            Return resultName
        End Function

        Public Shared Function GetSupportedDevicesByTable() As DataTable
            Dim dt As New DataTable("Temp")
            Try
                dt.Columns.Add("Index", System.Type.GetType("System.Int32"))
                dt.Columns.Add("Display", System.Type.GetType("System.String"))

                Dim dr As DataRow = Nothing
                Dim deviceName As String = Nothing

                ' Adds one row per enum value whose display name is neither Nothing nor empty, so
                ' a device with no entry in the file is left out. Index holds the value's integer.
                ' An exception ends the loop, is logged, and the rows added so far are returned.
                For Each deviceType As Charge.DeviceType In [Enum].GetValues(GetType(Charge.DeviceType))
                    deviceName = GetDeviceDisplayName(deviceType)
                    If Not String.IsNullOrEmpty(deviceName) Then
                        dr = dt.NewRow()
                        dr("Index") = deviceType
                        dr("Display") = deviceName
                        dt.Rows.Add(dr)
                    End If
                Next

            Catch ex As Exception
                objLog.LogText("GetSupportedDevices", objLog.ERRLOG, objLog.ERRLOG, ex.Message)
            End Try

            Return dt

        End Function
    End Class
End Namespace
