Imports System.Data.SqlClient

Public Class Database
    Public Shared conn As New SqlClient.SqlConnection(My.Settings.SQLConnectionDebug.ToString)
    'Put variables here
    Public Shared intRows As Integer = 0
    Public Shared strExecutionLog As String = ""
    Public Shared Debug As Boolean = False
    ''' <summary>
    ''' Returns d for Nothing, DBNull or a value whose string form is empty, else v; a value CStr
    ''' cannot convert is returned as is. Example: NullToDefault(DBNull.Value, 0.0) gives 0.0.
    ''' </summary>
    Public Shared Function NullToDefault(v, d)
        'Nz Microsoft Access equivalent function
        If v Is Nothing Then Return d
        If v.Equals(DBNull.Value) Then Return d
        Try
            If CStr(v) = "" Then Return d
        Catch ex As Exception

        End Try
        Return v
    End Function
    Public Shared Function CleanString(strUnClean As String) As String
        ' Double quotes become single quotes before every single quote is doubled, so a"b and a'b
        ' both give a''b; Nothing becomes an empty string before the trim.
        Return NullToDefault(strUnClean, "").Replace("""", "'").Replace("'", "''").Trim
    End Function

    Public Shared Function doQuery(strSQL As String, ParamArray values() As Object)
        Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, conn)
        Dim ds As New DataSet("QUERY") 'dataset
        'values are the statement's parameters @p0, @p1, ...
        For i As Integer = 0 To values.Length - 1
            da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
        Next
        'Check whether query is SELECT type or not
        If strSQL.Trim.ToUpper.IndexOf("SELECT") = 0 Then
            Try
                da.Fill(ds)
                intRows = ds.Tables(0).Rows.Count
                Return ds
            Catch ex As IndexOutOfRangeException
                ' No table came back, so Tables(0) threw; the empty DataSet is returned and
                ' intRows keeps its previous value.
                Return ds
            Catch ex As SqlClient.SqlException
                Throw
            Catch ex As Exception
                ' Any other error gets one more Fill; a second failure propagates to the caller.
                da.Fill(ds)
                intRows = ds.Tables(0).Rows.Count
                Return ds
            End Try
        Else 'insert, update, or delete
            Dim cmd As SqlCommand = da.SelectCommand 'the same statement, with its parameters
            cmd.CommandTimeout = 0
            Try
                ' Closed first so Open below cannot fail on an already open shared connection;
                ' errors from closing are ignored.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            Catch ex As Exception
            End Try
            Try
                conn.Open()
                intRows = cmd.ExecuteNonQuery
                conn.Close()
                Return intRows
            Finally
                ' Runs even when ExecuteNonQuery throws; closing an already closed connection is
                ' harmless.
                conn.Close()
            End Try
        End If
    End Function
    ''' <summary>
    ''' Nothing when the query fails, has no rows, or is not a SELECT, because the Integer doQuery
    ''' then returns has no Tables.
    ''' </summary>
    Public Shared Function getRow(strSQL As String, Optional overrideDebug As Boolean = False) As DataRow
        Try
            Return doQuery(strSQL).Tables(0).Rows(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function countRows(strSQL As String) As Integer
        Try
            Return doQuery(strSQL).Tables(0).Rows.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' One output row per distinct key in first-seen order, each column holding the last non-empty
    ''' value among that key's rows; keys are compared as strings and an empty key means column 0.
    ''' Example: rows (A, null, 5) and (A, 3, null) give (A, 3, 5).
    ''' </summary>
    Public Shared Function MergeDataSets(dsInput As DataSet, Optional key As Object = "") As DataTable
        Dim i As Integer
        Dim strKeys(0) As String
        Dim strInput(0, dsInput.Tables(0).Columns.Count - 1) As String
        Dim drTableRow1 As DataRow
        Dim dsTable1 As New DataSet
        dsTable1.Tables.Add(dsInput.Tables(0).Clone)

        'Find the keys
        If CStr(key) = "" Then
            key = 0
        End If
        ' Each new key fills the last slot and the array grows by one, so it always ends in one
        ' empty slot, removed below.
        For i = 0 To dsInput.Tables(0).Rows.Count - 1
            If Array.IndexOf(strKeys, CStr(dsInput.Tables(0).Rows(i).Item(key))) < 0 Then
                strKeys(strKeys.Count - 1) = dsInput.Tables(0).Rows(i).Item(key)
                ReDim Preserve strKeys(strKeys.Count)
            End If
        Next
        If strKeys(strKeys.Count - 1) = Nothing Then
            ReDim Preserve strKeys(strKeys.Count - 2)
        End If

        'Create the prototype row
        ReDim strInput(strKeys.Count - 1, dsInput.Tables(0).Columns.Count - 1)
        ' Empty cells never overwrite; values pass through a String array and are converted back
        ' to the column types when written.
        For i = 0 To dsInput.Tables(0).Rows.Count - 1
            'New Primary Key
            For ii As Integer = 0 To dsTable1.Tables(0).Columns.Count - 1
                If CStr(NullToDefault(dsInput.Tables(0).Rows(i)(ii), "")) <> "" Then
                    strInput(Array.IndexOf(strKeys, CStr(dsInput.Tables(0).Rows(i).Item(key))), ii) = dsInput.Tables(0).Rows(i)(ii)
                End If
            Next
        Next
        For i = 0 To strKeys.Count - 1
            drTableRow1 = dsTable1.Tables(0).NewRow
            For ii As Integer = 0 To dsTable1.Tables(0).Columns.Count - 1
                ' A column named # is renumbered 1, 2, ... in key order, discarding its input
                ' values.
                If dsTable1.Tables(0).Columns.Item(ii).ColumnName = "#" Then
                    strInput(i, ii) = i + 1
                End If
                ' Cells still empty get an empty string in String columns and 0.0 in all others.
                If dsTable1.Tables(0).Columns.Item(ii).DataType.Name = "String" Then
                    drTableRow1.Item(ii) = NullToDefault(strInput(i, ii), "")
                Else
                    drTableRow1.Item(ii) = NullToDefault(strInput(i, ii), 0.0)
                End If
            Next
            dsTable1.Tables(0).Rows.Add(drTableRow1)
        Next
        Return dsTable1.Tables(0).Copy
    End Function
    ''' <summary>
    ''' Uses its own connection, leaving the shared one alone. By default a non-SELECT returns at
    ''' once and the caller never sees its result or errors; with False it blocks until the
    ''' statement ends.
    ''' </summary>
    Public Shared Sub doQueryAsync(strSQL As String, Optional blnFireAndForget As Boolean = True)
        Dim connAsync As New SqlClient.SqlConnection(conn.ConnectionString)
        If strSQL.ToUpper.IndexOf("SELECT") = 0 Then
            Try
                Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, connAsync)
                Dim ds As New DataSet 'dataset
            Catch ex As Exception

            End Try
        ElseIf blnFireAndForget Then
            'Returns at once: the command runs to its end on a pool thread, which then closes the connection
            Threading.Tasks.Task.Run(Sub() doQueryAsync(strSQL, False))
        Else
            Dim cmd As New SqlCommand(strSQL, connAsync)
            Try
                connAsync.Open()
                ' Polled every 10 ms; EndExecuteNonQuery rethrows any SQL error, and Finally still
                ' closes the connection.
                Dim asyncResult As IAsyncResult = cmd.BeginExecuteNonQuery
                While asyncResult.IsCompleted = False
                    Threading.Thread.Sleep(10)
                End While
                cmd.EndExecuteNonQuery(asyncResult)
            Finally
                connAsync.Close()
            End Try
        End If
    End Sub
    Public Shared Function CleanData(dr As DataRow) As DataRow
        For i As Integer = 0 To dr.ItemArray.Count - 1
            dr(i) = NullToDefault(dr(i), 0.0)
        Next
        Return dr
    End Function
    Public Shared Function CleanData(dt As DataTable) As DataTable
        For Each dr As DataRow In dt.Rows
            dr = CleanData(dr)
        Next
        ' Rows were changed in place, so dt is altered as well as copied.
        Return dt.Copy
    End Function
    ''' <summary>
    ''' Pivots sql: one output row per run of equal row-heading values, one column per distinct
    ''' columnHeading value, filled from input column value(2), with value(1) the SQL expression
    ''' that types those columns. Input must be sorted by the row headings; a key seen again later
    ''' starts a new row.
    ''' </summary>
    Public Shared Function doQueryXTab(ByVal sql As String, ByVal rowHeading As Collection, ByVal columnHeading As String, ByVal value As Collection, Optional rowHeadingAlias As Collection = Nothing) As DataSet
        Dim uniqueColumns As New Collection
        Dim inputData As DataSet = doQuery(sql)
        Dim sqlNew As String = "SELECT "
        Dim sqlBody As String
        Dim sqlGroupBy As String = ""
        Dim sep As String = ""
        For Each row In inputData.Tables(0).Rows
            Try
                ' A repeated key throws and is ignored, keeping first-seen order; Collection keys
                ' ignore case, and null headings fail CStr and get no column.
                uniqueColumns.Add(CStr(row.item(columnHeading)), row.item(columnHeading))
            Catch Ex As Exception

            End Try
        Next
        For i As Integer = 1 To rowHeading.Count
            Try
                ' Without an alias for this heading the lookup throws and the bare heading is
                ' used. Headings containing # are kept out of GROUP BY.
                sqlNew = sqlNew & sep & rowHeadingAlias(rowHeading.Item(i)) & " AS '" & rowHeading.Item(i) & "'"
                If rowHeading.Item(i).ToString.Contains("#") = False Then sqlGroupBy = sqlGroupBy & sep & rowHeadingAlias(rowHeading.Item(i))
            Catch ex As Exception
                sqlNew = sqlNew & sep & rowHeading.Item(i)
                If rowHeading.Item(i).ToString.Contains("#") = False Then sqlGroupBy = sqlGroupBy & sep & rowHeading.Item(i)
            Finally
                sep = ","
            End Try
        Next
        For i As Integer = 1 To uniqueColumns.Count
            sqlNew = sqlNew & sep & " " & value.Item(1) & " AS '" & CStr(uniqueColumns.Item(i)).Replace("'", "''") & "'"
            sep = ","
        Next
        sqlBody = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"))
        ' Each later test overrides the earlier, so the body ends before WHERE if present, else
        ' before GROUP BY, else before ORDER BY.
        If sql.ToUpper.IndexOf("ORDER BY ") > 0 Then sqlBody = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("ORDER BY ") - sql.ToUpper.IndexOf("FROM"))
        If sql.ToUpper.IndexOf("GROUP BY ") > 0 Then sqlBody = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("GROUP BY ") - sql.ToUpper.IndexOf("FROM"))
        If sql.ToUpper.IndexOf("WHERE ") > 0 Then sqlBody = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("WHERE ") - sql.ToUpper.IndexOf("FROM"))
        ' sep is a comma even after a skipped first heading: (#, Region) gives ,Region, trimmed
        ' here to Region.
        If sqlGroupBy.IndexOf(",") = 0 Then sqlGroupBy = sqlGroupBy.Substring(1)
        ' WHERE 1=0 fetches only the column names and types; the rows come from inputData below.
        sqlNew = sqlNew & sqlBody & " WHERE 1=0 GROUP BY " & sqlGroupBy
        Dim resultsDS As DataSet = doQuery(sqlNew)                          'Structure of results
        Dim resultsDT As DataTable = resultsDS.Tables(0)
        Dim drConstructor As DataRow = Nothing       'Data holding table
        Dim lastKey As String = ""
        Dim thisKey As String
        For Each row In inputData.Tables(0).Rows
            Try
                thisKey = ""
                For i As Integer = 1 To rowHeading.Count
                    thisKey = thisKey & row.item(rowHeading.Item(i))
                Next
                ' On a key change the finished row is added, its empty cells set to 0.0 by
                ' CleanData, and a new row is seeded with the heading values.
                If lastKey <> thisKey Then
                    If Not drConstructor Is Nothing Then resultsDS.Tables(0).Rows.Add(CleanData(drConstructor))
                    drConstructor = resultsDT.NewRow
                    lastKey = ""
                    For i As Integer = 1 To rowHeading.Count
                        drConstructor.Item(rowHeading(i)) = row.item(rowHeading.Item(i))
                        lastKey = lastKey & row.item(rowHeading.Item(i))
                    Next
                End If
                ' The heading picks the output column by name; any failure here or above skips the
                ' row silently.
                drConstructor.Item(uniqueColumns(CStr(row.item(columnHeading)))) = row.item(value(2))
            Catch ex As Exception

            End Try
        Next
        If Not drConstructor Is Nothing Then resultsDS.Tables(0).Rows.Add(CleanData(drConstructor))
        Return resultsDS
    End Function
End Class
