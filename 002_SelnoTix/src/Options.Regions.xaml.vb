Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class Options
    Inherits System.Windows.Window

#Region " Ribbon Buttons "

#End Region

#Region " Main Layout "

#End Region

#Region " Copy To Dialog "

#End Region

#Region " Move To Dialog "

#End Region

#Region " Close/Save Dialog "

#End Region

#Region " Close/Save Dialog - Dupe Formats "

#End Region

#Region " New/Move Format "

#End Region

#Region " New Namespace (aka Binder) "

#End Region

#Region " Delete Format "

#End Region

#Region " Delete Binder "

#End Region

End Class
