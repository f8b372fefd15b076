' Runs one named export job: it counts the rows its SQL returns, writes the full query result to a
' file in the exports directory, then copies that file to the job's target path. Run drives this
' sequence, and the progress bar must be assigned before Run because setProgress, Progress and the
' outcome colours all use it. dataExport receives this instance along with the data, and Progress
' advances the bar one step per call within the Maximum that setProgress takes from the count.
Imports System.IO

Public Class Export_Process

#Region "Properties"
    Public Name As String
    Public ID As String
    Public Filename As String
    Public Path As String
    Public SQL As String
    Public doProcess As Boolean
    Public isValid As Boolean
    Public intRecordsTotal As Integer
    Public intRecordsExported As Integer
    Public PrimaryKeyColumns() As String
    Public barProcess As ProgressBar
    Public srExport As StreamReader
    Public fiExport As FileInfo
    Dim ds As DataSet


#End Region
    Public Sub New(ByVal Name As String, ByVal Filename As String, ByVal Path As String, ByVal strSQL As String)
        Me.Name = Name
        ' ID is the name with its spaces removed, so "Daily Sales" gives "DailySales".
        Me.ID = Name.Replace(" ", "")
        Me.Filename = Filename
        Me.Path = Path
        Me.SQL = strSQL
        ' -1 means the count is not known yet.
        Me.intRecordsTotal = -1
        Me.doProcess = True
    End Sub

    Public Sub Run()
        LogProcessStart()

        '' Get the Total Records
        Dim drRowCount As DataRow
        ' Only the last ORDER BY, found without regard to case, is cut off before the query is
        ' wrapped as a derived table. For example, "SELECT a FROM t ORDER BY a" becomes "SELECT
        ' COUNT(*) AS intCount FROM (SELECT a FROM t ) as tblCount".
        Dim intLastOrderPos As Integer = Me.SQL.ToUpper.LastIndexOf("ORDER BY")
        Dim strCount As String
        If intLastOrderPos > -1 Then
            strCount = "SELECT COUNT(*) AS intCount FROM (" + Me.SQL.Substring(0, intLastOrderPos) + ") as tblCount"
        Else
            strCount = "SELECT COUNT(*) AS intCount FROM (" + Me.SQL + ") as tblCount"
        End If
        drRowCount = Database.getRow(strCount, False)
        ' If no row comes back, intRecordsTotal stays -1 and setProgress leaves the bar as it is.
        If Not drRowCount Is Nothing Then
            intRecordsTotal = drRowCount("intCount")
        End If
        setProgress()

        ' The upload runs only after a successful export, and the bar colour shows which way the
        ' export went.
        Dim blnExported As Boolean = ExportLocalFile()
        If blnExported = True Then
            Me.barProcess.BackColor = Color.DarkOrchid
            Me.barProcess.Style = ProgressBarStyle.Continuous
            Me.barProcess.Refresh()
            UploadFile()
        Else
            Me.barProcess.BackColor = Color.DarkRed
            Me.barProcess.Style = ProgressBarStyle.Blocks
            Me.barProcess.Refresh()
        End If
        LogProcessCompleted()
    End Sub

    Public Function ExportLocalFile() As Boolean
        WriteLog("info", Me.Name, "File Export", "Export Start: {0/" & intRecordsTotal & "}", 0, "stgJalroliaLog")
        ' The full query runs again here, separately from the count, and its first table is what
        ' gets written.
        Me.ds = Database.doQuery(Me.SQL)
        Dim dtr As New dataExport(Me.ds.Tables(0), My.Settings.dirExports + Me.Filename, Me, Me.Name)
        dtr.Execute()   ' do it.
        If dtr.blnError Then
            WriteLog("warning", Me.Name, "File Export", "Export Failed: " + dtr.Message, 0, "stgJalroliaLog")
            Return False
        Else
            WriteLog("info", Me.Name, "File Export", "Export Completed: {" & dtr.intRecordsExported & "/" & intRecordsTotal & " records exported to " + dtr.Filename + "}", 0, "stgJalroliaLog")
            Return True
        End If
    End Function

    Public Sub UploadFile()
        Try
            If IO.File.Exists(My.Settings.dirExports + Me.Filename) Then
                ' Any existing file at the target is overwritten. Path is joined to the file name
                ' as plain text, so it must end with a directory separator.
                IO.File.Copy(My.Settings.dirExports + Me.Filename, Me.Path & Filename, True)
                WriteLog("info", Me.Name, "File Upload", "File uploaded to " & Me.Path & Filename, 0, "stgJalroliaLog")
            Else
                WriteLog("warning", Me.Name, "File Upload", "Upload directory not found! [" & My.Settings.dirExports + Filename & "]", 0, "stgJalroliaLog")
            End If
        Catch ex As Exception
            WriteLog("error", Me.Name, "File Upload", "Error uploading file! [" & ex.Message & vbNewLine & ex.StackTrace & "]", 0, "stgJalroliaLog")
        End Try
    End Sub

#Region "Progress Bar Functions"
    Public Sub setProgress()
        ' A total of zero or the unknown -1 leaves Maximum and Value unchanged.
        If Me.intRecordsTotal > 0 Then
            Me.barProcess.Maximum = Me.intRecordsTotal
            Me.barProcess.Value = 0
        End If
    End Sub

    Public Sub Progress()
        Try
            Me.barProcess.PerformStep()
            ' The bar is redrawn only when its value is a multiple of ten, which limits repainting
            ' on large exports.
            If Me.barProcess.Value Mod 10 = 0 Then
                Me.barProcess.Refresh()
            End If
        Catch ex As Exception
            ' Any failure while stepping leaves the bar shown as full.
            Me.barProcess.Value = Me.barProcess.Maximum
        End Try
    End Sub
    Public Sub LogProcessStart()
        WriteLog("info", Me.Name, "Process Start", "Process Start: " & DateTime.Now.ToString("u"), 0, "stgJalroliaLog")
    End Sub
    Public Sub LogProcessCompleted()
        WriteLog("info", Me.Name, "Process Completed", "Process Completed: " & DateTime.Now.ToString("u"), 0, "stgJalroliaLog")
    End Sub
#End Region
End Class
