' Obtains and holds a license for the add-in through the RLM library. HasLicense is the entry
' point: on its first call it checks the PDM environment, then GetLicense has SetHandle initialise
' RLM from the license file, checks out one license, reads its days to expiry and starts a
' repeating health-check timer. The outcome and any error text are cached in LicChecked,
' LicGranted and LicErrMsg, so later calls reuse them. ReleaseLicense checks the license back in
' using the lic value stored by GetLicense.
Imports System.IO
Imports System.Timers
Imports Reprise
Imports SelnoTix.Shared_Code

Class RepriseLicenseManager
    ''' <summary>
    ''' Interval in minutes; the timer setup multiplies it out, so 60 * 60 * 1000 = 3,600,000 ms,
    ''' one health check an hour.
    ''' </summary>
    Private heartBeatInterval As Integer = 60
    Private appName As String = "selnotix"
    Private appVersion As String = "3.0"

    ''' <summary>
    ''' Set by rlm_init in SetHandle and passed to rlm_checkout and rlm_errstring afterwards.
    ''' </summary>
    Private handle As IntPtr = Nothing
    ''' <summary>
    ''' Set by rlm_checkout in GetLicense; read by the heartbeat and by ReleaseLicense.
    ''' </summary>
    Private lic As IntPtr = Nothing

    Private HeartBeatTimer As System.Timers.Timer

    ''' <summary>
    ''' Set on the first HasLicense call whatever the outcome, so the checkout is attempted once per
    ''' instance and the timer is created at most once.
    ''' </summary>
    Private LicChecked As Boolean = False
    Private LicGranted As Boolean = False
    Private LicErrMsg As String = ""


    '****************************************
    Private Property licFile As String = ""

    ''' <summary>
    ''' Resolved once and cached in licFile. The LICENSES folder under the global parameters path
    ''' wins when the file exists there; otherwise the fixed shared path is used without checking
    ''' it, and SetHandle reports it if missing.
    ''' </summary>
    Private Property LicenseFile As String
        Get
            If Me.licFile = "" Then
                Dim lf As String = Path.Combine(MyMwPdmApi.GlobalParametersPath, "LICENSES", Me.appName & ".lic")
                If File.Exists(lf) Then
                    Me.licFile = lf
                Else
                    Me.licFile = Path.Combine("C:\Program Files (x86)\Common Files\Dalderio\GARVAREN\Shared", Me.appName & ".lic")

                End If
            End If
            Return Me.licFile
        End Get
        Set(value As String)

        End Set
    End Property
    '****************************************

    Friend Sub ReleaseLicense()
        Log.TraceMethodStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
        ' Check-in is attempted only after HasLicense has run the license check.
        If LicChecked And IsNothing(lic) = False Then
            Try
                RLM.rlm_checkin(lic)
            Catch ex As Exception
                Log.WriteError("rlm_checkin exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
            End Try
        End If

        Log.TraceMethodEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())

    End Sub

    Friend Function HasLicense() As Boolean
        Log.TraceMethodStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
        If LicChecked = False Then
            LicChecked = True
            ' A value of "0" takes the 32-bit branch with a fixed error; any other value,
            ' including an empty one, goes on to checkout.
            If MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksIsx64") <> "0" Then
                Dim errMsg As String = ""
                Dim expDays As Integer = 0
                LicGranted = GetLicense(errMsg, expDays)
                If LicGranted Then
                    ' Warns for 1 to 29 days left: 12 shows the box, 30 does not, and 0 (the
                    ' default when the expiry read throws) shows nothing.
                    If expDays > 0 And expDays < 30 Then
                        System.Windows.MessageBox.Show("License for SelnoTix is about to expire.  Days until expiration: " & expDays.ToString())
                    End If
                Else
                    LicErrMsg = "Unable to obtain a license for SelnoTix. " & errMsg
                End If
            Else
                LicGranted = False
                LicErrMsg = "SelnoTix does not support Standalone 32 bit.  Please use Standalone 64 bit."
            End If

        End If

        ' Shown on every call while not granted, including calls that only reuse the cached
        ' failure.
        If LicGranted = False Then
            System.Windows.MessageBox.Show(LicErrMsg)
        End If

        Log.TraceMethodEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString(), LicGranted.ToString())
        Return LicGranted
    End Function

    ''' <summary>
    ''' Resets both ByRef outputs, then returns True only when the handle is set, checkout does not
    ''' throw and the license status is 0.
    ''' </summary>
    Private Function GetLicense(ByRef errMsg As String, ByRef expDays As Integer) As Boolean
        Log.TraceMethodStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
        Log.WriteDebug("License File: " & Me.LicenseFile)

        Dim returnVal As Boolean = True
        errMsg = ""
        expDays = 0

        Dim handleErrMsg As String = ""
        If SetHandle(handleErrMsg) Then
            Try
                ' Requests a count of 1 for appName at appVersion.
                lic = RLM.rlm_checkout(handle, appName, appVersion, 1)
            Catch ex As Exception
                returnVal = False
                errMsg = ex.Message
                Log.WriteError("rlm_checkout exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
            End Try

            If returnVal Then
                Dim stat As Integer = RLM.rlm_license_stat(lic)
                If stat = 0 Then
                    Try
                        expDays = RLM.rlm_license_exp_days(lic)
                    Catch ex As Exception
                        Log.WriteError("rlm_license_exp_days exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
                    End Try
                Else
                    returnVal = False
                    Try
                        ' VB array bounds are inclusive, so this buffer holds 513 bytes for
                        ' rlm_errstring to fill.
                        Dim ustat(512) As Byte
                        errMsg = RLM.marshalToString(RLM.rlm_errstring(lic, handle, ustat))
                    Catch ex As Exception
                        ' If the text cannot be read, the numeric status is kept instead, e.g.
                        ' "RLM STAT: 5" for a status of 5.
                        errMsg = "RLM STAT: " & stat
                        Log.WriteError("marshalToString exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
                    End Try
                End If
            End If

        Else
            returnVal = False
            errMsg = handleErrMsg
        End If

        If returnVal = True Then
            ' Created only on success; AutoReset makes it fire repeatedly, and Elapsed runs on a
            ' thread-pool thread.
            HeartBeatTimer = New System.Timers.Timer
            HeartBeatTimer.Interval = heartBeatInterval * 60 * 1000
            AddHandler HeartBeatTimer.Elapsed, AddressOf HeartBeatTimer_Elapsed
            HeartBeatTimer.AutoReset = True
            HeartBeatTimer.Enabled = True
        End If

        Log.TraceMethodEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString(), returnVal.ToString())
        Return returnVal
    End Function

    Private Sub HeartBeatTimer_Elapsed(source As Object, e As ElapsedEventArgs)
        Log.TraceMethodStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
        Try
            ' The return value is discarded; exceptions are logged so a failed call does not stop
            ' later ticks.
            RLM.rlm_get_attr_health(Me.lic)
        Catch ex As Exception
            Log.WriteError("rlm_get_attr_health exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
        End Try

        Log.TraceMethodEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
    End Sub

    Private Function SetHandle(ByRef errMsg As String) As Boolean
        Log.TraceMethodStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())

        Dim returnVal As Boolean = True
        errMsg = ""
        ' Checking first lets a missing file give a plain message instead of an RLM status.
        If File.Exists(Me.LicenseFile) Then
            Log.WriteDebug("About to retrieve rlm handle...")
            Try
                handle = RLM.rlm_init(Me.LicenseFile, ".", Nothing)
            Catch ex As Exception
                returnVal = False
                errMsg = ex.Message
                Log.WriteError("rlm_init exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
            End Try

            If returnVal Then
                ' A nonzero status means initialisation failed even though a handle was returned;
                ' GetLicense then skips checkout.
                Dim stat As Integer = RLM.rlm_stat(handle)
                If stat <> 0 Then
                    returnVal = False
                    Try
                        errMsg = RLM.marshalToString(handle)
                    Catch ex As Exception
                        errMsg = ex.Message
                        Log.WriteError("marshalToString exception", ex, Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString())
                    End Try
                End If
            End If
        Else
            returnVal = False
            errMsg = "License file does not exist."
        End If

        Log.TraceMethodEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString(), returnVal.ToString())
        Return returnVal
    End Function

End Class
