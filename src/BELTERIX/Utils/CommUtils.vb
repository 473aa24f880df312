Namespace SIM.BELTERIX.Utils
    ''' <summary>
    ''' This class contains common communication related function
    ''' used through out the SIM lib.
    ''' </summary>
    Public Class CommUtils

        ''' <summary>
        ''' This function makes a call to the Communication class
        ''' to verify that an Internet connection is available between
        ''' the machine and a given server.
        ''' </summary>
        ''' <param name="serverAddress">Server to verify connection to.</param>
        ''' <returns>True/False</returns>
        Public Shared Function VerifyConnection(ByVal serverAddress As String) As Boolean

            ' A new Communications object is made on every call, and this Shared wrapper keeps no
            ' state between checks.
            Dim objComm As New Communications
            ' The answer comes straight from Communications.VerifyConnection, with no retry added
            ' here.
            Return objComm.VerifyConnection(serverAddress)

        End Function
    End Class

End Namespace
