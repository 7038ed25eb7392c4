Partial Public Class Options
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents btnCancelDeleteBinder As System.Windows.Controls.Button
    Friend WithEvents gridRenameFormat As System.Windows.Controls.Grid
    Friend WithEvents lblRenameFormat As System.Windows.Controls.TextBlock
    Friend WithEvents txtRenameFormat As System.Windows.Controls.TextBox
    Friend WithEvents btnOkRenameFormat As System.Windows.Controls.Button
    Friend WithEvents btnCancelRenameFormat As System.Windows.Controls.Button
    Friend WithEvents gridRenameBinder As System.Windows.Controls.Grid
    Friend WithEvents lblRenameBinder As System.Windows.Controls.TextBlock
    Friend WithEvents txtRenameBinder As System.Windows.Controls.TextBox
    Friend WithEvents btnOkRenameBinder As System.Windows.Controls.Button
    Friend WithEvents btnCancelRenameBinder As System.Windows.Controls.Button
    Friend WithEvents gridLinkBinderNumbers As System.Windows.Controls.Grid
    Friend WithEvents gridFormatsToLinkNumbers As System.Windows.Controls.Grid
    Friend WithEvents btnYesLinkBinderNumbers As System.Windows.Controls.Button
    Friend WithEvents btnNoLinkBinderNumbers As System.Windows.Controls.Button
    Friend WithEvents gridConfirmMoveToLinkedBinder As System.Windows.Controls.Grid
    Friend WithEvents runFormatName As System.Windows.Documents.Run
    Friend WithEvents runBinderName As System.Windows.Documents.Run
    Friend WithEvents gridFormatsToConfirmLinkNumbers As System.Windows.Controls.Grid
    Friend WithEvents runFormatName2 As System.Windows.Documents.Run
    Friend WithEvents runBinderName2 As System.Windows.Documents.Run
    Friend WithEvents btnYesMoveToLinkedBinder As System.Windows.Controls.Button
    Friend WithEvents btnNoMoveToLinkedBinder As System.Windows.Controls.Button
    Friend WithEvents gridConfirmExpandCategories As System.Windows.Controls.Grid
    Friend WithEvents btnYesExpandCategories As System.Windows.Controls.Button
    Friend WithEvents btnNoExpandCategories As System.Windows.Controls.Button
    Friend WithEvents gridAdvancedFilter As System.Windows.Controls.Grid
    Friend WithEvents gridAFSub As System.Windows.Controls.Grid
    Friend WithEvents uniformGridAF As System.Windows.Controls.Primitives.UniformGrid
    Friend WithEvents btnOverwriteAF As System.Windows.Controls.Button
    Friend WithEvents btnAppendAF As System.Windows.Controls.Button
    Friend WithEvents btnApplyAF As System.Windows.Controls.Button
    Friend WithEvents btnCancelAF As System.Windows.Controls.Button

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/SelnoTix;component/options.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
End Class
