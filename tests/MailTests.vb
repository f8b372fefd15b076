Imports System.Text.RegularExpressions

' The mail jobs, through the SMTP stand-in.
Public Class MailTests

    <Fact>
    Public Sub EmailLog_MailsEachAddressAndFlagsTheRows()
        Exec("DELETE FROM logJalrolia")
        WriteLog("error", "Rep Calls", "File Import", "Bad <row>", 0, "logJalrolia")
        WriteLog("warning", "Offcon Survey", "File Import", "first", 0, "logJalrolia")
        WriteLog("warning", "Offcon Survey", "File Import", "second", 0, "logJalrolia")
        WriteLog("info", "Offcon Survey", "Process Start", "Started", 0, "logJalrolia")
        Dim mails As String() = NewMail(AddressOf EmailLog)
        Assert.Equal(2, mails.Length)
        Assert.Contains("X-Envelope-To: it@company.example" & vbCrLf, mails(0))
        Assert.Contains("X-Envelope-To: operations@company.example" & vbCrLf, mails(1))
        Assert.Matches("<tr bgcolor='FFC2B7'><td>[^<]+</td><td>Rep Calls</td><td>File Import</td><td>error</td><td>Bad &lt;row&gt;</td></tr>", mails(0))
        Assert.Matches("<tr bgcolor='FFDBB7'><td>[^<]+</td><td>Offcon Survey</td><td>File Import</td><td>warning</td><td>2</td></tr>", mails(0))
        Assert.Matches("<tr bgcolor='#DCE2E8'><td>[^<]+</td><td>Offcon Survey</td><td>Process Start</td><td>info</td><td>Started</td></tr>", mails(0))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM logJalrolia WHERE blnEmail = 0"))
        mails = NewMail(AddressOf EmailLog)
        Assert.Equal(2, mails.Length)
        Assert.Contains("- No Log items found -", mails(1))
    End Sub

    ' Run by .ci/run under faketime on a Monday and on a Tuesday.
    <Fact, Trait("Weekday", "yes")>
    Public Sub EmailUnIinvoicedRequisitions_MailsOldApprovedUninvoicedOnesOnMondays()
        For Each t In {"fsrRequisition", "fsrItem", "fsrRequestType", "mstUser"}
            Exec("DELETE FROM " & t)
        Next
        Exec("INSERT INTO mstUser (UserID, strUserName, strEmail) VALUES (1, @p0, @p1), (2, @p2, @p3)", "Ann Rep", "ann@company.example", "Max Manager", "max@company.example")
        Exec("INSERT INTO fsrRequestType (RequestTypeID, strRequestType, blnActive) VALUES (1, @p0, 1)", "Samples")
        For Each r In {({"1", "PS-OLD", "20", ""}), ({"2", "PS-NEW", "3", ""}), ({"3", "PS-INV", "20", "INV9"})}
            Exec("INSERT INTO fsrRequisition (RequisitionID, strPinkSlipNumber, refUserID, refRequestTypeID, dtDate, strStatus, strInvoiceNumber, refManagerID, txtRequestDetail) VALUES (@p0, @p1, 1, 1, @p2, 'Approved', @p3, 2, 'Detail')",
                 CInt(r(0)), r(1), Date.Now.AddDays(-CInt(r(2))).ToString("yyyy-MM-dd HH:mm:ss"), r(3))
        Next
        Exec("INSERT INTO fsrItem (refRequisitionID, strItem, dblTotal) VALUES (1, @p0, 12.5)", "Bottle")
        ' The cutoff date reaches the server whole under a day-first culture too.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim mails As String()
        Try
            mails = NewMail(AddressOf EmailUnIinvoicedRequisitions)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        If Date.Today.DayOfWeek <> DayOfWeek.Monday Then
            Assert.Empty(mails)
            Return
        End If
        Assert.Single(mails)
        Assert.Contains("X-Envelope-To: accounts@customer.example, manager1@company.example, manager2@company.example" & vbCrLf, mails(0))
        Assert.Matches("<tr><td>PS-OLD</td><td>Ann Rep</td><td>" & Date.Now.AddDays(-20).ToString("yyyy-MM-dd") & "  </td>.*<td> max@company.example </td>", mails(0))
        Assert.DoesNotContain("PS-NEW", mails(0))
        Assert.DoesNotContain("PS-INV", mails(0))
    End Sub
End Class
