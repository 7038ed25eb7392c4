' Holds the state of a WPF options window. It exposes two collections to callers and keeps private
' binder, format, tree-item and closing-flag values that the class's members share.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class Options
    Inherits System.Windows.Window

#Region " - - -   Public Variables  - - - "
    ''' <summary>
    ''' Both public collections are created together with the window, so callers can add to them
    ''' without assigning them first. They are untyped Visual Basic Collections, so items come back
    ''' as Object.
    ''' </summary>
    Public Property FormatsWithoutBinders As New Collection

    Public Property AllBinders As New Collection

    Private Property CurrentRibbonTab As String = ""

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


    Private _CatToExpand As Category

    Private _TreeItemToExpand As TreeViewItem

    Private _FormatToMoveToLinkedBinder As Format

    Private _LinkedBinderToMoveFormatInto As Binder

    Private _BinderToLink As Binder

#End Region


End Class
