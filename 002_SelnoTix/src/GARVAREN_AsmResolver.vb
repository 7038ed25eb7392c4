Imports System.Collections.Generic

''' <summary>
''' Gives the AssemblyResolver base the file GARVAREN.dll and the one folder to look in. The folder is a
''' fixed path, not read from the environment.
''' </summary>
Class GARVAREN_AsmResolver
    Inherits AssemblyResolver

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property FileNameNoExt As String
        Get
            Return "GARVAREN"
        End Get
    End Property

    Public Overrides ReadOnly Property FileExt As String
        Get
            Return ".dll"
        End Get
    End Property

    Public Overrides ReadOnly Property PossibleFolders As List(Of String)
        Get
            Return New List(Of String) From {"C:\Program Files (x86)\Common Files\Dalderio\GARVAREN\Shared"}
        End Get
    End Property

End Class
