' A two-button confirmation dialog. The constructor sets the title and message and can replace
' either button caption. OK sets ReturnSelection to 1 before closing, while Cancel or any other
' close leaves it at 0, so the caller reads ReturnSelection once the window has closed. On load
' the two buttons are given the same width, and the window position is restored on load and saved
' on close.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports SharedCode

Public Class ConfirmationBox
    ''' <summary>
    ''' 0 means any close other than OK, and 1 means OK was pressed.
    ''' </summary>
    Private _ReturnSelection As Short = 0
    Public Property ReturnSelection As Short
        Get
            Return _ReturnSelection
        End Get
        Set(ByVal value As Short)
            _ReturnSelection = value
        End Set
    End Property

    Sub New(ByVal Title As String,
            ByVal Message As String,
            Optional ByVal OkButtonMessage As String = "",
            Optional ByVal CancelButtonMessage As String = "")

        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, Title & "|" & Message & "|" & OkButtonMessage & "|" & CancelButtonMessage)
        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = Title
        txtMsg.Text = Message
        ' An empty caption keeps the button text defined in the window's markup.
        If OkButtonMessage <> "" Then btnOK.Content = OkButtonMessage
        If CancelButtonMessage <> "" Then btnCancel.Content = CancelButtonMessage
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, Title & "|" & Message & "|" & OkButtonMessage & "|" & CancelButtonMessage)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Set before Close so the value is already in place when the caller resumes after the
        ' dialog closes.
        ReturnSelection = 1
        Me.Close()
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Me.Close()
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub ConfirmationBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim BtnWidth As Double
        ' Both buttons take the larger of the two widths. For example, an OK width of 75 and a
        ' Cancel width of 90 give both buttons a width of 90.
        BtnWidth = btnOK.Width
        If btnCancel.Width > btnOK.Width Then BtnWidth = btnCancel.Width
        btnOK.Width = BtnWidth
        btnCancel.Width = BtnWidth
        ' The position is restored after the buttons have been sized.
        WinPositions.LoadWindowPosition(Me)
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub ConfirmationBox_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        WinPositions.SaveWindowPosition(Me)
    End Sub
End Class
