' Builds and caches the revision schema. The advanced schema is read from ADV_REVISION.PAR in
' PAR_DIR, and the simple one from Revision.LST in LST_DIR; a configuration option picks which.
' Both loaders treat lines the same way: tabs become spaces, lines are trimmed, and blank lines
' and lines starting with a semicolon are ignored. A missing file leaves empty lists and default
' settings. Read errors are logged, not thrown.
Imports SelnoTix.SharedCode


Class UtilityProperties

    Private Shared Property _revSchema As IRevisionSchema

    ''' <summary>
    ''' The first call builds the schema and every later call returns that same object, so option or
    ''' file changes made afterwards are not seen through this property.
    ''' </summary>
    Public Shared ReadOnly Property RevSchema As IRevisionSchema
        Get
            If IsNothing(_revSchema) Then
                _revSchema = GetRevSchema()
            End If

            Return _revSchema

        End Get
    End Property

    'Load the schema config
    Private Shared Function GetRevSchema() As IRevisionSchema
        Dim oSchema As IRevisionSchema

        ' Only the exact value "1" selects the advanced schema; any other value, including an
        ' empty one, gives the simple list.
        If MyMwPdmApi.GetOption("USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION") = "1" Then
            Dim oAdvSchema As New AdvancedRevSchema
            LoadAdvancedRevSchema(oAdvSchema)
            oSchema = oAdvSchema
        Else
            Dim oSimpSchema As New SimpleRevisionSchema
            LoadSimpleRevSchema(oSimpSchema)
            oSchema = oSimpSchema
        End If

        Return oSchema

    End Function

    Private Shared Sub LoadAdvancedRevSchema(ByVal aSchema As AdvancedRevSchema)

        ' The lists are created before the file check, so callers get empty lists rather than
        ' Nothing when the file is missing or unreadable.
        aSchema.PreReleaseList = New List(Of String)
        aSchema.MajorReleaseList = New List(Of String)
        aSchema.MinorReleaseList = New List(Of String)

        Dim strConfigFilePath As String = IO.Path.Combine(MyMwPdmApi.GetOption("PAR_DIR"), "ADV_REVISION.PAR")
        Dim strConfig() As String
        Dim strKey As String
        Dim strValue As String
        Dim i As Integer

        If IO.File.Exists(strConfigFilePath) Then
            Try
                Using oStreamReader As New IO.StreamReader(strConfigFilePath, System.Text.Encoding.ASCII)
                    Do Until oStreamReader.EndOfStream
                        Dim strLine As String = oStreamReader.ReadLine

                        ' The first length check skips empty lines; the second catches lines of
                        ' only spaces or tabs, which trimming reduces to nothing.
                        If strLine.Length > 0 Then
                            strLine = strLine.Replace(vbTab, " ")
                            strLine = strLine.Trim

                            If strLine.Length > 0 Then
                                If Not strLine.StartsWith(";") Then
                                    'Valid line. Parse.
                                    i = strLine.IndexOf("=")
                                    ' Key and value must both be non-empty. In "REV_SEPARATOR=-"
                                    ' the '=' is at index 13 of 15 characters, so the line is
                                    ' used; in "REV_SEPARATOR=" it is at index 13 of 14, so the
                                    ' line is skipped.
                                    If i > 0 And i < (strLine.Length - 1) Then
                                        strKey = strLine.Substring(0, i)
                                        strValue = strLine.Substring(i + 1)

                                        ' Only the key is upper-cased, so key names match in any
                                        ' case while the value keeps its case. Spaces around '='
                                        ' stay in the key, so "REV_PHASE_A = 1" matches no case.
                                        Select Case strKey.ToUpper
                                            Case "REV_PHASE_A"
                                                aSchema.PreReleaseEnabled = UtilityMethods.ConvertStringToBool(strValue)
                                            Case "REV_PHASE_B"
                                                aSchema.MajorReleaseEnabled = UtilityMethods.ConvertStringToBool(strValue)
                                            Case "REV_PHASE_C"
                                                aSchema.MinorReleaseEnabled = UtilityMethods.ConvertStringToBool(strValue)
                                            Case "REV_SEPARATOR"
                                                aSchema.SeparatorCharacter = strValue
                                            Case "REVISIONLISTA"
                                                'Split comma delimited values.
                                                strConfig = strValue.Split(CChar(","))

                                                'Add each value to the list.
                                                For Each strRev As String In strConfig
                                                    ' Split values are not trimmed, so "A, B" adds "A"
                                                    ' and " B". A repeated value is added once, in
                                                    ' first-seen order.
                                                    If Not aSchema.PreReleaseList.Contains(strRev) Then
                                                        aSchema.PreReleaseList.Add(strRev)
                                                    End If
                                                Next
                                            Case "REVISIONLISTB"
                                                'Split comma delimited values.
                                                strConfig = strValue.Split(CChar(","))

                                                'Add each value to the list.
                                                For Each strRev As String In strConfig
                                                    If Not aSchema.MajorReleaseList.Contains(strRev) Then
                                                        aSchema.MajorReleaseList.Add(strRev)
                                                    End If
                                                Next
                                            Case "REVISIONLISTC"
                                                'Split comma delimited values.
                                                strConfig = strValue.Split(CChar(","))

                                                'Add each value to the list.
                                                For Each strRev As String In strConfig
                                                    If Not aSchema.MinorReleaseList.Contains(strRev) Then
                                                        aSchema.MinorReleaseList.Add(strRev)
                                                    End If
                                                Next
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    oStreamReader.Close()
                End Using
            Catch ex As Exception
                ' Lines parsed before the failure stay in the schema, and the first-revision logic
                ' below still runs on them.
                Log.WriteError(ex, "Unable to read file: " & strConfigFilePath)
            End Try

            ' The first revision comes from the first phase, in order A, B, C, that is both
            ' enabled and has entries; if none qualifies, FirstRevision is left unset.
            If aSchema.PreReleaseEnabled And aSchema.PreReleaseList.Count > 0 Then
                aSchema.FirstRevision = aSchema.PreReleaseList(0)
            ElseIf aSchema.MajorReleaseEnabled And aSchema.MajorReleaseList.Count > 0 Then
                aSchema.FirstRevision = aSchema.MajorReleaseList(0)
            ElseIf aSchema.MinorReleaseEnabled And aSchema.MinorReleaseList.Count > 0 Then
                aSchema.FirstRevision = aSchema.MinorReleaseList(0)
            End If

            ' This is set on its own, so with phases A and B both filled it differs from
            ' FirstRevision.
            If aSchema.MajorReleaseEnabled And aSchema.MajorReleaseList.Count > 0 Then aSchema.FirstMajorRevision = aSchema.MajorReleaseList(0)

        End If

    End Sub

    Private Shared Sub LoadSimpleRevSchema(ByVal sSchema As SimpleRevisionSchema)
        sSchema.RevList = New List(Of String)

        Dim strFilePath As String = IO.Path.Combine(MyMwPdmApi.GetOption("LST_DIR"), "Revision.LST")

        If IO.File.Exists(strFilePath) Then
            Try
                Using oStreamReader As New IO.StreamReader(strFilePath, System.Text.Encoding.ASCII)
                    Do Until oStreamReader.EndOfStream
                        Dim strLine As String = oStreamReader.ReadLine

                        If strLine.Length > 0 Then
                            strLine = strLine.Replace(vbTab, " ")
                            strLine = strLine.Trim

                            If strLine.Length > 0 Then
                                If Not strLine.StartsWith(";") Then
                                    'Valid line. Skip duplicates.
                                    If Not sSchema.RevList.Contains(strLine) Then
                                        ' Each trimmed line is one revision, and a duplicate keeps
                                        ' only its first position, so the file's first valid line
                                        ' becomes the first revision.
                                        sSchema.RevList.Add(strLine)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                End Using
            Catch ex As Exception
                Log.WriteError(ex, "Unable to read file: " & strFilePath)
            End Try

            If sSchema.RevList.Count > 0 Then
                'Revision numbers from list file.
                sSchema.FirstRevision = sSchema.RevList(0)
            End If

            'Default numbers
            If sSchema.RevList.Count = 1 Then
                ' Only a list of exactly one entry is treated as a counter seed: "1" marks a
                ' numeric counter and "A" an alphabetic one. With two or more entries neither flag
                ' is set here.
                Dim iVal As Integer = 0
                If Integer.TryParse(sSchema.RevList(0), iVal) Then
                    sSchema.IsNumericCounter = True
                Else
                    sSchema.IsAlphaCounter = True
                End If
            End If

        End If

    End Sub

End Class
