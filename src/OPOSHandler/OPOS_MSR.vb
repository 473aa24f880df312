Imports System.Reflection

Namespace SIM.OPOSHandler

    ''' <summary>
    ''' Drives an OPOS magnetic-stripe reader through the OPOS MSR control, created late bound with
    ''' CreateObject("OPOS.MSR"). ActivateMSR opens DeviceName, claims the reader and enables it and
    ''' its data events; a swipe then raises CardSwipe, a read error SwipeError, and no swipe within
    ''' TimeOut seconds SwipeTimout (the reader stays claimed and enabled). DeactivateMSR releases and
    ''' closes it, raising SwipeCancel if a swipe was still awaited.
    ''' </summary>
    Friend Class OPOS_MSR
        Inherits OPOSHandlerBase
        Implements OPOS_IMSRSupport

        ''' <summary>
        ''' SwipeTimout is raised on a thread-pool thread from the timer, not on the caller's
        ''' thread.
        ''' </summary>
        Friend Event SwipeError() Implements OPOS_IMSRSupport.SwipeError
        Friend Event SwipeTimout() Implements OPOS_IMSRSupport.SwipeTimout
        Friend Event SwipeCancel() Implements OPOS_IMSRSupport.SwipeCancel
        Friend Event CardSwipe(ByVal vals As Hashtable) Implements OPOS_IMSRSupport.CardSwipe

        ''' <summary>
        ''' Created once and reused across activations, so the handlers are attached only once.
        ''' </summary>
        Private m_MSR As Object
        ''' <summary>
        ''' Set only after Open and ClaimDevice both succeed. Later activations skip both steps and
        ''' only re-enable the reader.
        ''' </summary>
        Private m_Claimed As Boolean
        ''' <summary>
        ''' Non-Nothing exactly while a swipe is awaited. StopTimer takes it atomically, so only one
        ''' of swipe, error, timeout or deactivate acts on the wait.
        ''' </summary>
        Private m_Timer As System.Threading.Timer

        Friend Function ActivateMSR(ByVal argList As Hashtable) As Result Implements OPOS_IMSRSupport.ActivateMSR
            Dim rc As Integer
            Try
                If m_MSR Is Nothing Then
                    m_MSR = CreateObject("OPOS.MSR")
                    ' The control is late bound, so its events are joined by name.
                    AddControlHandler("DataEvent", "MSR_DataEvent")
                    AddControlHandler("ErrorEvent", "MSR_ErrorEvent")
                End If

                If Not m_Claimed Then
                    rc = m_MSR.Open(DeviceName)
                    If rc <> OPOS_SUCCESS Then Return Failed("Open " & DeviceName, rc)
                    ' Waits up to 1000 ms for the claim. On failure the device is closed so the
                    ' next activation can open it again.
                    rc = m_MSR.ClaimDevice(1000)
                    If rc <> OPOS_SUCCESS Then
                        m_MSR.Close()
                        Return Failed("ClaimDevice", rc)
                    End If
                    m_Claimed = True
                End If

                m_MSR.DeviceEnabled = True
                ' ResultCode reports the outcome of the last property set, so it is checked after
                ' each one.
                If m_MSR.ResultCode <> OPOS_SUCCESS Then Return Failed("DeviceEnabled", m_MSR.ResultCode)
                m_MSR.DataEventEnabled = True
                If m_MSR.ResultCode <> OPOS_SUCCESS Then Return Failed("DataEventEnabled", m_MSR.ResultCode)

                ' TimeOut is in seconds; none or 0 waits 10 seconds, as Charge does.
                Dim seconds As Integer = CInt(Val(TimeOut))
                If seconds <= 0 Then seconds = 10
                StopTimer()
                ' A period of Infinite makes the timer fire once.
                m_Timer = New System.Threading.Timer(AddressOf SwipeTimedOut, Nothing, seconds * 1000, System.Threading.Timeout.Infinite)
                Return New Result(True, Result.RStatus.OK)
            Catch ex As Exception
                Return Failed(ex.Message, OPOS_E_FAILURE)
            End Try
        End Function

        Friend Function DeactivateMSR(ByVal argList As Hashtable) As Result Implements OPOS_IMSRSupport.DeactivateMSR
            ' The wait is captured before release so that SwipeCancel is raised only when a swipe
            ' was still awaited.
            Dim wasWaiting As Boolean = StopTimer()
            Try
                If m_Claimed Then
                    ' Cleared before the calls, so if one throws, the next ActivateMSR opens and
                    ' claims again.
                    m_Claimed = False
                    m_MSR.DataEventEnabled = False
                    m_MSR.DeviceEnabled = False
                    m_MSR.ReleaseDevice()
                    m_MSR.Close()
                End If
            Catch ex As Exception
                Return Failed(ex.Message, OPOS_E_FAILURE)
            End Try
            If wasWaiting Then RaiseEvent SwipeCancel()
            Return New Result(True, Result.RStatus.OK)
        End Function

        Private Sub MSR_DataEvent(ByVal Status As Integer)
            ' Stopping the timer first keeps a timeout from firing after this swipe.
            StopTimer()
            Dim vals As New Hashtable
            Dim track1 As String = m_MSR.Track1Data
            Dim expDate As String = m_MSR.ExpirationDate
            ' Takes the Track 1 field between the first two carets; "B123^DOE/J^2512" gives
            ' "DOE/J". Without two carets, MEMBER is empty.
            Dim member As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(track1, "\^(?<member>[^\^]+)\^")
            vals.Add("MEMBER", If(member.Success, member.Groups("member").Value, String.Empty))
            vals.Add("TRACKII", CStr(m_MSR.Track2Data))
            vals.Add("ACCOUNT", CStr(m_MSR.AccountNumber))
            ' OPOS gives YYMM; the callers take MMYY.
            vals.Add("EXPDATE", If(expDate.Length = 4, expDate.Substring(2) & expDate.Substring(0, 2), expDate))
            RaiseEvent CardSwipe(vals)
        End Sub

        Private Sub MSR_ErrorEvent(ByVal ResultCode As Integer, ByVal ResultCodeExtended As Integer, ByVal ErrorLocus As Integer, ByRef ErrorResponse As Integer)
            StopTimer()
            ' Uses the same code as Failed, so callers see a read error and a setup failure alike.
            g_ErrorCode = 20
            g_ErrorDesc = "Card read error"
            objLog.LogText("OPOS_MSR.ErrorEvent", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, "OPOS result code " & ResultCode & ", extended " & ResultCodeExtended)
            ' 12 is OPOS_ER_CLEAR: the bad read is thrown away.
            ErrorResponse = 12
            RaiseEvent SwipeError()
        End Sub

        Private Sub SwipeTimedOut(ByVal state As Object)
            ' A False result means a swipe, error or deactivation already ended the wait, so
            ' nothing more is done.
            If Not StopTimer() Then Return
            Try
                ' Errors are ignored because the reader may already be released or closed.
                m_MSR.DataEventEnabled = False
            Catch ex As Exception
            End Try
            g_ErrorCode = 36
            g_ErrorDesc = "Timeout waiting for swipe"
            RaiseEvent SwipeTimout()
        End Sub

        ''' <summary>Ends the wait for a swipe; True if one was running.</summary>
        Private Function StopTimer() As Boolean
            Dim t As System.Threading.Timer = System.Threading.Interlocked.Exchange(m_Timer, Nothing)
            If t Is Nothing Then Return False
            t.Dispose()
            Return True
        End Function

        Private Sub AddControlHandler(ByVal eventName As String, ByVal handlerName As String)
            Dim ev As EventInfo = m_MSR.GetType().GetEvent(eventName)
            ' The handler is looked up as a private instance method by name. Its parameters must
            ' match the control's event delegate, or CreateDelegate throws.
            Dim handler As MethodInfo = Me.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic)
            ev.AddEventHandler(m_MSR, [Delegate].CreateDelegate(ev.EventHandlerType, Me, handler))
        End Sub

        Private Function Failed(ByVal what As String, ByVal rc As Integer) As Result
            ' Always logs under ActivateMSR's name, even when DeactivateMSR calls it.
            g_ErrorCode = 20
            g_ErrorDesc = "OPOS MSR: " & what & " failed (" & rc & ")"
            objLog.LogText("OPOS_MSR.ActivateMSR", LOG_DEBUG_ERROR, Log.TraceLevel.TraceErrors, g_ErrorDesc)
            Return New Result(False, Result.RStatus.GENERAL_ERROR, g_ErrorDesc)
        End Function

    End Class

End Namespace
