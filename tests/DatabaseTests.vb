Imports System.Data.SqlClient

''' <summary>Reads and seeds the database through the SQL Server stand-in, with parameters.</summary>
Public Module TestDb
    Public Function Exec(sql As String, ParamArray values As Object()) As Integer
        Using conn As New SqlConnection(Database.conn.ConnectionString)
            Using cmd As New SqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Binds values the same way as Exec but fills and returns a DataTable; the adapter opens and
    ''' closes the connection by itself.
    ''' </summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As DataTable
        Using conn As New SqlConnection(Database.conn.ConnectionString)
            Using da As New SqlDataAdapter(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        ' Returns the first column of the first row. A query with no rows throws instead of giving
        ' Nothing, and the value keeps the type the server sent.
        Return Rows(sql, values).Rows(0)(0)
    End Function

    ' The messages that the SMTP stand-in kept while the action ran.
    Public Function NewMail(action As Action) As String()
        Dim folder As String = Environment.GetEnvironmentVariable("ALNETOR_MAIL_DIR")
        IO.Directory.CreateDirectory(folder)
        Dim before As String() = IO.Directory.GetFiles(folder)
        action()
        ' Files that existed before the action are left out, so only the messages written while it
        ' ran are returned, sorted by file name and read as text.
        Return IO.Directory.GetFiles(folder).Except(before).OrderBy(Function(f) f).Select(Function(f) IO.File.ReadAllText(f)).ToArray()
    End Function
End Module

' The database jobs, run against the SQL Server stand-in.
Public Class DatabaseTests

    <Fact>
    Public Sub DoQuery_SelectGivesADataSetUpdateItsRowCountAndAFailedSelectThrows()
        ' A July period under a July fiscal start belongs to the next fiscal year, hence 2027. It
        ' is compared as Long because whole numbers come back as bigint.
        Dim ds As DataSet = Database.doQuery("SELECT strPeriod, intFiscalYear FROM mstPeriod WHERE strPeriod = '202607'")
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal(2027L, ds.Tables(0).Rows(0)("intFiscalYear"))
        ' The UPDATE form is expected to return its affected-row count: 1 for the existing period
        ' and 0 for a period that matches no row.
        Assert.Equal(1, Database.doQuery("UPDATE mstPeriod SET strMonth = 'July' WHERE strPeriod = '202607'"))
        Assert.Equal(0, DbHelper.doQuery("UPDATE mstPeriod SET strMonth = 'July' WHERE strPeriod = '190001'"))
        Assert.Equal("July", CType(DbHelper.doQuery("SELECT strMonth FROM mstPeriod WHERE strPeriod = '202607'"), DataSet).Tables(0).Rows(0)(0))
        ' Failing statements must surface as SqlException from both helpers, unlike getRow and
        ' countRows in the next test.
        Assert.Throws(Of SqlException)(Function() Database.doQuery("SELECT * FROM noSuchTable"))
        Assert.Throws(Of SqlException)(Function() DbHelper.doQuery("SELECT * FROM noSuchTable"))
    End Sub

    <Fact>
    Public Sub GetRowAndCountRows_GiveNothingAndZeroOnABadStatement()
        Assert.Equal("TORTERIO", Database.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1")("strCompany"))
        Assert.Equal(12, Database.countRows("SELECT * FROM mstPeriod WHERE strPeriod LIKE '2025%'"))
        Assert.Equal(12, DbHelper.countRows("SELECT * FROM mstPeriod WHERE strPeriod LIKE '2025%'"))
        Assert.Equal("TORTERIO", ExtendedDatabase.getRow("SELECT strCompany FROM mstCompany WHERE CompanyID = 1")(0))
        ' On a failing statement or no match, getRow is expected to give Nothing and countRows 0.
        ' countRows also gives 0 for an UPDATE, and this UPDATE sets strFYEnd to '06', the value
        ' the other tests restore.
        Assert.Null(Database.getRow("SELECT * FROM noSuchTable"))
        Assert.Null(DbHelper.getRow("SELECT * FROM mstCompany WHERE CompanyID = -1"))
        Assert.Equal(0, Database.countRows("SELECT * FROM noSuchTable"))
        Assert.Equal(0, DbHelper.countRows("UPDATE mstCompany SET strFYEnd = '06' WHERE CompanyID = 1"))
    End Sub

    <Fact>
    Public Sub DoQueryXTab_PivotsRowsIntoColumns()
        ' Clearing the table first makes the pivot see only the three rows inserted here; the
        ' table is cleared again afterwards.
        Exec("DELETE FROM dwfOnconPromo")
        For Each r In {({"C1", "P1", "5"}), ({"C1", "P2", "7"}), ({"C2", "P1", "3"})}
            Exec("INSERT INTO dwfOnconPromo (strCustomerNo, strBrand, strPromotion, strPeriod) VALUES (@p0, @p1, @p2, '202612')", r(0), r(1), r(2))
        Next
        Dim rowHeading As New Collection From {"strCustomerNo"}
        Dim value As New Collection From {"MAX(strPromotion)", "strPromotion"}
        ' The assertions expect one column for each distinct strBrand value, P1 and P2, holding
        ' strPromotion, with one row for each strCustomerNo.
        For Each ds As DataSet In {Database.doQueryXTab("SELECT strCustomerNo, strBrand, strPromotion FROM dwfOnconPromo ORDER BY strCustomerNo", rowHeading, "strBrand", value),
                                   DbHelper.doQueryXTab("SELECT strCustomerNo, strBrand, strPromotion FROM dwfOnconPromo ORDER BY strCustomerNo", rowHeading, "strBrand", value)}
            Dim dt As DataTable = ds.Tables(0)
            Assert.Equal({"strCustomerNo", "P1", "P2"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal({"C1", "5", "7"}, dt.Rows(0).ItemArray.Select(Function(v) CStr(v)))
            ' C2 has no P2 row, and its cell is expected to read "0" rather than be empty.
            Assert.Equal({"C2", "3", "0"}, dt.Rows(1).ItemArray.Select(Function(v) CStr(v)))
        Next
        Exec("DELETE FROM dwfOnconPromo")
        ' Whole-number headings name their columns too.
        Dim sql As String = "SELECT intCalendarMonth, intCalendarYear, intFiscalYear FROM mstPeriod WHERE intCalendarMonth = 1 AND intCalendarYear < 2027 ORDER BY intCalendarMonth, intCalendarYear"
        Dim fiscal As New Collection From {"MAX(intFiscalYear)", "intFiscalYear"}
        For Each ds As DataSet In {Database.doQueryXTab(sql, New Collection From {"intCalendarMonth"}, "intCalendarYear", fiscal),
                                   DbHelper.doQueryXTab(sql, New Collection From {"intCalendarMonth"}, "intCalendarYear", fiscal)}
            Assert.Equal({"1", "2025", "2026"}, ds.Tables(0).Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Next
    End Sub

    <Fact>
    Public Sub WriteLog_StoresTheEntry()
        ' A fresh GUID in strProcess lets the test find its own entry among rows left by earlier
        ' runs.
        Dim marker As String = "WriteLog " & Guid.NewGuid().ToString()
        ' The apostrophe in the log text checks that the entry is stored unchanged.
        WriteLog("info", marker, "Test", "it's logged", 0, "stgJalroliaLog")
        Dim row As DataRow = Rows("SELECT strType, strAction, txtLog, blnEmail, dtLog FROM stgJalroliaLog WHERE strProcess = @p0", marker).Rows(0)
        Assert.Equal({"info", "Test", "it's logged", "0"}, {row(0), row(1), row(2), CStr(row(3))})
        ' Only the date part of dtLog is compared, so the check does not depend on the time the
        ' entry was written.
        Assert.StartsWith(Date.Now.ToString("yyyy-MM-dd"), CStr(row("dtLog")))
    End Sub

    <Fact>
    Public Sub LogDWD_RecordsTodaysCounts()
        ' With exactly one product left, intProducts must be 1; the customer count is read first
        ' and compared as text.
        Exec("DELETE FROM dwdProduct")
        Exec("INSERT INTO dwdProduct (strProdCode, strProductDesc) VALUES (@p0, @p1)", "LOGDWD", "Product")
        Dim customers As Long = Scalar("SELECT COUNT(*) FROM dwdCustomer")
        Dim before As Long = Scalar("SELECT COUNT(*) FROM dlyDataWarehouse")
        LogDWD()
        Assert.Equal(before + 1, Scalar("SELECT COUNT(*) FROM dlyDataWarehouse"))
        ' The newest row by dtStamp is the one LogDWD has just added, and its strDate is today's
        ' date in yyyyMMdd form.
        Dim row As DataRow = Rows("SELECT strDate, intCustomers, intProducts FROM dlyDataWarehouse ORDER BY dtStamp DESC").Rows(0)
        Assert.Equal({Date.Now.ToString("yyyyMMdd"), CStr(customers), "1"}, {row(0), CStr(row(1)), CStr(row(2))})
    End Sub

    <Fact>
    Public Sub CheckPeriods_AddsSixMonthsWhenTheCalendarRunsShort()
        ' Deleting every period after 202612 makes the calendar end there, and CheckPeriods is
        ' expected to append the next six months.
        Exec("DELETE FROM mstPeriod WHERE strPeriod > @p0", "202612")
        CheckPeriods()
        Dim dt As DataTable = Rows("SELECT strPeriod, intFiscalYear, intCalendarYear, intFiscalQuarter, intCalendarQuarter, intFiscalMonth, intCalendarMonth, strMonth FROM mstPeriod WHERE strPeriod > @p0 ORDER BY strPeriod", "202612")
        Assert.Equal(6, dt.Rows.Count)
        ' The first new period is calendar month 1 but fiscal month 7 and fiscal quarter 3, as in
        ' a July-start year. The sixth new period is fiscal month 12, fiscal quarter 4.
        Assert.Equal({"202701", "2027", "2027", "3", "1", "7", "1", "January"}, dt.Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal({"202706", "2027", "2027", "4", "2", "12", "6", "June"}, dt.Rows(5).ItemArray.Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Public Sub CheckPeriods_AddsNothingWhenFarAhead()
        ' A period far beyond any day the test runs on makes the calendar long enough, so
        ' CheckPeriods must add nothing; the row is removed again at the end.
        Exec("INSERT INTO mstPeriod (strPeriod, intFiscalYear, intCalendarYear, intFiscalQuarter, intCalendarQuarter, intFiscalMonth, intCalendarMonth, strMonth) VALUES (@p0, 2041, 2040, 3, 1, 7, 1, 'January')", "204001")
        Dim before As Long = Scalar("SELECT COUNT(*) FROM mstPeriod")
        CheckPeriods()
        Assert.Equal(before, Scalar("SELECT COUNT(*) FROM mstPeriod"))
        Exec("DELETE FROM mstPeriod WHERE strPeriod = @p0", "204001")
    End Sub

    <Fact>
    Public Sub LastCompletedFiscalYear_EndsAtTheFiscalEndMonth()
        CheckPeriods()
        ' A July-start fiscal year is numbered by the calendar year it ends in. A day in March of
        ' year Y is therefore in fiscal year Y, and the last completed one runs from July of Y-2
        ' to June of Y-1. Both ends are expected as the first day of their month.
        Dim fiscalYear As Integer = If(Date.Today.Month < 7, Date.Today.Year, Date.Today.Year + 1)
        Assert.Equal(New Date(fiscalYear - 2, 7, 1), SystemFunctions.getLastCompletedFiscalStart())
        Assert.Equal(New Date(fiscalYear - 1, 6, 1), SystemFunctions.getLastCompletedFiscalEnd())
    End Sub

    <Fact>
    Public Sub LastCompletedFiscalYear_StartingInJanuaryIsLastCalendarYear()
        Dim current As String = Date.Today.ToString("yyyyMM")
        Try
            ' Switching to a January-to-December fiscal year and deleting the periods from this
            ' month on lets CheckPeriods rebuild them with the new numbering. With that setting,
            ' the last completed fiscal year is last calendar year.
            Exec("UPDATE mstCompany SET strFYStart = '01', strFYEnd = '12'")
            Exec("DELETE FROM mstPeriod WHERE strPeriod >= @p0", current)
            CheckPeriods()
            Assert.Equal(New Date(Date.Today.Year - 1, 1, 1), SystemFunctions.getLastCompletedFiscalStart())
            Assert.Equal(New Date(Date.Today.Year - 1, 12, 1), SystemFunctions.getLastCompletedFiscalEnd())
        Finally
            ' Restores the July start and rebuilds the same periods, so later tests see the
            ' original numbering even if an assertion failed.
            Exec("UPDATE mstCompany SET strFYStart = '07', strFYEnd = '06'")
            Exec("DELETE FROM mstPeriod WHERE strPeriod >= @p0", current)
            CheckPeriods()
        End Try
    End Sub

    ' Run by .ci/run under faketime on a Monday and on a Tuesday.
    <Fact, Trait("Weekday", "yes")>
    Public Sub BackupMintPromos_CopiesThePromosOnMondaysOnly()
        Dim suffix As String = Date.Now.ToString("yyyyMMdd")
        ' The backup tables carry today's date, so any left by an earlier run on the same day are
        ' dropped first.
        Exec("DROP TABLE IF EXISTS xOffconPromo_" & suffix)
        Exec("DROP TABLE IF EXISTS xOnconPromo_" & suffix)
        Exec("DELETE FROM dwfOffconPromo")
        Exec("INSERT INTO dwfOffconPromo (strCustomerNo, strProdCode, strPromotion, strPeriod) VALUES (@p0, @p1, @p2, @p3)", "C1", "P1", "Promo", "202612")
        BackupMintPromos()
        ' getRow of COUNT(*) gives Nothing only when the table is missing, because a failing
        ' statement gives Nothing. On a Monday, both copies must therefore exist; on other days,
        ' the Offcon copy must not.
        If Date.Today.DayOfWeek = DayOfWeek.Monday Then
            Assert.Equal("Promo", Database.getRow("SELECT strPromotion FROM xOffconPromo_" & suffix)(0))
            Assert.Equal(0, Database.countRows("SELECT * FROM xOnconPromo_" & suffix))
            Assert.NotNull(Database.getRow("SELECT COUNT(*) FROM xOnconPromo_" & suffix))
        Else
            Assert.Null(Database.getRow("SELECT COUNT(*) FROM xOffconPromo_" & suffix))
        End If
    End Sub
End Class

Public Class AsyncQueryTests
    <Fact>
    Public Sub DoQueryAsync_HasChangedTheRowWhenItReturns()
        Exec("DELETE FROM dwdCustomer WHERE strCustomerNo = @p0", "ASYNC")
        Exec("INSERT INTO dwdCustomer (strCustomerNo, strCustomerName) VALUES (@p0, @p1)", "ASYNC", "Before")
        ' With False as the second argument, the update is expected to be finished when the call
        ' returns, so the value is checked at once.
        Database.doQueryAsync("UPDATE dwdCustomer SET strCustomerName = 'Database' WHERE strCustomerNo = 'ASYNC'", False)
        Assert.Equal("Database", Scalar("SELECT strCustomerName FROM dwdCustomer WHERE strCustomerNo = @p0", "ASYNC"))
        DbHelper.doQueryAsync("UPDATE dwdCustomer SET strCustomerName = 'DbHelper' WHERE strCustomerNo = 'ASYNC'", False)
        Assert.Equal("DbHelper", Scalar("SELECT strCustomerName FROM dwdCustomer WHERE strCustomerNo = @p0", "ASYNC"))
        ' By default they return at once, and the command still runs to its end.
        Database.doQueryAsync("UPDATE dwdCustomer SET strCustomerName = 'Later' WHERE strCustomerNo = 'ASYNC'")
        DbHelper.doQueryAsync("INSERT INTO dwdCustomer (strCustomerNo, strCustomerName) VALUES ('ASYNC2', 'Later')")
        ' Polls up to 100 times at 50 ms, about five seconds in all, until the renamed ASYNC row
        ' and the new ASYNC2 row both read Later.
        For i As Integer = 1 To 100
            If Database.countRows("SELECT * FROM dwdCustomer WHERE strCustomerName = 'Later'") = 2 Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal(2, Database.countRows("SELECT * FROM dwdCustomer WHERE strCustomerName = 'Later'"))
        Exec("DELETE FROM dwdCustomer WHERE strCustomerNo = @p0", "ASYNC2")
        Exec("DELETE FROM dwdCustomer WHERE strCustomerNo = @p0", "ASYNC")
    End Sub
End Class
