' Runs SQL text through one shared SqlConnection and reshapes the resulting tables. doQuery
' returns a filled DataSet for text that starts with SELECT, or the affected-row count otherwise,
' and stores that count in intRows. getRow and countRows wrap doQuery and turn any failure into
' Nothing or 0. ValueOrDefault treats Nothing, DBNull, empty text and numeric zero as missing, and
' MergeDataSets and CleanData use that rule. MergeDataSets folds rows that share a key into one
' row, doQueryXTab pivots query rows into columns, and doQueryAsync runs non-query text on a
' connection of its own.
Imports System
Imports System.Data.SqlClient
Imports System.Threading

Public Class DbHelper

    ''' <summary>
    ''' Created once from the SQLConnectionDebug setting and shared by every caller; the SELECT path
    ''' lets the data adapter open and close it, while the non-query path opens and closes it
    ''' explicitly.
    ''' </summary>
    Public Shared conn As New SqlConnection(My.Settings.SQLConnectionDebug.ToString)
    ''' <summary>
    ''' Holds the row count from the most recent doQuery: rows in the first table for a SELECT, rows
    ''' affected otherwise.
    ''' </summary>
    Public Shared intRows As Integer = 0
    Public Shared strExecutionLog As String = ""
    Public Shared Debug As Boolean = False


    ''' <summary>
    ''' Example: Nothing, DBNull, "" and "0" all return d, since CDbl("0") is 0. For "abc", CDbl
    ''' throws, the error is swallowed and "abc" comes back.
    ''' </summary>
    Public Shared Function ValueOrDefault(ByVal v As Object, ByVal d As Object) As Object
        If (v Is Nothing) Then Return d
        If (v.Equals(DBNull.Value)) Then Return d
        Try
            If (CStr(v) = "") Then Return d
        Catch ex As Exception

        End Try
        Try
            If (CDbl(v) = 0) Then Return d
        Catch ex As Exception

        End Try
        Return v
    End Function

    ''' <summary>
    ''' Turns double quotes into single quotes and then doubles every single quote, so O"Neil
    ''' becomes O''Neil before trimming.
    ''' </summary>
    Public Shared Function CleanString(strUnClean As String) As String
        Dim strClean As String
        strUnClean = Database.NullToDefault(strUnClean, "")
        strClean = strUnClean.Replace("""", "'")
        strClean = strClean.Replace("'", "''")

        Return strClean.Trim
    End Function

    Public Shared Function doQuery(ByVal strSQL As String) As Object
        Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, conn)
        Dim ds As DataSet = New DataSet("QUERY")

        ' Only text whose trimmed, upper-cased form begins with SELECT is filled into a DataSet;
        ' anything else runs as a non-query.
        If (strSQL.Trim().ToUpper().IndexOf("SELECT") = 0) Then
            Try
                da.Fill(ds)
                intRows = ds.Tables(0).Rows.Count
                Return ds
            Catch ex As System.IndexOutOfRangeException
                Return ds
            Catch sqlex As SqlException
                ' SQL errors reach the caller.
                Throw
            Catch ex As Exception
                ' Any other error retries the fill once, and a second failure propagates to the
                ' caller.
                da.Fill(ds)
                intRows = ds.Tables(0).Rows.Count
                Return ds
            End Try
        Else
            Dim cm As SqlCommand = New SqlCommand(strSQL, conn)
            ' A CommandTimeout of 0 lets the statement run without a time limit.
            cm.CommandTimeout = 0
            Try
                ' Closes a connection left open so that Open below does not throw; errors from
                ' Close are ignored.
                If conn.State = ConnectionState.Open Then conn.Close()
            Catch
            End Try
            Try

                conn.Open()
                intRows = cm.ExecuteNonQuery()
                conn.Close()
                Return intRows
            Finally
                conn.Close()


            End Try


        End If
        Return intRows

    End Function

    Public Shared Function getRow(ByVal strSQL As String, Optional ByVal overrideDebug As Boolean = False) As DataRow
        Try

            ' For non-SELECT text, doQuery returns an Integer, so the late-bound Tables call
            ' throws and the result is Nothing.
            Return doQuery(strSQL).Tables(0).Rows(0)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function countRows(ByVal strSQL As String) As Integer
        Try

            ' Returns 0 on any error, including non-SELECT text and text that yields no table.
            Return doQuery(strSQL).Tables(0).Rows.Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Collapses rows that share the key column (column 0 when key is empty) into one row, where
    ''' later non-empty values overwrite earlier ones. Example: (A,5,"") and (A,"",x) become
    ''' (A,5,x).
    ''' </summary>
    Public Shared Function MergeDataSets(ByVal dsInput As DataSet, Optional key As Object = "") As DataTable
        Dim dsOutput As DataSet = New DataSet
        Dim arrData(0, dsInput.Tables(0).Columns.Count - 1) As String
        Dim arrRows(0) As String
        Dim drNew As DataRow

        'setup the empty array of values
        If (CStr(key) = "") Then key = 0
        dsOutput.Tables.Add(dsInput.Tables(0).Clone())

        'Loop through to create a unique list of rows
        For i = 0 To dsInput.Tables(0).Rows.Count - 1

            ' Keys are compared as strings; arrRows always ends with an empty slot, which a new
            ' key fills before the array grows by one.
            If (Array.IndexOf(Of String)(arrRows, dsInput.Tables(0).Rows(i).Item(key)) < 0) Then
                arrRows(arrRows.Count - 1) = dsInput.Tables(0).Rows(i).Item(key)
                ' After the loop, the trailing empty slot is dropped so that arrRows holds exactly
                ' the distinct keys.
                ReDim Preserve arrRows(arrRows.Count)
            End If
        Next
        'Loop though and create an empty array to populate
        If (arrRows(arrRows.Count - 1) = Nothing) Then ReDim Preserve arrRows(arrRows.Count - 2)
        ReDim arrData(arrRows.Count - 1, dsInput.Tables(0).Columns.Count - 1)

        'now that we have a row wise array, we can force data into it
        For i = 0 To dsInput.Tables(0).Rows.Count - 1
            For x = 0 To dsOutput.Tables(0).Columns.Count - 1
                ' Empty and zero values are skipped, so they never overwrite a value taken from an
                ' earlier row with the same key.
                If (CStr(ValueOrDefault(dsInput.Tables(0).Rows(i).Item(x), "")) = "") Then Continue For
                arrData(Array.IndexOf(Of String)(arrRows, dsInput.Tables(0).Rows(i).Item(key)), x) = dsInput.Tables(0).Rows(i).Item(x)
            Next
        Next
        'now loop again, for however many rows we found, and create the output
        For r = 0 To arrRows.Count - 1
            drNew = dsOutput.Tables(0).NewRow

            For c = 0 To dsOutput.Tables(0).Columns.Count - 1
                ' A column named "#" is renumbered 1, 2, … in output row order.
                If (dsOutput.Tables(0).Columns(c).ColumnName = "#") Then arrData(r, c) = r + 1
                ' arrData holds text, so missing entries become "" in string columns and 0.0 in
                ' all others.
                If (dsOutput.Tables(0).Columns(c).DataType.Name = "String") Then
                    drNew.Item(c) = ValueOrDefault(arrData(r, c), "")
                Else
                    drNew.Item(c) = ValueOrDefault(arrData(r, c), 0.0)
                End If
            Next
            dsOutput.Tables(0).Rows.Add(drNew)
        Next


        Return dsOutput.Tables(0).Copy
    End Function

    Public Shared Sub doQueryAsync(ByVal strSQL As String, Optional ByVal blnFireAndForget As Boolean = True)
        Dim connAsync As New SqlConnection(Database.conn.ConnectionString)

        If (strSQL.ToUpper().IndexOf("SELECT") = 0) Then
            Try
                Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, connAsync)
                Dim ds As DataSet = New DataSet

            Catch
            End Try
        ElseIf (blnFireAndForget = True) Then
            ' Returns at once: the command runs to its end on a pool thread, which then closes
            ' its connection.
            Tasks.Task.Run(Sub() doQueryAsync(strSQL, False))
        Else

            Dim cm As SqlCommand = New SqlCommand(strSQL, connAsync)
            Dim ar As IAsyncResult
            Try

                ' Errors reach the caller, which waits for the command.
                connAsync.Open()
                ar = cm.BeginExecuteNonQuery()

                ' Polls every 10 ms, blocking this pool thread until the command finishes;
                ' EndExecuteNonQuery then raises any server error.
                While Not ar.IsCompleted()
                    Thread.Sleep(10)
                End While
                cm.EndExecuteNonQuery(ar)


            Finally
                connAsync.Close()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Replaces every missing, empty or zero field of the row in place with 0.0, and returns the
    ''' same row.
    ''' </summary>
    Public Shared Function CleanData(ByVal dr As DataRow) As DataRow
        For i = 0 To dr.ItemArray.Count - 1
            dr.Item(i) = ValueOrDefault(dr.Item(i), 0.0)
        Next
        Return dr
    End Function

    Public Shared Function CleanData(ByVal dt As DataTable) As DataTable
        For Each dr As DataRow In dt.Rows
            ' The call already changes the row; reassigning dr only rebinds the loop variable.
            dr = CleanData(dr)
        Next
        ' dt itself has already been changed; the caller receives a copy of it.
        Return dt.Copy
    End Function

    ''' <summary>
    ''' Pivots the rows of sql. Each distinct columnHeading value becomes a column, and value(2) of
    ''' each row fills that column. Rows are grouped whenever consecutive rows share the same
    ''' rowHeading values, so the source must be sorted by them. value(1) is the SQL expression that
    ''' types the pivot columns in the schema query.
    ''' </summary>
    Public Shared Function doQueryXTab(ByVal sql As String, ByVal rowHeading As Collection, ByVal columnHeading As String, ByVal value As Collection, Optional ByVal rowHeadingAlias As Collection = Nothing) As DataSet
        Dim cols As Collection = New Collection
        Dim dsSource As DataSet = Database.doQuery(sql)
        Dim dtblHead As DataTable
        Dim drhead As DataRow
        Dim strSelect As String = "SELECT "
        Dim strFrom As String
        Dim keys As String = ""
        Dim colKeys As String = ""
        Dim ds As DataSet
        Dim keyvalues As String
        Dim prevKeys As String

        For Each drData As Object In dsSource.Tables(0).Rows
            Try
                ' Collection.Add throws on a duplicate key, so only the first occurrence of each
                ' heading value is kept.
                cols.Add(CStr(drData.item(columnHeading)), drData.item(columnHeading))
            Catch
            End Try
        Next
        For i = 1 To rowHeading.Count
            Try
                ' When rowHeadingAlias is Nothing or lacks this heading, the lookup throws and the
                ' raw heading name is used instead.
                strSelect = strSelect & colKeys & rowHeadingAlias.Item(rowHeading(i)) & " AS '" & rowHeading(i) & "'"
                ' Headings that contain "#" are selected but left out of GROUP BY.
                If (rowHeading(i).ToString.Contains("#") = False) Then
                    keys = keys & colKeys & rowHeadingAlias.Item(rowHeading(i))
                End If
            Catch ex As Exception
                strSelect = strSelect & colKeys & rowHeading(i)
                If (rowHeading(i).ToString.Contains("#") = False) Then
                    keys = keys & colKeys & rowHeading(i)
                End If
            Finally
                colKeys = ","
            End Try
        Next
        For i = 1 To cols.Count
            strSelect = strSelect & colKeys & " " & value(1) & " AS '" & CStr(cols(i)).Replace("'", "''") & "'"
            colKeys = ","
        Next


        ' Cuts the text from FROM to the first clause found; WHERE is checked last and wins.
        ' Example: "…FROM t WHERE x=1 ORDER BY a" gives " FROM t ".
        strFrom = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"))
        If (sql.ToUpper.IndexOf("ORDER BY ") > 0) Then
            strFrom = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("ORDER BY ") - sql.ToUpper.IndexOf("FROM"))
        End If
        If (sql.ToUpper.IndexOf("GROUP BY ") > 0) Then
            strFrom = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("GROUP BY ") - sql.ToUpper.IndexOf("FROM"))
        End If
        If (sql.ToUpper.IndexOf("WHERE ") > 0) Then
            strFrom = " " & sql.Substring(sql.ToUpper.IndexOf("FROM"), sql.ToUpper.IndexOf("WHERE ") - sql.ToUpper.IndexOf("FROM"))
        End If


        ' When the first heading contains "#", keys begins with a comma, and that comma is removed
        ' here.
        If (keys.IndexOf(",") = 0) Then keys = keys.Substring(1)


        ' WHERE 1=0 returns no rows, so the query only supplies the output table's columns and
        ' types.
        strSelect = strSelect & strFrom & " WHERE 1=0 GROUP BY " & keys


        ds = Database.doQuery(strSelect)
        dtblHead = ds.Tables(0)

        For Each dr As Object In dsSource.Tables(0).Rows
            Try
                keyvalues = ""
                For i = 1 To rowHeading.Count
                    keyvalues = keyvalues & dr.item(rowHeading(i))
                Next
                ' A change in the concatenated heading values closes the current output row and
                ' starts a new one.
                If (prevKeys <> keyvalues) Then
                    If (drhead IsNot Nothing) Then ds.Tables(0).Rows.Add(Database.CleanData(drhead))

                    drhead = dtblHead.NewRow
                    prevKeys = ""
                    For i = 1 To rowHeading.Count
                        drhead.Item(rowHeading(i)) = dr.item(rowHeading(i))
                        prevKeys = prevKeys & dr.item(rowHeading(i))
                    Next
                End If


                ' The value is placed in the column named after this row's columnHeading value; a
                ' row that fails at any step is skipped.
                drhead.Item(cols(CStr(dr.item(columnHeading)))) = dr.item(value(2))
            Catch
            End Try
        Next
        ' Adds the final group, which the loop never closes.
        If (drhead IsNot Nothing) Then ds.Tables(0).Rows.Add(Database.CleanData(drhead))

        Return ds
    End Function

End Class
