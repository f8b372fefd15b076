Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Public Class Process
    ''' <summary>
    ''' Display name; the constructor derives ID and every table name from it by removing spaces.
    ''' </summary>
    Public Name As String
    Public ID As String
    Public Filename As String
    Public Path As String
    ''' <summary>
    ''' Staging table that the import methods fill and the data-quality and delete-marking steps
    ''' read; it is "stg" plus ID.
    ''' </summary>
    Public tblStaging As String
    Public tblMaster As String
    ''' <summary>
    ''' The dwd table name is set here, but no method in this class reads it.
    ''' </summary>
    Public tblDwd As String
    ''' <summary>
    ''' Warehouse fact table whose rows SetDeletes flags and DeleteDW removes, matched on strPeriod.
    ''' </summary>
    Public tblDwf As String
    Public doProcess As Boolean
    Public isValid As Boolean
    Public intRecordsTotal As Integer
    Public intRecordsImported As Integer
    Public intRecordsIserted As Integer
    Public intRecordsUpdated As Integer
    Public intRecordsDeleted As Integer
    ''' <summary>
    ''' Column names that LogDuplicates groups by.
    ''' </summary>
    Public PK() As String
    ''' <summary>
    ''' Must be assigned before setProgress or Progress run, because both use it directly.
    ''' </summary>
    Public barProcess As ProgressBar
    ''' <summary>
    ''' Holds the import file's details; it is set only when CheckLocalFile accepts a .csv file, and
    ''' ImportLocalFile and ArchiveFile read it.
    ''' </summary>
    Public srImport As StreamReader
    Public fiImport As FileInfo

    Sub New(Name As String, Filename As String, Path As String, Optional strPKs As String = "")
        Me.Name = Name
        Me.ID = Name.Replace(" ", "")
        Me.Filename = Filename
        Me.Path = Path
        Me.tblStaging = "stg" & Me.ID
        Me.tblMaster = "mst" & Me.ID
        Me.tblDwd = "dwd" & Me.ID
        Me.tblDwf = "dwf" & Me.ID
        Me.intRecordsTotal = Me.intRecordsImported = Me.intRecordsIserted = Me.intRecordsUpdated = Me.intRecordsDeleted = 0
        Me.doProcess = True
        ' Splits a comma-separated list of key columns, so "Code,Branch" becomes two PK entries.
        Me.PK = strPKs.Split(",")
    End Sub
    Sub New(Name As String, Filename As String, Path As String, arrPK() As String)
        ' Runs the main constructor without a key list, then replaces PK with the given array.
        Me.New(Name, Filename, Path)
        Me.PK = arrPK
    End Sub

    ' DOWNLOAD (copy)
    Public Sub DownloadFile()
        Try
            ' Path and Filename are joined with no separator added, so Path must end with one.
            If File.Exists(Me.Path & Me.Filename) Then
                'copy file from Path to Imports
                File.Copy(Me.Path & Me.Filename, My.Settings.dirImports & Me.Filename, True)
                ' Every outcome is logged and no exception leaves this method, so callers cannot
                ' tell success from failure except through the log.
                WriteLog("info", Me.Name, "File Download", "File downloaded", 0, "stgJalroliaLog")
            Else
                WriteLog("warning", Me.Name, "File Download", "File not found! [" & Me.Path & Me.Filename & "]", 0, "stgJalroliaLog")
            End If
        Catch ex As Exception
            WriteLog("error", Me.Name, "File Download", "Error downloading file! [" & ex.Message & vbCrLf & ex.StackTrace & "]", 0, "stgJalroliaLog")
        End Try

    End Sub

    ' Check local file (file version)
    Public Sub CheckLocalFile()
        Try
            If File.Exists(My.Settings.dirImports & Me.Filename) Then
                'File exists check line count
                Dim fi As New FileInfo(My.Settings.dirImports & Me.Filename)
                Dim sr As StreamReader
                ' Only a .csv extension is accepted, and fiImport is set only in that case.
                Select Case fi.Extension
                    Case ".csv"
                        Me.isValid = True
                        Me.fiImport = fi
                    Case Else
                        Me.isValid = False
                        WriteLog("error", Me.Name, "File Import", "Error reading record! Unsupported file type [" & fi.FullName & "]", 0, "stgJalroliaLog")
                        Exit Sub
                End Select
                sr = New StreamReader(fi.FullName)
                ' Counts every line, header included, and adds the count to intRecordsTotal. For
                ' example, a header plus 3 data rows adds 4.
                While sr.EndOfStream = False
                    sr.ReadLine()
                    Me.intRecordsTotal += 1
                End While
                sr.Close()
                ' Sizes the progress bar from the line count, so barProcess must already be
                ' assigned.
                Me.setProgress()
            Else
                Me.isValid = False
            End If
        Catch ex As Exception
            WriteLog("error", Me.Name, "File Import", "Error reading file! [" & ex.Message & vbCrLf & ex.StackTrace & "]", 0, "stgJalroliaLog")
        End Try
    End Sub
    Public Sub ClearStagingTable()
        Database.doQuery("TRUNCATE TABLE " & Me.tblStaging)
    End Sub

    ' IMPORT
    Public Sub ImportLocalFile()
        Dim intImportCount As Integer
        Dim strQuery As String
        ' Declared as Object, so the TextFieldParser members are late-bound.
        Dim tfp As Object
        Dim blnImportInterrupted As Boolean = False

        Dim Fields() As String

        'Read file and import data
        tfp = New TextFieldParser(Me.fiImport.FullName)
        'Write the number of records to be imported
        WriteLog("info", Me.Name, "File Import", "Import Start: {0/" & Me.intRecordsTotal & "}", 0, "stgJalroliaLog")

        Select Case Me.fiImport.Extension
            Case ".csv"
                tfp.TextFieldType = FieldType.Delimited
                tfp.Delimiters = {","}
                tfp.HasFieldsEnclosedInQuotes = True
            Case Else
                WriteLog("error", Me.Name, "File Import", "Error reading record! Unsupported file type [" & Me.fiImport.FullName & "]", 0, "stgJalroliaLog")
                Me.isValid = False
                Exit Sub
        End Select

        Try
            ' The first row is read as the header and never inserted. If this read fails, the
            ' parser is closed and the error goes to the caller.
            Fields = tfp.ReadFields()
        Catch
            tfp.Close()
            Throw
        End Try
        intImportCount += 1

        ' Each remaining row is inserted separately. A failing row is logged by exception type and
        ' the loop moves on, so one bad record does not stop the import.
        While Not tfp.endOfData And Not blnImportInterrupted
            Try
                Try
                    Fields = tfp.ReadFields()
                    intImportCount += 1
                    ' The base sqlInsertStaging returns Nothing, so a derived class has to supply
                    ' the per-record statement.
                    strQuery = Me.sqlInsertStaging(Fields)
                    'The record's fields go with the statement as @p0, @p1, ...
                    Database.doQuery(strQuery, Fields)
                Catch ex As InvalidCastException
                    WriteLog("warning", Me.Name, "File Import", "Invalid record: [" & ex.Message & "] {" & intImportCount & "/" & Me.intRecordsTotal & "}", 0, "stgJalroliaLog")
                Catch ex As SqlException
                    If intImportCount > 1 Then
                        WriteLog("warning", Me.Name, "File Import", "Error reading record: [" & ex.Message & " :: " & strQuery & "] {" & intImportCount & "/" & Me.intRecordsTotal & "}", 0, "stgJalroliaLog")
                    End If
                Catch ex As MalformedLineException
                    WriteLog("warning", Me.Name, "File Import", "Error reading record: Malformed data record! [" & ex.Message & "] {" & intImportCount & "/" & Me.intRecordsTotal & "}", 0, "stgJalroliaLog")
                Catch ex As Exception
                    WriteLog("error", Me.Name, "File Import", "Error reading record! [" & ex.Message & "] {" & intImportCount & "/" & Me.intRecordsTotal & "}", 0, "stgJalroliaLog")
                End Try
            Finally
                ' Runs for every data row, failed ones too. With 4 counted lines the bar takes 3
                ' steps, because the header row never steps it.
                Me.Progress()
            End Try

        End While
        Try
            tfp.Close()
            tfp = Nothing
        Catch ex As Exception
        End Try

        Dim drw As DataRow
        ' The reported figure is the staging table's row count, so it includes any rows already
        ' there if ClearStagingTable was not called first.
        drw = Database.getRow("SELECT count(*) as intRecords FROM " & Me.tblStaging, False)
        WriteLog("info", Me.Name, "File Import", "Import Completed: {" & drw("intRecords") & "/" & Me.intRecordsTotal & " records imported}", 0, "stgJalroliaLog")
    End Sub

    Public Sub ImportView()
        Dim strQuery As String
        ' Path holds the source view's name here. The source rows are counted through DbHelper,
        ' while the staging count uses Database.
        Me.intRecordsTotal = DbHelper.countRows("SELECT * FROM " & Me.Path)
        Try
            ' Uses the parameterless overload, so the whole view is loaded by one statement and
            ' the bar advances only once.
            strQuery = Me.sqlInsertStaging()
            DbHelper.doQuery(strQuery)
        Catch ex As Exception
            WriteLog("error", Me.Name, "View Import", "Import Error! [" & ex.Message & "]", 0, "stgJalroliaLog")
        Finally
            Me.Progress()
        End Try
        Dim drw As DataRow
        drw = Database.getRow("SELECT count(*) as intRecords FROM " & Me.tblStaging, False)
        WriteLog("info", Me.Name, "View Import", "Import Completed: {" & drw("intRecords") & "/" & Me.intRecordsTotal & " records imported}", 0, "stgJalroliaLog")

    End Sub

    ' ARCHIVE
    Public Sub ArchiveFile()
        Try
            ' Copies rather than moves, and appends a timestamp plus the extension again, so
            ' "sales.csv" becomes "sales.csv.<yyyyMMddHHmmss>.csv". It needs fiImport, so
            ' CheckLocalFile must have accepted the file first.
            File.Copy(My.Settings.dirImports & Me.Filename, My.Settings.dirImported & Me.Filename & "." & DateTime.Now.ToString("yyyyMMddHHmmss") & Me.fiImport.Extension, True)
        Catch ex As Exception
            WriteLog("warning", Me.Name, "ArchiveFile", "Error archiving file [" & ex.Message & "] ", 0, "stgJalroliaLog")
        End Try
    End Sub
    ' PROGRESS TRACKING
    Public Sub setProgress()
        ' A total of zero or less leaves the bar's range and value as they were.
        Select Case Me.intRecordsTotal
            Case Is > 0
                Me.barProcess.Maximum = Me.intRecordsTotal
                Me.barProcess.Step = 1
                Me.barProcess.Value = 0
        End Select

    End Sub
    Public Sub Progress()
        Try
            Me.barProcess.PerformStep()
            ' Redraws only on every tenth value, which keeps the number of repaints down on large
            ' files.
            If Me.barProcess.Value Mod 10 = 0 Then
                Me.barProcess.Refresh()
            End If
        Catch ex As Exception
            Me.barProcess.Value = Me.barProcess.Maximum
        End Try
    End Sub
    Public Sub LogProcessStart()
        WriteLog("info", Me.Name, "Process Start", "Process Start: " & DateTime.Now.ToString("u"), 0, "stgJalroliaLog")
    End Sub
    Public Sub LogProcessCompleted()
        WriteLog("info", Me.Name, "Process Completed", "Process Completed: " & DateTime.Now.ToString("u"), 0, "stgJalroliaLog")
    End Sub

    ' DATA QUALITY
    Public Sub LogDuplicates()
        Dim strKey As String = ""
        Dim strQuery As String = ""
        ' Returns one row per key combination that appears more than once, so each duplicated key
        ' is logged once however many copies exist. The HAVING clause expects the staging table to
        ' have an ID column.
        strQuery = "SELECT " & String.Join(", ", Me.PK) & " FROM " & Me.tblStaging & " GROUP BY " & String.Join(", ", Me.PK) & " HAVING COUNT(ID) > 1 "
        Dim row As DataRow
        Dim ds As DataSet = Database.doQuery(strQuery)
        For Each row In ds.Tables(0).Rows
            ' A key row ("A1","X") becomes A1', 'X, which the message then wraps as 'A1', 'X'.
            strKey = String.Join("', '", row.ItemArray)
            WriteLog("warning", Me.Name, "Duplicate Records", "Duplicate records on PK found: '" & strKey & "' [" & String.Join(", ", Me.PK) & "]", 0, "stgJalroliaLog")
        Next
    End Sub

    ' MARK FOR DELETION
    Public Sub SetDeletes(strDateSelector As String, blnPartialImport As Boolean)
        ' A partial import leaves warehouse rows unflagged, so DeleteDW removes nothing for it.
        If blnPartialImport = True Then
            Exit Sub
        End If
        Dim row As DataRow
        ' strDateSelector is put into the SQL as an expression, aliased strPeriod, and yields each
        ' distinct period found in staging.
        Dim ds As DataSet = Database.doQuery("SELECT " & strDateSelector & " as strPeriod FROM " & Me.tblStaging & " GROUP BY " & strDateSelector & " ")
        For Each row In ds.Tables(0).Rows
            ' Only rows not yet flagged are updated, and single quotes in the period are doubled
            ' before it goes into the literal.
            Database.doQuery("UPDATE " & Me.tblDwf & " SET blnDelete = 1 WHERE strPeriod = '" & row("strPeriod").ToString().Replace("'", "''") & "' AND blnDelete = 0")
            WriteLog("debug", Me.Name, "DW pre-delete", "blnDelete set for " & row("strPeriod") & " {#" & Database.intRows & " records}", 0, "stgJalroliaLog")
        Next

    End Sub
    Public Sub DeleteDW()
        ' Removes every flagged row in the table, so SetDeletes must run before this for the
        ' current periods.
        Database.doQuery("DELETE FROM " & Me.tblDwf & " WHERE blnDelete = 1")
        WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Deleted.", 0, "stgJalroliaLog")
    End Sub

    ''' <summary>
    ''' Overridden to build the insert for one parsed record.
    ''' </summary>
    Public Overridable Function sqlInsertStaging(dr() As String) As String
        Return Nothing
    End Function
    ''' <summary>
    ''' Overridden to build a single set-based insert from the source view.
    ''' </summary>
    Public Overridable Function sqlInsertStaging() As String
        Return Nothing
    End Function

End Class
