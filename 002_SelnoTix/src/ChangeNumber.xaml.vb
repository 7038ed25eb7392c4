' A dialog that collects an ID and a description. It makes itself its own DataContext, so the
' PropertyChanged event raised by each setter refreshes the controls bound to these properties. On
' its first Loaded event it restores the saved window position and fills a description combo box
' from a .LST text file in the directory given by the LST_DIR option. The combo box is shown only
' if that file produced at least one entry. OK requires a non-blank ID and clears UserCanceled,
' while every other way of closing leaves it True. Closing the window saves its position.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports SharedCode
Public Class ChangeNumber
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Set when the first Loaded pass finishes, or when opening the list file fails, so that later
    ''' Loaded events do not read the file again and add duplicate combo items.
    ''' </summary>
    Private Property ILoaded As Boolean = False
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Property _myTitle As String = ""
    Public Property MyTitle As String
        Get
            Return _myTitle
        End Get
        Set(value As String)
            ' The setter raises PropertyChanged only when the value actually changes, so assigning
            ' the same value again causes no binding refresh. The other setters below follow the
            ' same pattern.
            If value <> _myTitle Then
                _myTitle = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MyTitle"))
            End If
        End Set
    End Property
    Private Property _myId As String = ""
    Public Property MyId As String
        Get
            Return _myId
        End Get
        Set(value As String)
            If value <> _myId Then
                _myId = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MyId"))
            End If
        End Set
    End Property
    Private Property _myDescription As String = ""
    Public Property MyDescription As String
        Get
            Return _myDescription
        End Get
        Set(value As String)
            If value <> _myDescription Then
                _myDescription = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MyDescription"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts collapsed and becomes Visible only after the list file has added at least one item to
    ''' the combo box.
    ''' </summary>
    Private Property _comboVisibility As Visibility = Visibility.Collapsed
    Public Property ComboVisibility As Visibility
        Get
            Return _comboVisibility
        End Get
        Set(value As Visibility)
            If value <> _comboVisibility Then
                _comboVisibility = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ComboVisibility"))
            End If
        End Set
    End Property
    Private Property _myIdEnabled As Boolean = True
    Public Property MyIdEnabled As Boolean
        Get
            Return _myIdEnabled
        End Get
        Set(value As Boolean)
            If value <> _myIdEnabled Then
                _myIdEnabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MyIdEnabled"))
            End If
        End Set
    End Property
    Private Property _myDescriptionEnabled As Boolean = True
    Public Property MyDescriptionEnabled As Boolean
        Get
            Return _myDescriptionEnabled
        End Get
        Set(value As Boolean)
            If _myDescriptionEnabled <> value Then
                _myDescriptionEnabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MyDescriptionEnabled"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays True unless OK succeeds. Read it after the window closes to tell an accepted ID from a
    ''' cancel or a close through the title bar.
    ''' </summary>
    Property UserCanceled As Boolean = True

    Private Sub ChangeNumber_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Makes this window the binding source for its own controls. Without it, the notifications
        ' raised by the properties would reach no bound control.
        DataContext = Me
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Me.Close()
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Because of the Trim, an ID made only of spaces is rejected. The window stays open and
        ' the ID box is marked red with a tooltip. Nothing clears these marks on a later valid
        ' attempt, but that attempt closes the window anyway.
        If MyId.Trim = "" Then
            txtId.ToolTip = ("Please enter an ID!")
            txtId.BorderBrush = Brushes.Red
        Else
            UserCanceled = False
            Me.Close()
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub ChangeNumber_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If ILoaded = False Then
            WinPositions.LoadWindowPosition(Me)
            Dim lstDir As String
            ' LST_DIR may or may not end in a backslash. For example, "D:\lists" becomes
            ' "D:\lists\" before the file name is appended.
            lstDir = MyMwPdmApi.GetOption("LST_DIR")
            If Right(lstDir, 1) <> "\" Then lstDir &= "\"
            Dim descFile As String
            ' The file name is the Localizer.Description value followed by ".LST".
            descFile = lstDir & Localizer.Description & ".LST"
            ' If the file is missing, no error is logged and the combo box simply stays collapsed.
            If My.Computer.FileSystem.FileExists(descFile) Then
                Dim SR As IO.StreamReader
                Try
                    SR = My.Computer.FileSystem.OpenTextFileReader(descFile, System.Text.Encoding.ASCII)
                Catch ex As Exception
                    Log.WriteError("Unable to read description.lst file: " & descFile, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    ILoaded = True
                    Return
                End Try
                Dim s As String = ""
                Do While Not SR.EndOfStream
                    s = SR.ReadLine()
                    ' Each line has its tabs turned into spaces and is then trimmed. Blank lines
                    ' and lines starting with ";" are skipped. For example, "<tab>Part A  "
                    ' becomes the item "Part A", while "  ;x" is dropped.
                    If s.Length > 0 Then
                        s = Replace(s, vbTab, " ")
                        s = s.Trim
                        If s.Length > 0 Then
                            If s.Substring(0, 1) <> ";" Then
                                Dim cbi As New ComboBoxItem
                                cbi.Content = s
                                comboDesc.Items.Add(cbi)
                            End If
                        End If
                    End If
                Loop
                SR.Close()
                'done reading .lst file
                If comboDesc.Items.Count > 0 Then
                    ' The combo box is shown only when at least one usable line was read.
                    ComboVisibility = Visibility.Visible
                End If
            End If
            ILoaded = True
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub ChangeNumber_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Stores the position that LoadWindowPosition restores the next time this dialog opens.
        WinPositions.SaveWindowPosition(Me)
    End Sub

End Class
