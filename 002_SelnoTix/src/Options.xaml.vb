Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class Options
    Inherits System.Windows.Window

#Region " - - -   Public Variables  - - - "
    ''' <summary>
    ''' This is the non-generic VB Collection, so items come back as Object and need a cast, and
    ''' indexes start at 1. Because the property is public, the whole collection can be replaced
    ''' from outside this window.
    ''' </summary>
    Public Property FormatsWithoutBinders As Collection

    Public Property AllBinders As Collection

    ''' <summary>
    ''' Auto-implemented properties get a hidden backing field named with a leading underscore, such
    ''' as _CurrentRibbonTab. A new field or property must not reuse one of those names, or the
    ''' class will not compile.
    ''' </summary>
    Private Property CurrentRibbonTab As String

    Private Property CloseWithoutChecking As Boolean

    Private Property CloseWithDupFormats As Boolean

    Private Property LoadingRowNumber() As Long

    Private Property LastRowVal() As String

    Private Property IsWhite() As Boolean

    Private Property SelectedBinder As Binder

    Private Property SelectedFormat As Format

    Private Property ClickedOnBinder As Binder

    Private Property ClickedOnFormat As Format

    Private Property UsingBinder As Binder

    Private Property UsingFormat As Format

    Private Property DupFormatsQuery As String

    Private Property DupFormatsTable As String


    Private _CatToExpand As Category

    Private _TreeItemToExpand As TreeViewItem

    Private _FormatToMoveToLinkedBinder As Format

    Private _LinkedBinderToMoveFormatInto As Binder

    Private _BinderToLink As Binder

#End Region

    ''' <summary>
    ''' Window elements are held in WithEvents fields so that Handles clauses can bind to them.
    ''' While a field is Nothing, no handlers are attached. Renaming a field breaks every Handles
    ''' clause that names it.
    ''' </summary>
    Friend WithEvents gridBegin As System.Windows.Controls.Grid
    Friend WithEvents mySpinner As SpinProgress
    Friend WithEvents gridLoadCategories As System.Windows.Controls.Grid
    Friend WithEvents gridMain As System.Windows.Controls.Grid
    Friend WithEvents rowRibbon As System.Windows.Controls.RowDefinition
    Friend WithEvents colTree As System.Windows.Controls.ColumnDefinition
    Friend WithEvents MainRibbon As System.Windows.Controls.Ribbon.Ribbon
    Friend WithEvents btnShowHideRibbon As System.Windows.Controls.Button
    Friend WithEvents imgShowHideRibbon As System.Windows.Controls.Image
    Friend WithEvents btnHelp As System.Windows.Controls.Button
    Friend WithEvents tabFormats As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents groupOne As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnNewFormat As System.Windows.Controls.Button
    Friend WithEvents btnDeleteFormat As System.Windows.Controls.Button
    Friend WithEvents FormatCopyPaste As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnCopyFormat As System.Windows.Controls.Button
    Friend WithEvents stackCopyButton As System.Windows.Controls.StackPanel
    Friend WithEvents btnSelectFormatForMove As System.Windows.Controls.Button
    Friend WithEvents btnRenameFormat As System.Windows.Controls.Button
    Friend WithEvents tabBinders As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents GroupOne1 As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnNewBinder As System.Windows.Controls.Button
    Friend WithEvents btnDeleteBinder As System.Windows.Controls.Button
    Friend WithEvents btnRenameBinder As System.Windows.Controls.Button
    Friend WithEvents tabGlobalOptions As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents treeMain As System.Windows.Controls.TreeView
    Friend WithEvents gridProperties As System.Windows.Controls.Grid
    Friend WithEvents btnSaveAll As System.Windows.Controls.Button
    Friend WithEvents gridCopyTo As System.Windows.Controls.Grid
    Friend WithEvents btnCloseCopyGrid1 As System.Windows.Controls.Button
    Friend WithEvents btnCloseCopyGrid2 As System.Windows.Controls.Button
    Friend WithEvents btnCloseCopyGrid3 As System.Windows.Controls.Button
    Friend WithEvents lstCopyTo As System.Windows.Controls.ListBox
    Friend WithEvents btnCloseCopyGrid4 As System.Windows.Controls.Button
    Friend WithEvents gridMoveTo As System.Windows.Controls.Grid
    Friend WithEvents btnCloseMoveGrid1 As System.Windows.Controls.Button
    Friend WithEvents btnCloseMoveGrid2 As System.Windows.Controls.Button
    Friend WithEvents btnCloseMoveGrid3 As System.Windows.Controls.Button
    Friend WithEvents lstMoveTo As System.Windows.Controls.ListBox
    Friend WithEvents btnCloseMoveGrid4 As System.Windows.Controls.Button
    Friend WithEvents gridCancelClose As System.Windows.Controls.Grid
    Friend WithEvents btnCloseNoSave As System.Windows.Controls.Button
    Friend WithEvents btnCancelClose As System.Windows.Controls.Button
    Friend WithEvents gridDupFormats As System.Windows.Controls.Grid
    Friend WithEvents dGridDupFormats As System.Windows.Controls.DataGrid
    Friend WithEvents btnCloseNoSaveDupFormats As System.Windows.Controls.Button
    Friend WithEvents btnCancelCloseDupFormats As System.Windows.Controls.Button
    Friend WithEvents gridNewFormat As System.Windows.Controls.Grid
    Friend WithEvents borderNewFormat As System.Windows.Controls.Border
    Friend WithEvents rowBinderCombo As System.Windows.Controls.RowDefinition
    Friend WithEvents lblNewFormat As System.Windows.Controls.TextBlock
    Friend WithEvents txtNewFormatName As System.Windows.Controls.TextBox
    Friend WithEvents comboBinders As System.Windows.Controls.ComboBox
    Friend WithEvents btnOkNewFormat As System.Windows.Controls.Button
    Friend WithEvents btnCancelNewFormat As System.Windows.Controls.Button
    Friend WithEvents gridMoveFormat As System.Windows.Controls.Grid
    Friend WithEvents lblMoveFormat As System.Windows.Controls.TextBlock
    Friend WithEvents comboBindersMoveFormat As System.Windows.Controls.ComboBox
    Friend WithEvents btnOkMoveFormat As System.Windows.Controls.Button
    Friend WithEvents btnCancelMoveFormat As System.Windows.Controls.Button
    Friend WithEvents gridNewBinder As System.Windows.Controls.Grid
    Friend WithEvents borderNewBinder As System.Windows.Controls.Border
    Friend WithEvents lblNewBinder As System.Windows.Controls.TextBlock
    Friend WithEvents txtNewBinderName As System.Windows.Controls.TextBox
    Friend WithEvents btnOkNewBinder As System.Windows.Controls.Button
    Friend WithEvents btnCancelNewBinder As System.Windows.Controls.Button
    Friend WithEvents gridDeleteFormat As System.Windows.Controls.Grid
    Friend WithEvents txtDeleteFormat As System.Windows.Controls.TextBlock
    Friend WithEvents btnOkDeleteFormat As System.Windows.Controls.Button
    Friend WithEvents btnCancelDeleteFormat As System.Windows.Controls.Button
    Friend WithEvents gridDeleteBinder As System.Windows.Controls.Grid
    Friend WithEvents txtDeleteBinder As System.Windows.Controls.TextBlock
    Friend WithEvents btnOkDeleteBinder As System.Windows.Controls.Button

End Class
