Friend Class DatabaseConnection
    Private Property _connStr As String = ""

    Friend ReadOnly Property ConnStr As String
        Get
            If _connStr = "" Then
                Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Dim res As String = "DSN=DBWorks;"
                If Not IsNothing(MyMwPdmApi) Then
                    If MyMwPdmApi.MwPdmApp.IsConnected Then
                        res = "DSN=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionDSN") & _
                            ";UID=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionUID") & _
                            ";PWD=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionPWD")
                        'NOTE: If we are using a FILEDSN then we do not include "DSN=" in the connection string
                        If InStr(res, "FILEDSN") > 0 Then
                            res = MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionDSN") & _
                            ";UID=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionUID") & _
                            ";PWD=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionPWD")
                        End If
                    End If
                End If
                _connStr = res
                Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, HidePassword(_connStr))
                Log.WriteInfo("Database Connection String: " & HidePassword(_connStr))
            End If
            Return _connStr
        End Get
    End Property

    Private Property _dbcustConnStr As String = ""

    Public ReadOnly Property DBCustConnStr() As String
        Get
            If _dbcustConnStr = "" Then
                Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Dim res As String = "DSN=DBWorks;"
                Log.WriteDebug(res, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)

                If Not IsNothing(MyMwPdmApi) Then
                    Log.WriteDebug("MwPdmApi is not nothing", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    If MyMwPdmApi.MwPdmApp.IsConnected Then
                        Log.WriteDebug("MwPdmApi is connected", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        res = "DSN=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionDBWCustDSN") & _
                              ";UID=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionUID") & _
                               ";PWD=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionPWD")
                        Log.WriteDebug("default connection string: " & HidePassword(res), Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)

                        'NOTE: If we are using a FILEDSN then we do not include "DSN=" in the connection string
                        If InStr(res, "FILEDSN") > 0 Then
                            res = MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionDBWCustDSN") & _
                              ";UID=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionUID") & _
                               ";PWD=" & MyMwPdmApi.MwPdmApp.PDMSystem.GetEnvironment("DBWorksConnectionPWD")
                        End If
                    End If
                End If
                Log.WriteDebug("Setting DBCustConnStr " & HidePassword(res), Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                _dbcustConnStr = res
                Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, HidePassword(_dbcustConnStr))
                Log.WriteInfo("DBWCust Connection String: " & HidePassword(_dbcustConnStr))
            End If
            Return _dbcustConnStr
        End Get
    End Property

    'Masks the password part of a connection string so it can be written to the log
    Private Shared Function HidePassword(ByVal connectionString As String) As String
        If connectionString Is Nothing Then Return connectionString
        Dim pos As Integer = connectionString.IndexOf(";PWD=", StringComparison.OrdinalIgnoreCase)
        If pos < 0 Then Return connectionString
        Return connectionString.Substring(0, pos) & ";PWD=*****"
    End Function

    Friend Function IsValueNull(ByVal query As String, Optional ByVal useDBWCust As Boolean = False) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString)
        Dim res As Boolean = False
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try

        Dim cnstr As String
        cnstr = ConnStr
        If useDBWCust Then cnstr = DBCustConnStr

        Try
            cn.Open(cnstr)
        Catch ex As Exception
            Log.WriteError("Unable to connect to database: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        If Not rs.BOF And Not rs.EOF Then
            If IsDBNull(rs.Fields(0).Value) Then
                res = True
            End If
        End If
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString & "|" & res.ToString)
        Return res
    End Function

    Friend Function GetDataTable(ByVal query As String, Optional ByVal useDBWCust As Boolean = False) As DataTable
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString)
        Dim dt As DataTable = New DataTable()
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter()
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to get ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return dt
        End Try
        Dim cnstr As String
        cnstr = ConnStr
        If useDBWCust Then cnstr = DBCustConnStr
        Try
            cn.Open(cnstr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return dt
        End Try
        If cn.State = 1 Then 'adStateOpen
            Try
                rs.Open(query, cn)
            Catch ex As Exception
                Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                cn.Close()
                releaseObject(rs)
                releaseObject(cn)
                Return dt
            End Try

            If rs.State = 1 Then 'adStateOpen
                da.Fill(dt, rs)
                rs.Close()
            End If
            cn.Close()
        End If
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString & "|" & dt.Rows.Count.ToString)
        Return dt
    End Function

    Friend Function GetValue(ByVal query As String, Optional ByVal useDBWCust As Boolean = False) As String
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString)
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to get ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return ""
        End Try

        Dim cnstr As String
        cnstr = ConnStr
        If useDBWCust Then cnstr = DBCustConnStr

        Try
            cn.Open(cnstr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return ""
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return ""
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        Dim val As String = ""
        If Not rs.BOF And Not rs.EOF Then
            Log.WriteDebug("Query returns at least one record")
            If Not (IsDBNull(rs.Fields(0).Value)) Then
                val = CStr(rs.Fields(0).Value)
                Log.WriteDebug("Query returns " & val)
            Else
                Log.WriteDebug("Query returns NULL value")
            End If
        Else
            Log.WriteDebug("Query returns no records")
        End If
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & useDBWCust.ToString & "|" & val)
        Return val
    End Function

    Friend Function QueryDocumentTable(ByVal docUid As Int64, ByVal field As String) As String
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & field)
        Dim query As String = "SELECT " & field & " FROM " & Localize.DocTable & " WHERE " & Localize.UidField & " = " & docUid
        Dim res As String = GetValue(query)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & field & "|" & res)
        Return res
    End Function
    Friend Function QueryRevisionsTable(ByVal docUid As Int64, ByVal revision As String, ByVal field As String) As String
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & revision & "|" & field)
        Dim query As String = "SELECT " & field & " FROM " & Localize.RevTAble & " WHERE " & Localize.DocUidField &
                                " = " & docUid & " AND " & Localize.RevisionField & " = '" & Replace(revision, "'", "''") & "'"
        Dim res As String = GetValue(query)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & revision & "|" & field & "|" & res)
        Return res
    End Function


    Friend Function SetDocumentValue(ByVal docUid As Int64, ByVal field As String, ByVal value As String) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & field & "|" & value)
        Dim query As String = String.Format("UPDATE {0} SET {1} = '{2}' WHERE {3} = {4}", Localize.DocTable, field, value.Replace("'", "''"), Localize.UidField, docUid)
        Dim res As Boolean = ExecuteCommand(query)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & field & "|" & value & "|" & res.ToString)
        Return res
    End Function

    Friend Function GetAllValues(ByVal query As String, Optional ByVal useDBWCust As Boolean = False, Optional ByVal MaxLimit As Int64 = 0) As List(Of String)
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Dim res As New List(Of String)
        Dim cn As Object
        Dim rs As Object
        Dim str As New Text.StringBuilder("")
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return res
        End Try
        Dim cnstr As String
        cnstr = ConnStr
        If useDBWCust Then cnstr = DBCustConnStr

        Try
            cn.Open(cnstr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        Dim val As String = ""
        Dim count As Int64 = 1
        Do While Not rs.BOF And Not rs.EOF
            val = ""
            If Not (IsDBNull(rs.Fields(0).Value)) Then
                val = CStr(rs.Fields(0).Value)
            End If
            If res.Count = 0 Then
                str.Append(val)
            Else
                str.Append("|" & val)
            End If
            res.Add(val)
            count = count + 1 'increment # recs returned
            'this makes the loop exit after your specified number is exceeded
            If MaxLimit > 0 And count > MaxLimit Then Exit Do
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & str.ToString)
        Return res
    End Function

    Friend Function GetRecordset(ByVal query As String, Optional ByVal useDBWCust As Boolean = False, _
                                 Optional ByVal ReturnFieldNames As Boolean = False) As List(Of List(Of String))
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Dim res As New List(Of List(Of String))
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return res
        End Try
        Dim cnstr As String
        cnstr = ConnStr
        If useDBWCust Then cnstr = DBCustConnStr

        Try
            cn.Open(cnstr)
        Catch ex As Exception
            Log.WriteError("Unable to connect to db: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to connect to run query:" & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        Dim val As String = ""
        If ReturnFieldNames Then
            If Not rs.BOF And Not rs.EOF Then
                Dim FieldNames As New List(Of String)
                For Each fld In rs.Fields
                    val = fld.Name
                    FieldNames.Add(val)
                Next
                res.Add(FieldNames)
            End If
        End If
        Do While Not rs.BOF And Not rs.EOF
            Dim values As New List(Of String)
            For Each fld In rs.Fields
                val = ""
                If Not (IsDBNull(fld.Value)) Then
                    val = CStr(fld.Value)
                End If
                values.Add(val)
            Next
            res.Add(values)
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & res.Count & " records")
        Return res
    End Function

    Friend Function ExecuteCommand(ByVal query As String, Optional ByVal useDBWCust As Boolean = False) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Dim cn As Object
        Dim cmd As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            cmd = CreateObject("ADODB.Command")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Dim cnstr As String = ConnStr

        If useDBWCust Then cnstr = DBCustConnStr
        Try
            cn.Open(cnstr)
        Catch ex As Exception
            releaseObject(cmd)
            releaseObject(cn)
            Log.WriteError("Unable to create open connection: " & HidePassword(cnstr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Try
            cmd.ActiveConnection = cn
        Catch ex As Exception
            cn.Close()
            releaseObject(cmd)
            releaseObject(cn)
            Log.WriteError("Unable to set active connection", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Try
            cmd.CommandText = query
        Catch ex As Exception
            cn.Close()
            releaseObject(cmd)
            releaseObject(cn)
            Log.WriteError("Unable to set command text", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Try
            cmd.Execute()
        Catch ex As Exception
            cn.Close()
            releaseObject(cmd)
            releaseObject(cn)
            Log.WriteError("Unable to execute command: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        cn.Close()
        releaseObject(cmd)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|TRUE")
        Return True
    End Function

    Friend Function FieldExists(ByVal table As String, ByVal field As String, Optional ByVal useDbwCust As Boolean = False) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, table & "|" & field)
        Dim res As Boolean = False
        Dim query As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(table, "'", "''") & "' AND COLUMN_NAME = '" & Replace(field, "'", "''") & "'"
        If GetValue(query, useDbwCust) <> "" Then
            res = True
        End If
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, table & "|" & field & "|" & res.ToString)
        Return res
    End Function

    Friend Function TableExists(ByVal name As String) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, name)
        Dim res As Boolean = False
        Dim query As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = '" & Replace(name, "'", "''") & "'"
        If GetValue(query) <> "" Then
            res = True
        End If
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, name & "|" & res.ToString)
        Return res
    End Function

    Friend Function GetValueByRef(ByVal query As String, ByRef value As String) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        value = ""
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to get ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Try
            cn.Open(ConnStr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(ConnStr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        If Not rs.BOF And Not rs.EOF Then
            Log.WriteDebug("Query returns at least one record")
            If Not (IsDBNull(rs.Fields(0).Value)) Then
                value = CStr(rs.Fields(0).Value)
                Log.WriteDebug("Query returns " & value)
            Else
                Log.WriteDebug("Query returns NULL value")

            End If
        Else
            Log.WriteDebug("Query returns no records")

        End If
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & value)
        Return True
    End Function

    Friend Function GetValuesCollection(ByVal query As String, ByRef myValues As Collection) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        myValues = New Collection
        Dim cn As Object
        Dim rs As Object
        Dim str As New Text.StringBuilder("")
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        Try
            cn.Open(ConnStr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(ConnStr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return False
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        Dim val As String = ""
        Dim count As Int64 = 1
        Do While Not rs.BOF And Not rs.EOF
            val = ""
            If Not (IsDBNull(rs.Fields(0).Value)) Then
                val = CStr(rs.Fields(0).Value)
            End If
            If myValues.Count = 0 Then
                str.Append(val)
            Else
                str.Append("|" & val)
            End If
            myValues.Add(val)
            count = count + 1 'increment # recs returned
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & str.ToString)
        Return True
    End Function

    Friend Function GetRecord(ByVal query As String) As List(Of KeyValuePair(Of String, String))
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Dim res As New List(Of KeyValuePair(Of String, String))
        Dim cn As Object
        Dim rs As Object
        Try
            'create ADODB objects in late binding.  
            'It is much easier to get rid of any version of ADODB that's out there.  
            'MS Access, for example might install a quite old version of ADODB.  We really
            '  need the latest version to work with SQL Server.  
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.WriteError("Unable to create ADODB objects", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return res
        End Try
        Try
            cn.Open(ConnStr)
        Catch ex As Exception
            Log.WriteError("Unable to open connection: " & HidePassword(ConnStr), ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        Try
            rs.Open(query, cn)
        Catch ex As Exception
            Log.WriteError("Unable to run query: " & query, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            cn.Close()
            releaseObject(rs)
            releaseObject(cn)
            Return res
        End Try
        'Note: Retrieving values from recordset object is a major point of failure.  
        Dim val As String = ""
        Dim fldname As String = ""
        If Not rs.BOF And Not rs.EOF Then
            For Each fld In rs.Fields
                fldname = fld.Name
                val = ""
                If Not (IsDBNull(fld.Value)) Then
                    val = CStr(fld.Value)
                End If
                Dim pair As New KeyValuePair(Of String, String)(fldname, val)
                res.Add(pair)
            Next
        End If
        rs.Close()
        cn.Close()
        releaseObject(rs)
        releaseObject(cn)
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Return res
    End Function

    Friend Function IsQuerySafe(ByVal query As String) As Boolean
        Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query)
        Dim res As Boolean = True 'default to True - query is safe
        Dim str As String = query.ToUpper
        str = str.Replace(vbTab, " ")
        str = str.Replace(Environment.NewLine, " ")
        str = str.Replace(vbCr, " ")
        str = str.Replace(vbLf, " ")
        'Perform simple check for unwanted SQL commands in caller command text
        Dim KillCommands As New List(Of String)
        KillCommands.Add("UPDATE ")
        KillCommands.Add("DELETE ")
        KillCommands.Add("DROP ")
        KillCommands.Add("CREATE ")
        KillCommands.Add("ALTER ")
        KillCommands.Add("INSERT ")
        KillCommands.Add("EXEC ")
        KillCommands.Add("EXECUTE ")
        KillCommands.Add("TRUNCATE ")
        Dim KillCommandIndexes As New List(Of Int32)
        For Each cmd In KillCommands
            'Loop through query and find each place the killword occurs
            Dim index As Integer = 0
            Do While index >= 0
                index = str.IndexOf(cmd, index)
                If index >= 0 Then 'if index = -1 then there are no more matches
                    KillCommandIndexes.Add(index)
                    index = index + 1
                End If
            Loop
        Next
        If KillCommandIndexes.Count > 0 Then
            'We have found at least ONE of the unwanted SQL commands
            'Therefore we search for an EVEN number of quote characters leading up to that index position
            For Each i As Int32 In KillCommandIndexes
                'Perform our search for quotes (EVEN number means our keyword is not between quotes)
                Dim quoteCount As Int64 = General_Library.CountCharacter(str.Substring(0, i + 1), Convert.ToChar("'"))
                If General_Library.IsEven(quoteCount) Then
                    res = False
                    Exit For
                End If
            Next
        End If
        Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, query & "|" & res)
        Return res
    End Function

End Class
