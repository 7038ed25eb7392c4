' A notice dialog warning that an action will create an unmanaged configuration with the given
' name. It lists the allowed configuration names from the CONFIGURATION_NAME option list. The
' constructor stores the name and reads SAVE_CONFIGURATIONS_LIKE_MODE. Loaded then fills the
' label, replaces the option label text when that mode is "1", and fills the list. OK only closes
' the window and returns no result, and the window position is restored on load and saved on
' close.
Imports System.Windows
Imports SharedCode
Public Class ConfigError
    Private Property ConfigName As String = ""
    Private Property ConfigOnlyLikeOpt As Boolean = True
    Private Property _listConfigOpts As List(Of String)
    ''' <summary>
    ''' Fetches the option list on first access and caches it for the window's lifetime. The fetch
    ''' is repeated only while the cached value is still Nothing.
    ''' </summary>
    Private ReadOnly Property ListConfigOpts As List(Of String)
        Get
            If IsNothing(_listConfigOpts) Then
                Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
                _listConfigOpts = MyMwPdmApi.GetOptionList("CONFIGURATION_NAME")
                Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
            End If
            Return _listConfigOpts
        End Get
    End Property
    Sub New(ByVal cName As String)
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, cName)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ConfigName = cName
        ' Only the exact value "1" turns the flag off. Any other value, including an empty one,
        ' keeps the default True.
        If MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_LIKE_MODE") = "1" Then
            ConfigOnlyLikeOpt = False
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, cName)
    End Sub

    Private Sub ConfigError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        lblConfig.Text = "ATTENTION! This action will create an unmanaged configuration (" & ConfigName & ")"
        If Not ConfigOnlyLikeOpt Then
            lblOption.Text = ("Allowed Configurations cannot be like")
        End If
        For Each opt As String In ListConfigOpts
            lstOptions.Items.Add(opt)
        Next
        ' The position is restored after the label and list have been filled.
        WinPositions.LoadWindowPosition(Me)
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Me.Close()
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub ConfigError_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        WinPositions.SaveWindowPosition(Me)
    End Sub
End Class
