''' <summary>
''' Three import processes and one export helper. Each *_Process class is built from an existing
''' Process and runs a fixed pipeline in Run: fetch and check the file; if it is still valid, reload
''' the staging table and archive the file; then, if still valid, log duplicates, mark deletes, run
''' two stored warehouse queries and delete. Its sqlInsertStaging turns one split row into an INSERT
''' for that process's staging table and throws InvalidCastException when a key, date or numeric
''' field fails its check. dataExport writes a DataTable to a pipe-delimited text file, counts
''' exported and failed rows, and reports each row to an optional Export_Process.
''' </summary>
Public Class OffconSurvey_Process
    Inherits Process

    ''' <summary>
    ''' Copies the name, filename, path and PK into the base and shares the source's progress bar
    ''' object, so this instance's progress shows on the caller's bar.
    ''' </summary>
    Public Sub New(Process As Process)
        ' Constructor to mimic a copy function
        MyBase.New(Process.Name, Process.Filename, Process.Path, Process.PK)
        Me.barProcess = Process.barProcess
    End Sub

    ''' <summary>
    ''' isValid is tested again after the import block, so the warehouse steps run only if it is
    ''' still true once import and archive finish; LogProcessCompleted runs in every case.
    ''' </summary>
    Public Sub Run()
        LogProcessStart()

        DownloadFile()
        CheckLocalFile()
        If Me.isValid Then
            ClearStagingTable()
            ImportLocalFile()
            ArchiveFile()
        End If

        If Me.isValid Then
            ' The bar turns DarkOrchid and Continuous while the warehouse steps run. Refresh
            ' repaints it at once because the following calls run on the same thread before the UI
            ' can paint.
            Me.barProcess.BackColor = Drawing.Color.DarkOrchid
            Me.barProcess.Style = ProgressBarStyle.Continuous
            Me.barProcess.Refresh()

            LogDuplicates()
            ' The key expression takes the first six of the eight characters that sqlInsertStaging
            ' requires in the survey date. The partial-import choice comes from the main form's
            ' checkbox.
            SetDeletes("LEFT(strDateSurveyed,6)", frmMain.chkPartialImport.Checked)
            ProcessDW()
            DeleteDW()

            ' Only the style is restored; the bar keeps the DarkOrchid colour.
            Me.barProcess.Style = ProgressBarStyle.Blocks
            Me.barProcess.Refresh()
        End If

        LogProcessCompleted()
    End Sub

    ''' <summary>
    ''' Loads the SQL text stored in sysQuery rows 21 and 22 and runs them in order, update then
    ''' insert. Each has its own Try, so a failed update is logged as a warning and the insert still
    ''' runs. Database.intRows is read right after doQuery to report that query's row count. The
    ''' getRow calls sit outside the Try blocks, so an exception there leaves ProcessDW.
    ''' </summary>
    Public Sub ProcessDW()
        Dim dr As DataRow

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 21", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Updated.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 22", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Inserted.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

    End Sub

    Public Overrides Function sqlInsertStaging(dr As String()) As String

        dr(1) = Database.CleanString(dr(1))
        dr(3) = Database.CleanString(dr(3))

        ' Only emptiness is checked for the customer number and product code. The survey date only
        ' has to be exactly eight characters long; its content is not checked.
        If dr(0) = "" Then Throw New InvalidCastException("Invalid Customer Number! '" & dr(0) & "'")
        If dr(2) = "" Then Throw New InvalidCastException("Invalid Product Code! '" & dr(2) & "'")
        If dr(13).Length <> 8 Then Throw New InvalidCastException("Invalid Survey Date! '" & dr(13) & "'")

        ' Field 13 is the date and is skipped. "12.5" and "True" pass, but "" and "1,5" throw
        ' because NumberStyles.Float does not allow thousands separators.
        For i As Integer = 4 To 25
            If i <> 13 Then dr(i) = NumericField(dr(i))
        Next

        Return "INSERT INTO stgOffconSurvey (strCustomerNo, strCustomerName, strProdCode, strProductDesc, " &
            "blnDistribution, dblRSP, blnDisplayBin, blnDisplayGondola, " &
            "blnDisplayTill, intFacings, blnShelvingAccessible, blnShelvingPlinth, blnShelvingNone, " &
            "strDateSurveyed, blnLocation_AbsolutBlue_Next_To_White_Spirits, blnLocation_AbsolutFlavours_Next_To_AbsolutBlue, " &
            "blnLocation_BlackGrouse_Next_To_TFG, blnLocation_Bombay_Next_To_White_Spirits, blnLocation_FamousGrouse_Next_To_Bells, " &
            "blnLocation_JSDB_Next_To_White_JackDaniels, blnLocation_SocoLiquerCategory, blnLocation_Soco_Next_To_SpicedGold, " &
            "blnLocation_SocoWhiskeyCategory, blnLocation_TullamoreDew_Next_To_Jameson, blnDisplay_Pallet, blnDisplay_PDU" &
            ") " &
            "VALUES (@p0, '" & dr(1) & "', @p2, '" & dr(3) & "', " & dr(4) & ", " & dr(5) & ", " & dr(6) & ", " & dr(7) & ", " & dr(8) & ", " & dr(9) & ", " & dr(10) & ", " & dr(11) & ", " & dr(12) & ", " &
            "@p13, " & dr(14) & ", " & dr(15) & ", " & dr(16) & ", " & dr(17) & ", " & dr(18) & ", " & dr(19) & ", " & dr(20) & ", " & dr(21) & ", " & dr(22) & ", " & dr(23) & ", " & dr(24) & ", " & dr(25) & ")"

    End Function

    ''' <summary>
    ''' Validates only and returns the text unchanged, so whatever was accepted is written into the
    ''' SQL as written. Float allows surrounding spaces and exponents, so " 7 " and "1e3" pass as
    ''' given, and "False" passes through Boolean.TryParse.
    ''' </summary>
    Private Shared Function NumericField(value As String) As String
        Dim d As Double
        Dim b As Boolean
        If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) OrElse Boolean.TryParse(value, b) Then Return value
        Throw New InvalidCastException("Invalid numeric value! '" & value & "'")
    End Function

End Class


Public Class OnconSurvey_Process
    Inherits Process

    ''' <summary>
    ''' Same copy constructor as the other processes: base fields come from the source Process and
    ''' the progress bar object is shared.
    ''' </summary>
    Public Sub New(Process As Process)
        ' Constructor to mimic a copy function
        MyBase.New(Process.Name, Process.Filename, Process.Path, Process.PK)
        Me.barProcess = Process.barProcess
    End Sub

    ''' <summary>
    ''' Same pipeline and ordering as OffconSurvey_Process.Run; the delete key is again the first
    ''' six characters of strDateSurveyed.
    ''' </summary>
    Public Sub Run()
        LogProcessStart()

        DownloadFile()
        CheckLocalFile()
        If Me.isValid Then
            ClearStagingTable()
            ImportLocalFile()
            ArchiveFile()
        End If

        If Me.isValid Then
            Me.barProcess.BackColor = Drawing.Color.DarkOrchid
            Me.barProcess.Style = ProgressBarStyle.Continuous
            Me.barProcess.Refresh()

            LogDuplicates()
            SetDeletes("LEFT(strDateSurveyed,6)", frmMain.chkPartialImport.Checked)
            ProcessDW()
            DeleteDW()

            Me.barProcess.Style = ProgressBarStyle.Blocks
            Me.barProcess.Refresh()
        End If

        LogProcessCompleted()
    End Sub

    ''' <summary>
    ''' Same update-then-insert pattern, using sysQuery rows 23 and 24.
    ''' </summary>
    Public Sub ProcessDW()
        Dim dr As DataRow

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 23", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Updated.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 24", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Inserted.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

    End Sub

    ''' <summary>
    ''' Uses only fields 0 to 7. Unlike the other processes, no placeholders are used: the customer
    ''' number and survey date are cleaned and quoted inline. The 13 columns the file does not
    ''' supply are written as literal 0.
    ''' </summary>
    Public Overrides Function sqlInsertStaging(dr As String()) As String
        dr(1) = Database.CleanString(dr(1))
        dr(2) = Database.CleanString(dr(2))
        If dr(0) = "" Then Throw New InvalidCastException("Invalid Customer Number! '" & dr(0) & "'")
        ' The SKU check runs on the value after CleanString has been applied.
        If dr(2) = "" Then Throw New InvalidCastException("Invalid SKU! '" & dr(2) & "'")
        If dr(7).Length <> 8 Then Throw New InvalidCastException("Invalid Survey Date! '" & dr(7) & "'")

        ' Fields 3 to 6 fill the distribution, RSP and two visibility columns, so each must parse
        ' as a number or a Boolean.
        For i As Integer = 3 To 6
            dr(i) = NumericField(dr(i))
        Next

        Return "INSERT INTO stgOnconSurvey (strCustomerNo, strCustomerName, strBrand, blnDistribution, dblRSP, blnPermanentVisibility, blnTemporaryVisibility, blnDisplayOptic, blnDisplaySpeedRail, blnVisibleAccessories, blnVisibleClothing, blnVisibleMenu, blnVisibleSignage, strDateSurveyed, blnBrandedWallsMirrors, blnLightBoxes, blnFridges, blnBrandArea, blnPlinth, blnPerfectServeTools, blnGeneralVisibility) " &
            "VALUES ('" & Database.CleanString(dr(0)) & "', '" & dr(1) & "', '" & dr(2) & "', " & dr(3) & ", " & dr(4) & "," & dr(5) & "," & dr(6) & ", 0, 0, 0, 0, 0, 0, '" & Database.CleanString(dr(7)) & "', 0, 0, 0, 0, 0, 0, 0)"
    End Function

    Private Shared Function NumericField(value As String) As String
        Dim d As Double
        Dim b As Boolean
        If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) OrElse Boolean.TryParse(value, b) Then Return value
        Throw New InvalidCastException("Invalid numeric value! '" & value & "'")
    End Function

End Class

Public Class RepCalls_Process
    Inherits Process

    ''' <summary>
    ''' Copies the base fields and shares the source's progress bar, as the survey processes do.
    ''' </summary>
    Public Sub New(Process As Process)
        ' Constructor to mimic a copy function
        MyBase.New(Process.Name, Process.Filename, Process.Path, Process.PK)
        Me.barProcess = Process.barProcess
    End Sub

    ''' <summary>
    ''' Same pipeline as the survey processes, but deletes are keyed on the first six characters of
    ''' strDate.
    ''' </summary>
    Public Sub Run()
        LogProcessStart()

        DownloadFile()
        CheckLocalFile()
        If Me.isValid Then
            ClearStagingTable()
            ImportLocalFile()
            ArchiveFile()
        End If

        If Me.isValid Then
            Me.barProcess.BackColor = Drawing.Color.DarkOrchid
            Me.barProcess.Style = ProgressBarStyle.Continuous
            Me.barProcess.Refresh()

            LogDuplicates()
            SetDeletes("LEFT(strDate,6)", frmMain.chkPartialImport.Checked)
            ProcessDW()
            DeleteDW()

            Me.barProcess.Style = ProgressBarStyle.Blocks
            Me.barProcess.Refresh()
        End If

        LogProcessCompleted()
    End Sub

    ''' <summary>
    ''' Same update-then-insert pattern, using sysQuery rows 29 and 30.
    ''' </summary>
    Public Sub ProcessDW()
        Dim dr As DataRow

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 29", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Updated.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

        dr = Database.getRow("SELECT * FROM sysQuery WHERE ID = 30", False)
        Try
            Database.doQuery(dr.Item("memQuery"))
            WriteLog("info", Me.Name, "Process DataWarehouse", Database.intRows & " record(s) Inserted.", 0, "stgJalroliaLog")
        Catch ex As Exception
            WriteLog("warning", Me.Name, "Process DataWarehouse", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try

    End Sub

    Public Overrides Function sqlInsertStaging(dr As String()) As String
        dr(1) = Database.CleanString(dr(1))
        dr(3) = Database.CleanString(dr(3))
        dr(11) = Database.CleanString(dr(11))
        dr(12) = Database.CleanString(dr(12))

        If dr(0).Length <> 8 Then Throw New InvalidCastException("Invalid Date! '" & dr(0) & "'")
        If dr(2) = "" Then Throw New InvalidCastException("Invalid Rep ID! '" & dr(2) & "'")

        ' Fields 11 and 12 are free-text detail columns, so they skip the numeric check; all other
        ' fields from 4 to 15 must parse.
        For i As Integer = 4 To 15
            If i <> 11 AndAlso i <> 12 Then dr(i) = NumericField(dr(i))
        Next

        Return "INSERT INTO stgRepCalls(strDate, strRepName, RepID, strRegionDesc2, intAppointmentScheduled, intAppointmentOpen, intAppointmentCompleted, intAppointmentCompletedNoAccount, intAppointmentCancelled, intOutOfOfficeScheduled, intSpecialActivityScheduled, memOutOfOfficeDetails, memSpecialActivityDetails, intSurveyOn, intSurveyOff, intOrders) " &
            "VALUES (@p0, '" & dr(1) & "', @p2, '" & dr(3) & "', " & dr(4) & ", " & dr(5) & ", " & dr(6) & ", " & dr(7) & ", " & dr(8) & ", " & dr(9) & ", " & dr(10) & ", '" & dr(11) & "', '" & dr(12) & "', " & dr(13) & ", " & dr(14) & ", " & dr(15) & ")"
    End Function

    Private Shared Function NumericField(value As String) As String
        Dim d As Double
        Dim b As Boolean
        If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) OrElse Boolean.TryParse(value, b) Then Return value
        Throw New InvalidCastException("Invalid numeric value! '" & value & "'")
    End Function

End Class

''' <summary>
''' Holds one export job: the source table, the target file and the counts and message reported
''' after Execute.
''' </summary>
Public Class dataExport

    Public intRecordsTotal As Integer
    Public intRecordsExported As Integer
    Public intRecordsFail As Integer
    Public Message As String = ""
    Public DT As DataTable
    Public Filename As String
    Public ProcessName As String = ""
    Public blnError As Boolean = False
    Public ParentProcess As Export_Process

    Public Sub New(table As DataTable, filename As String, Optional ep As Export_Process = Nothing, Optional ProcessName As String = "Export Class")
        Me.Filename = filename
        Me.DT = table
        Me.intRecordsTotal = Me.DT.Rows.Count
        Me.intRecordsExported = 0
        ' Every row counts as failed until Execute runs and replaces the counts.
        Me.intRecordsFail = Me.DT.Rows.Count
        Me.ProcessName = ProcessName
        ParentProcess = ep
    End Sub

    ''' <summary>
    ''' Builds the whole file in memory: a header of column names, then one line per row. H is
    ''' empty, so values are not wrapped in quotes.
    ''' </summary>
    Public Sub Execute()
        Dim intCounter As Integer = 0
        Dim sb As New Text.StringBuilder
        Dim H As String = ""
        Dim delim As String = "|"
        Dim I As String = ""

        For Each dc As DataColumn In DT.Columns
            sb.Append(H & dc.ToString & H & delim)
        Next
        ' Replaces only the last character, the trailing pipe, with CRLF. With columns A and B,
        ' "A|B|" becomes "A|B" followed by a line break.
        sb.Replace(delim, vbCrLf, sb.Length - 1, 1)

        For Each dr As DataRow In DT.Rows
            Try
                For r As Integer = 0 To DT.Columns.Count - 1
                    I = dr(r).ToString
                    ' Removes double quotes, commas, percent signs, semicolons and pipes from each
                    ' value, so "1,234%" is written as 1234 and never breaks the delimiter.
                    I = I.Replace(Chr(34), "")
                    I = I.Replace(",", "")
                    I = I.Replace("%", "")
                    I = I.Replace(";", "")
                    I = I.Replace(delim, "")

                    sb.Append(H & I & H & delim)
                Next
                sb.Replace(delim, vbCrLf, sb.Length - 1, 1)
                ' Only rows that finish every column are counted. A row that throws is logged with
                ' the running count and total.
                intCounter += 1
            Catch ex As Exception
                WriteLog("error", Me.ProcessName, "Export Import", "Error writing record! [" & ex.Message & "] {" & intCounter & "/" & intRecordsTotal & "}", 0, "stgJalroliaLog")
            Finally
                ' Progress is reported once per row, whether the row succeeded or failed.
                If Not IsNothing(ParentProcess) Then ParentProcess.Progress()
            End Try
        Next

        Me.intRecordsExported = intCounter
        ' Failed is derived from the totals. For example, 100 rows with 97 written gives 3 failed.
        Me.intRecordsFail = Me.intRecordsTotal - intCounter
        Try
            ' Overwrites any existing file using the system default encoding. A write error sets
            ' blnError and puts the message and stack trace in Message instead of throwing.
            My.Computer.FileSystem.WriteAllText(Me.Filename, sb.ToString, False, System.Text.Encoding.Default)
            Me.Message = "Export complete: " & Me.Filename
            Me.blnError = False
        Catch ex As Exception
            Me.blnError = True
            Me.Message = ex.Message & vbCrLf & ex.StackTrace
        End Try


    End Sub

End Class
