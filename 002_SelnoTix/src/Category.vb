' Represents one row of TblCategories as a node in a category tree that is loaded a level at a
' time. The constructor stores the ID, name and subtree reference, counts the direct children in
' the database to set HasChildren, and adds the object to Application.AllCategories. The first
' read of MyChildren calls SetMyChildren, which queries the child rows and, when SubTree is set,
' the children of the referenced subtree row, and builds a Category for each. A child's own
' children are not queried until its MyChildren is read. NumberOfGrandChilren is also computed on
' first read and cached, while the TreeView fields hold UI state that ClearUIProperties resets.
Option Explicit On
Option Strict On

Imports System.Windows.Controls

Public Class Category

    Private Property _id As Int64
    Public ReadOnly Property ID As Int64
        Get
            Return _id
        End Get
    End Property

    Private Property _name As String
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Private Property _subTree As String
    Public ReadOnly Property SubTree As String
        Get
            Return _subTree
        End Get
    End Property

    ''' <summary>
    ''' "X" marks the count as not yet computed, and the getter queries only while it still holds
    ''' "X". If both queries return empty text, or both return text that fails to parse, the value
    ''' stays "X" and the queries run again on the next read.
    ''' </summary>
    Private Property _numberOfGrandChildren As String = "X"
    Friend ReadOnly Property NumberOfGrandChilren As String
        Get
            If _numberOfGrandChildren = "X" Then
                'create the sql sub select statement that will return the values we need
                '   If this is a part of a subtree, then we will use the id of the subtree row in place of the value we originally got from the constructor, 
                '   else the id gotten from the constructor will be used in the sql
                Dim idStatmentForSql As String = ID.ToString
                ' A SubTree that is empty or only whitespace counts as absent, so the category's
                ' own ID is used. Otherwise the subtree row's ID stands in for it, e.g. ID 5 with
                ' SubTree "12" counts the grandchildren of 12.
                If Not String.IsNullOrEmpty(SubTree) And Not String.IsNullOrWhiteSpace(SubTree) Then
                    idStatmentForSql = SubTree
                End If

                ' Counts rows whose parent is a direct child of the target. For example, a target
                ' with children 7 and 8 that have two children each gives "4".
                Dim strSql As String = String.Format("SELECT COUNT(*) FROM TblCategories WHERE PARENT IN (SELECT ID FROM TblCategories WHERE PARENT = {0})", idStatmentForSql)
                Dim NumGrandChildrenFromIdRow As String = SharedCode.DBConnection.GetValue(strSql, True)
                ' Counts the grandchildren reached through children that point at a subtree: rows
                ' whose parent is the SubTree value of a direct child. Children with a NULL
                ' SubTree add nothing.
                strSql = String.Format("SELECT COUNT(*) FROM TblCategories WHERE PARENT IN (SELECT SubTree FROM TblCategories WHERE PARENT = {0} AND SUBTREE IS NOT NULL)", idStatmentForSql)
                Dim NumGrandChildrenFromSubTreeRow As String = SharedCode.DBConnection.GetValue(strSql, True)
                ' When both results are non-empty they are parsed and added, e.g. "4" and "3" give
                ' "7". When only one is non-empty, that text is cached as it is, without parsing.
                If NumGrandChildrenFromIdRow <> "" Then
                    If NumGrandChildrenFromSubTreeRow <> "" Then
                        Dim nid As Int64 = 9
                        Dim nst As Int64 = 0
                        Dim idParseSuccessful As Boolean = Int64.TryParse(NumGrandChildrenFromIdRow, nid)
                        Dim subtreeParseSuccessful As Boolean = Int64.TryParse(NumGrandChildrenFromSubTreeRow, nst)
                        ' If neither result parses, no branch assigns the field, so it stays "X".
                        If idParseSuccessful And subtreeParseSuccessful Then
                            '   if both results were able to be parsed then add them
                            _numberOfGrandChildren = (nid + nst).ToString
                        ElseIf idParseSuccessful Then
                            '   if only the row got the  resultext was parsed, then use that result
                            _numberOfGrandChildren = nid.ToString
                        ElseIf subtreeParseSuccessful Then
                            '   if only the subtree sub select was parse able, then use that result
                            _numberOfGrandChildren = nst.ToString
                        End If
                    Else
                        _numberOfGrandChildren = NumGrandChildrenFromIdRow
                    End If
                Else
                    If NumGrandChildrenFromSubTreeRow <> "" Then
                        _numberOfGrandChildren = NumGrandChildrenFromSubTreeRow
                    End If
                End If
            End If
            Return _numberOfGrandChildren
        End Get
    End Property

    ''' <summary>
    ''' Keyed by the child's ID as a string. SetMyChildren is the only code that fills it, and only
    ''' once per object.
    ''' </summary>
    Private Property _myChildren As New Collection
    Public ReadOnly Property MyChildren As Collection
        Get
            ' Children are fetched on first access only, so building a node does not load its
            ' whole subtree.
            If ChildrenLoaded = False Then
                SetMyChildren()
                ChildrenLoaded = True
            End If
            Return _myChildren
        End Get
    End Property
    Private Property ChildrenLoaded As Boolean = False

    ''' <summary>
    ''' Set only by the constructor and based only on direct child rows. A category whose children
    ''' come solely through SubTree reports False even though MyChildren may not be empty.
    ''' </summary>
    Friend Property HasChildren As Boolean = False


    Friend Property ChildrenLoadedInTree As Boolean = False
    Friend Property MyTreeViewItem As TreeViewItem = Nothing
    Friend Property MyTreeItemExpandedAtLeastOnce As Boolean = False
    Friend Property MyLinkedString As String = ""


    ''' <summary>
    ''' Each constructed category runs one count query and registers itself in
    ''' Application.AllCategories. That includes every child created by SetMyChildren, and the
    ''' registration happens before the child is added to its parent's collection.
    ''' </summary>
    Public Sub New(ByVal MyId As Int64, ByVal MyName As String, ByVal MySubTree As String)
        SharedCode.Log.TraceStart(Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, MyId.ToString & "|" & MyName & "|" & MySubTree)

        _id = MyId
        _name = MyName
        _subTree = MySubTree

        'logic to determine if this category has children
        Dim strSql As String = String.Format("SELECT COUNT(DISTINCT(ID)) FROM TblCategories where parent = {0} AND ID <> {1}", MyId, MyId)
        Dim numChildren As String = SharedCode.DBConnection.GetValue(strSql, True)
        ' An empty result or "0" leaves HasChildren False.
        If numChildren <> "" And numChildren <> "0" Then HasChildren = True

        Application.AllCategories.Add(Me)

        SharedCode.Log.TraceEnd(Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, MyId.ToString & "|" & MyName & "|" & MySubTree)
    End Sub

    ''' <summary>
    ''' Clears only the TreeView state so the node can be placed in a new tree. MyLinkedString and
    ''' the loaded children are kept.
    ''' </summary>
    Friend Sub ClearUIProperties()
        ChildrenLoadedInTree = False
        MyTreeViewItem = Nothing
        MyTreeItemExpandedAtLeastOnce = False
    End Sub

    Private Sub SetMyChildren()
        SharedCode.Log.TraceStart(Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")

        ' The flag is set before loading because the final trace reads MyChildren.Count through
        ' the getter. With the flag still False, that read would call SetMyChildren again.
        ChildrenLoaded = True

        ' The columns come back in the order ID, NAME, SUBTREE, and the field loop below relies on
        ' that order by position. ORDER BY NAME makes the direct children go into the collection
        ' alphabetically.
        Dim qrySelectChildren As String = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories where parent =  " & ID & " AND ID <> " & ID & " ORDER BY NAME"
        Dim recsetChilden As DataTable = SharedCode.DBConnection.GetDataTable(qrySelectChildren, SharedCode.MyMwPdmApi.DbwCustConnStr)

        SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") Children Count: " & recsetChilden.Rows.Count, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

        Dim recNum As Int64 = 1
        If recsetChilden.Rows.Count > 0 Then
            'added a try catch in here due to customer prod error, but we haven't been able to reproduce subcategory vs category - 09/23/2020
            For Each recordRow As DataRow In recsetChilden.Rows
                SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") row: " & recNum, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

                Dim childId As Int64 = -999
                Dim childName As String = ""
                Dim childSubTree As String = ""
                ' fieldNum maps column position 1, 2 and 3 to ID, name and subtree.
                Dim fieldNum As Int64 = 1
                For Each recordField As DataColumn In recsetChilden.Columns
                    Dim fieldValue As String = recordRow(recordField).ToString

                    SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") Checkig field " & fieldNum & ": [" & fieldValue & "]", Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                    Select Case fieldNum
                        Case 1
                            ' An ID is kept only if it is numeric, converts to Int64 and is
                            ' positive. Otherwise childId stays -999 and the row is skipped below.
                            If fieldValue <> "" And IsNumeric(fieldValue) Then
                                Dim fieldValueInt64 As Int64 = -999
                                Try
                                    fieldValueInt64 = Convert.ToInt64(fieldValue)
                                Catch ex As Exception
                                    SharedCode.Log.WriteError("Category(" & ID & ")(" & Name & ") Unable to convert child category ID to integer: " & fieldValue, ex, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                                    fieldValueInt64 = -999
                                End Try

                                If fieldValueInt64 > 0 Then
                                    childId = fieldValueInt64
                                End If
                            End If
                        Case 2
                            childName = fieldValue
                        Case 3
                            ' A non-numeric subtree value is dropped, and the child gets an empty
                            ' SubTree.
                            If fieldValue <> "" And IsNumeric(fieldValue) Then
                                childSubTree = fieldValue
                            End If
                    End Select

                    fieldNum += 1
                Next
                ' A row without a positive ID or a non-empty name produces no child and is only
                ' logged as a moved-past row.
                If childId > 0 And childName <> "" Then
                    SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - creating new child: " & childId & ", " & childName, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

                    Dim newCat As Category
                    Try
                        ' The child's constructor runs its own count query and registers it in
                        ' Application.AllCategories before the Add below.
                        newCat = New Category(childId, childName, childSubTree)

                        ' Collection.Add raises an error for a key already present. That error,
                        ' like a failing constructor, is logged and the row is skipped.
                        _myChildren.Add(newCat, key:=CStr(childId))
                    Catch ex As Exception
                        SharedCode.Log.WriteError("Category(" & ID & ")(" & Name & ") Unable to create child category: " & childId & ", " & childName, ex, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try

                End If
                SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - moving TypeOf next row: " & recNum.ToString & " - " & (recNum + 1).ToString, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                recNum += 1
            Next
        End If

        ' Children of the referenced subtree row are added after the direct children, in the same
        ' collection.
        If SubTree <> "" Then
            SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - is sub tree - getting children", Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
            ' The inner select returns the subtree ID only if that row is flagged isSubTree = 'y'.
            ' Otherwise the comparison with parent matches nothing and no subtree children are
            ' added. No ORDER BY is used here.
            qrySelectChildren = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories where parent = (select id from TblCategories where isSubTree = 'y' and id = '" & SubTree & "')"
            recsetChilden = SharedCode.DBConnection.GetDataTable(qrySelectChildren, SharedCode.MyMwPdmApi.DbwCustConnStr)
            SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - sub tree recset count: " & recsetChilden.Rows.Count, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

            If recsetChilden.Rows.Count > 0 Then


                For Each recordRow As DataRow In recsetChilden.Rows
                    Dim childId As Integer = -999
                    Dim childName As String = ""
                    Dim childSubTree As String = ""
                    ' Positions are read the same way as in the direct-child loop above.
                    Dim fieldNum As Integer = 1
                    For Each recordField As DataColumn In recsetChilden.Columns
                        Dim fieldValue As String = recordRow(recordField).ToString

                        SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - is sub tree - checking field " & fieldNum & ": [" & fieldValue & "]", Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

                        Select Case fieldNum
                            Case 1
                                If fieldValue <> "" And IsNumeric(fieldValue) Then
                                    Dim fieldValueInt64 As Int64 = -999
                                    Try
                                        fieldValueInt64 = Convert.ToInt64(fieldValue)
                                    Catch ex As Exception
                                        SharedCode.Log.WriteError("Category(" & ID & ")(" & Name & ") - is sub tree - unable to convert child ID to integer: " & fieldValue, ex, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                                        fieldValueInt64 = -999
                                    End Try

                                    If fieldValueInt64 > 0 Then
                                        childId = CInt(fieldValueInt64)
                                    End If
                                End If
                            Case 2
                                childName = fieldValue
                            Case 3
                                If fieldValue <> "" And IsNumeric(fieldValue) Then
                                    childSubTree = CStr(fieldValue)
                                End If
                        End Select

                        fieldNum += 1
                    Next
                    If childId > 0 And childName <> "" Then

                        SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - is sub tree - creating new child: " & childName, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)

                        ' Starts as Nothing, so a failed construction leaves nothing to add.
                        Dim newCat As Category = Nothing
                        Try
                            newCat = New Category(childId, childName, childSubTree)
                        Catch ex As Exception
                            newCat = Nothing
                            SharedCode.Log.WriteError("Category(" & ID & ")(" & Name & ") - is sub tree - unable to create child category " & childId & ", " & childName, ex, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                        End Try

                        SharedCode.Log.WriteDebug("Category(" & ID & ")(" & Name & ") - is sub tree - adding child: " & childId & ", " & childName, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                        ' Skips the add when the constructor raised an error.
                        If Not IsNothing(newCat) Then
                            Try
                                ' A subtree child whose ID already sits among the direct children
                                ' hits the duplicate key and is logged, so each ID appears once in
                                ' the collection.
                                _myChildren.Add(newCat, key:=CStr(childId))
                            Catch ex As Exception
                                SharedCode.Log.WriteError("Category(" & ID & ")(" & Name & ") - is sub tree - Unable to add child to collection " & childId & ", " & childName, ex, Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
                            End Try
                        End If
                    End If
                Next
            End If
        End If

        ' Reads Count through the MyChildren getter, which does not reload because ChildrenLoaded
        ' was set at the start.
        SharedCode.Log.TraceEnd(Me.GetType().FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "Children Count: " & MyChildren.Count.ToString)
    End Sub

End Class
