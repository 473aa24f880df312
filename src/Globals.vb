' Keeps one process-wide error code, starting at 0, and one error description, starting empty, as
' module properties that any code in SIM can read or set. Nothing here clears or checks them.
Namespace SIM
    Module Globals

        Dim m_ErrorDesc As String = String.Empty
        Dim m_ErrorCode As Integer = 0

        Property g_ErrorCode() As Integer
            Get
                Return m_ErrorCode
            End Get
            Set(ByVal Value As Integer)
                m_ErrorCode = Value
            End Set
        End Property

        Property g_ErrorDesc() As String
            Get
                Return m_ErrorDesc
            End Get
            Set(ByVal Value As String)
                m_ErrorDesc = Value
            End Set
        End Property

    End Module
End Namespace
