Imports System.Globalization
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs that need no server: the calendar, date and colour helpers, formatting, and the
' DataSet helpers of Database and DbHelper.
Public Class HelperTests
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub Duodecimal_CountsAndAddsMonthsAcrossAYearEnd()
        Dim d As New Duodecimal("202611")
        Assert.Equal(-2.0, d.Diff("202701"))
        Assert.Equal(1.0, d.Add(2))
        Assert.Equal("202701", d.getPeriod())
        Assert.Equal(New Date(2027, 1, 1), d.DuoDate)
        Assert.Equal(1.0, Duodecimal.Diff("202701", "202612"))
        Assert.Equal(New Date(2026, 12, 1), Duodecimal.Add("202701", -1))
    End Sub

    <Fact>
    Public Sub Duodecimal_BadStringGivesNaNOrEmptyDate()
        Assert.True(Double.IsNaN(Duodecimal.Diff("20xx01", "202601")))
        Assert.Equal(New Date, Duodecimal.Add("bad", 1))
    End Sub

    <Fact>
    Public Sub DisplayDate_ReadsEachLength()
        Assert.Equal("Dec 2026", SystemFunctions.DisplayDate("202612"))
        Assert.Equal("15 Dec 2026", SystemFunctions.DisplayDate("20261215"))
        Assert.Equal("15 Dec 2026 10:30", SystemFunctions.DisplayDate("202612151030"))
        Assert.Equal("15 Dec 2026 10:30", SystemFunctions.DisplayDate("20261215103059"))
        Assert.Equal("15/12/2026", SystemFunctions.DisplayDate("20261215", "dd/MM/yyyy"))
        Assert.Equal("15 Dec 2026 10:30:59", SystemFunctions.DisplayDate(New Date(2026, 12, 15, 10, 30, 59).Ticks.ToString()))
    End Sub

    <Fact>
    Public Sub DisplayDate_NotANumberIsNaAndAnImpossibleDateIsErr()
        Assert.Equal("n/a", SystemFunctions.DisplayDate("2026ab"))
        Assert.Equal("err", SystemFunctions.DisplayDate("20261345"))
        Assert.Null(SystemFunctions.DisplayDate("2026"))
    End Sub

    <Fact>
    Public Sub HexColours_HalveEachPairAndAdd200()
        Assert.Equal("#CDD2D7", SystemFunctions.getHexColour("102030"))
        Assert.Equal("#E6E4E2", SystemFunctions.getHexColourString("ab"))
    End Sub

    <Fact>
    Public Sub FormatPercentAndNumber()
        Assert.Equal("+5%", ProjectFunctions.FormatPercent(0.05))
        Assert.Equal("0%", ProjectFunctions.FormatPercent(0))
        Assert.Equal("0.0", ProjectFunctions.FormatPercent("abc", 2))
        Assert.Equal("1,234.5", ProjectFunctions.FormatNumber(1234.5, 1))
        Assert.Equal("0.0", ProjectFunctions.FormatNumber("abc"))
    End Sub

    <Fact>
    Public Sub GetTextStream_ReadsTheFile()
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, "line one" & vbLf & "line two")
        Using sr As StreamReader = ProjectFunctions.getTextStream(path)
            Assert.Equal("line one", sr.ReadLine())
            Assert.Equal("line two", sr.ReadLine())
        End Using
        File.Delete(path)
    End Sub

    Private Shared Function Sample() As DataSet
        Dim dt As New DataTable
        dt.Columns.Add("#", GetType(String))
        dt.Columns.Add("Key", GetType(String))
        dt.Columns.Add("A", GetType(Double))
        dt.Columns.Add("B", GetType(String))
        dt.Rows.Add("9", "K1", 1.0, "")
        dt.Rows.Add("9", "K2", DBNull.Value, "x")
        dt.Rows.Add("9", "K1", 0.0, "y")
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Return ds
    End Function

    <Fact>
    Public Sub MergeDataSets_OneRowPerKeyRenumberedWithTheLaterValueWinning()
        For Each key As Object In {"Key", 1}
            Dim merged As DataTable = Database.MergeDataSets(Sample(), key)
            Assert.Equal(2, merged.Rows.Count)
            Assert.Equal({"1", "K1", 0.0, "y"}, merged.Rows(0).ItemArray)
            Assert.Equal({"2", "K2", 0.0, "x"}, merged.Rows(1).ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub MergeDataSets_DbHelperSkipsALaterZero()
        For Each key As Object In {"Key", 1}
            Dim merged As DataTable = DbHelper.MergeDataSets(Sample(), key)
            Assert.Equal(2, merged.Rows.Count)
            Assert.Equal({"1", "K1", 1.0, "y"}, merged.Rows(0).ItemArray)
            Assert.Equal({"2", "K2", 0.0, "x"}, merged.Rows(1).ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub CleanString_DoublesQuotesAndTrims()
        Assert.Equal("say ''hi'' it''s", Database.CleanString(" say ""hi"" it's "))
        Assert.Equal("say ''hi'' it''s", DbHelper.CleanString(" say ""hi"" it's "))
        Assert.Equal("", Database.CleanString(Nothing))
        Assert.Equal("0", DbHelper.CleanString("0"))
    End Sub

    <Fact>
    Public Sub NullToDefault_KeepsZeroWhereValueOrDefaultReplacesIt()
        Assert.Equal("d", Database.NullToDefault(Nothing, "d"))
        Assert.Equal("d", Database.NullToDefault(DBNull.Value, "d"))
        Assert.Equal("d", Database.NullToDefault("", "d"))
        Assert.Equal("0", Database.NullToDefault("0", "d"))
        Assert.Equal("d", DbHelper.ValueOrDefault("0", "d"))
        Assert.Equal("d", DbHelper.ValueOrDefault(DBNull.Value, "d"))
        Assert.Equal("abc", DbHelper.ValueOrDefault("abc", "d"))
    End Sub

    <Fact>
    Public Sub CleanData_TurnsNullsIntoZero()
        Dim dt As DataTable = Sample().Tables(0)
        Dim copy As DataTable = Database.CleanData(dt)
        Assert.Equal(0.0, copy.Rows(1)("A"))
        Assert.Equal(1.0, copy.Rows(0)("A"))
        dt.Rows(1)("A") = DBNull.Value
        Assert.Equal(0.0, DbHelper.CleanData(dt.Rows(1))("A"))
    End Sub
End Class
