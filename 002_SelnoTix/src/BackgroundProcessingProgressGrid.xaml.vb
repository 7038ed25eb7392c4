' Code-behind for a XAML control that keeps a BackgroundProcessing instance in a dependency
' property, so the instance can be set or bound from markup. It also provides the LocalOf text,
' which falls back to "of".
Imports System.Windows

Class BackgroundProcessingProgressGrid

    Private _localOf As String = "of"
    Public ReadOnly Property LocalOf As String
        Get
            ' Resets an empty or Nothing value to "of", so the getter never returns empty text.
            If String.IsNullOrEmpty(_localOf) = True Then
                _localOf = "of"
            End If
            Return _localOf
        End Get
    End Property

    ''' <summary>
    ''' Registered without metadata, so the property holds Nothing until a value is set or bound.
    ''' </summary>
    Public Shared ReadOnly MyBackgroundProcessorProperty As DependencyProperty = _
        DependencyProperty.Register("MyBackgroundProcessor", _
        GetType(BackgroundProcessing), GetType(BackgroundProcessingProgressGrid))

    Public Property MyBackgroundProcessor As BackgroundProcessing
        Get
            Return GetValue(MyBackgroundProcessorProperty)
        End Get
        Set(value As BackgroundProcessing)
            SetValue(MyBackgroundProcessorProperty, value)
        End Set
    End Property

End Class
