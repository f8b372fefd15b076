' Shared helpers for a batch job: number formatting wrappers, a log writer, and routines that mail
' reports and maintain database tables. Log rows carry a blnEmail flag. EmailLog reads rows of
' logJalrolia still at 0, renders them as one HTML table, mails it to each configured recipient
' and then sets the flag to 1, or to -1 when a step fails. EmailUnIinvoicedRequisitions and
' BackupMintPromos do their work only on Mondays, CheckPeriods adds up to six future months to
' mstPeriod, and LogDWD records daily table counts. All database access goes through
' Database.doQuery and Database.getRow with SQL text built in each method.
Imports System.IO
Public Class ProjectFunctions

    ''' <summary>
    ''' Adds "+" in front of strictly positive values; zero and negatives go straight to
    ''' Strings.FormatPercent, which supplies its own sign or parentheses. With 0.125 and
    ''' intDecimals 1 the result reads "+12.5%". A value CDbl cannot convert, such as non-numeric
    ''' text, falls to the Catch.
    ''' </summary>
    Public Shared Function FormatPercent(ByVal MyValue As Object, Optional ByVal intDecimals As Integer = 0, Optional ByVal IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByVal UseParensForNeg As TriState = TriState.UseDefault, Optional ByVal GroupDigits As TriState = TriState.UseDefault) As String
        Try
            If CDbl(MyValue) > 0 Then
                Return "+" & Strings.FormatPercent(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits)
            Else
                Return Strings.FormatPercent(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits)
            End If
        Catch ex As Exception

            ' The fallback is this literal whatever intDecimals is, and it has no percent sign.
            Return "0.0"
        End Try
    End Function

    ''' <summary>
    ''' Wraps Strings.FormatNumber and turns Chr(160), the non-breaking space that some cultures use
    ''' to group digits, into a comma. For example, "12 345" with a non-breaking space becomes
    ''' "12,345". Any conversion failure returns the same "0.0" literal as FormatPercent.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal MyValue As Object, Optional ByVal intDecimals As Integer = 0, Optional ByVal IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByVal UseParensForNeg As TriState = TriState.UseDefault, Optional ByVal GroupDigits As TriState = TriState.UseDefault) As String
        Try

            Return (Strings.FormatNumber(MyValue, intDecimals, IncludeLeadingDigit, UseParensForNeg, GroupDigits).ToString).Replace(Chr(160), ",")
        Catch ex As Exception

            Return "0.0"
        End Try

    End Function

    ''' <summary>
    ''' The default table is stgJalroliaLog. EmailLog reads logJalrolia, into which frmMain's Run
    ''' moves the staging entries just before it mails the log.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal LogType As String, ByVal ProcessName As String, ByVal ProcessEvent As String, ByVal Log As String, Optional ByVal blnEmailed As Integer = 0, Optional ByVal tblLog As String = "stgJalroliaLog")
        Dim strSql As String
        ' strStamp holds the tick count, so later calls give larger values, and EmailLog sorts on
        ' it. dtLog uses the "u" pattern, which ends in Z, and EmailLog strips that letter for
        ' display. Only Log goes through Database.CleanString. blnEmailed 0 marks a row as still
        ' to be mailed.
        strSql = "INSERT INTO " & tblLog & " (strStamp, dtLog, strType, strProcess, strAction, txtLog, blnEmail) VALUES ('" & Date.Now.Ticks.ToString & "', '" & Date.Now.ToString("u") & "', '" & LogType & "', '" & ProcessName & "', '" & ProcessEvent & "', '" & Database.CleanString(Log) & "', " & blnEmailed & ")"
        Database.doQuery(strSql)
    End Sub
    ''' <summary>
    ''' Convert.ToString turns DBNull and Nothing into an empty string before encoding, so null
    ''' columns render as empty cells and not as errors.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        Return System.Net.WebUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' The caller owns the returned reader and must close it. File.OpenText throws if the path does
    ''' not exist.
    ''' </summary>
    Public Shared Function getTextStream(ByVal strPathFilename As String) As StreamReader
        Return File.OpenText(strPathFilename)
    End Function

    Public Shared Sub EmailLog()

        Dim EmailTo As String
        Dim FromEmailID As String = ""
        Dim SMTPClient As New System.Net.Mail.SmtpClient(My.Settings.SMTPServer, 587)
        SMTPClient.EnableSsl = True
        SMTPClient.UseDefaultCredentials = False
        SMTPClient.Credentials = New System.Net.NetworkCredential("smtp@company.example", "YOUR_SMTP_PASSWORD")
        Dim MailMsg As System.Net.Mail.MailMessage

        FromEmailID = "Jalrolia Daily 2 <smtp@company.example>"

        Dim dsLog As DataSet
        Dim smallerStamp As String = ""
        Dim drError As DataRow
        Dim hexColour As String
        Dim strHTML As String

        ' The first branch keeps every unmailed row except warnings and debug, but keeps
        ' ArchiveFile rows whatever their type. The second branch folds the other unmailed
        ' warnings into one row per type, process and action, with the latest dtLog and strStamp
        ' and the row count as txtLog. Five such warnings therefore show as one row reading "5".
        ' Debug rows other than ArchiveFile are left out of the mail.
        dsLog = Database.doQuery("SELECT logJalrolia.dtLog, logJalrolia.strType, logJalrolia.strProcess, logJalrolia.strAction, logJalrolia.txtLog, logJalrolia.strStamp " &
                                        "FROM logJalrolia WHERE (logJalrolia.strType Not In ('warning','debug') OR strAction = 'ArchiveFile') AND blnEmail = 0 " &
                                        "UNION ALL " &
                                        "SELECT Max(logJalrolia.dtLog) AS dtLog, logJalrolia.strType, logJalrolia.strProcess, logJalrolia.strAction, " &
                                        "CAST(COUNT(ID) AS varchar) AS txtLog, Max(logJalrolia.strStamp) AS strStamp " &
                                        "FROM logJalrolia " &
                                        "WHERE (logJalrolia.strType In ('warning') AND strAction <> 'ArchiveFile') AND blnEmail = 0 " &
                                        "GROUP BY logJalrolia.strType, logJalrolia.strProcess, logJalrolia.strAction " &
                                        "ORDER BY strStamp")


        ' The header columns follow the cell order used for each row below: time, process, action,
        ' type, log.
        strHTML = "<BODY><style>body{ font-family: Arial; color: #333333; font-size: 11px;}</style><div style='border: 1px solid black; width: 100%;'><table width='100%' cellpadding='2' cellspacing='1' border='0' style='border: 1px solid maroon;'><tr bgcolor='#E0E0E0'><th nowrap><b>Date Time</b></th><th nowrap><b>Process</b></th><th nowrap><b>Action</b></th><th><b>Type</b></th><th><b>Log</b></th></tr>"
        Try
            If dsLog.Tables(0).Rows.Count > 0 Then
                For Each drError In dsLog.Tables(0).Rows
                    ' The row colour depends on the log type. Info rows get a colour computed from
                    ' strProcess and fall back to the header's E0E0E0 if that call throws.
                    Select Case drError.Item("strType")
                        Case "error"
                            hexColour = "FFC2B7"
                        Case "warning"
                            hexColour = "FFDBB7"
                        Case "debug"
                            hexColour = "B7FFBC"
                        Case "info"
                            Try
                                hexColour = SystemFunctions.getHexColourString(drError.Item("strProcess"))
                            Catch ex As Exception
                                hexColour = "E0E0E0"
                            End Try

                        Case Else
                            hexColour = "E0E0E0"
                    End Select

                    strHTML &= "<tr bgcolor='" & hexColour & "'><td>" & HtmlText(drError.Item("dtLog").ToString.Replace("Z", "")) & "</td><td>" & HtmlText(drError.Item("strProcess")) & "</td><td>" & HtmlText(drError.Item("strAction")) & "</td><td>" & HtmlText(drError.Item("strType")) & "</td><td>" & HtmlText(drError.Item("txtLog")) & "</td></tr>"
                    ' Rows are sorted by strStamp, so after the loop this holds the dtLog of the
                    ' last row rendered. The OutOfMemory path uses it as its cut-off.
                    smallerStamp = drError.Item("dtLog").ToString
                Next
            Else
                strHTML &= "<tr ><td colspan='100%'>- No Log items found -</td></tr>"
            End If
            strHTML &= "</table></div></BODY>"
            ' Rows are flagged 1 before any message is sent. A later send failure therefore
            ' reaches the general Catch, which only touches rows still at 0.
            Database.doQuery("UPDATE logJalrolia SET blnEmail = 1 WHERE blnEmail = 0")

            ' EmailTorterio is a semicolon-separated list. Empty pieces, such as the one after a
            ' trailing ";", are skipped, and each recipient gets a separate message with the same
            ' body.
            For Each EmailTo In My.Settings.EmailTorterio.Split(";")
                If EmailTo.Length > 0 Then


                    MailMsg = New System.Net.Mail.MailMessage(FromEmailID, EmailTo, "Jalrolia Daily 2 Log [" & Date.Now.ToString("u") & "]", strHTML)
                    MailMsg.IsBodyHtml = True
                    SMTPClient.Send(MailMsg)
                    MailMsg.Dispose()

                    ' The confirmation is written straight into logJalrolia with flag 1, so it
                    ' never appears in a later mail.
                    WriteLog("debug", "Jalrolia Daily 2", "Email Log", "Email Sent: " & EmailTo, 1, "logJalrolia")
                End If
            Next
        Catch ex As OutOfMemoryException
            ' If building the body runs out of memory, the HTML gathered so far is still mailed,
            ' without its closing tags. This warning is stored already flagged.
            WriteLog("warning", "Jalrolia Daily 2", "Email Log", "EmailLog() OutOfMemoryException", 1, "logJalrolia")

            ' Dropping the dataset reference lets its rows be reclaimed before the sends.
            dsLog = Nothing

            For Each EmailTo In My.Settings.EmailTorterio.Split(";")
                If EmailTo.Length > 0 Then


                    MailMsg = New System.Net.Mail.MailMessage(FromEmailID, EmailTo, "Jalrolia Daily 2 Log [" & Date.Now.ToString("u") & "]", strHTML)
                    MailMsg.IsBodyHtml = True
                    SMTPClient.Send(MailMsg)
                    MailMsg.Dispose()

                    WriteLog("debug", "Jalrolia Daily 2", "Email Log", "Email Sent: " & EmailTo, 1, "logJalrolia")

                End If
            Next
            ' Only rows up to the last rendered timestamp are marked. Later rows stay at 0 and are
            ' picked up by the next run.
            Database.doQuery("UPDATE logJalrolia SET blnEmail = 1 WHERE blnEmail = 0 AND dtLog <= '" & smallerStamp & "'")

        Catch ex As Exception
            ' Every row still unmailed gets -1, which the blnEmail = 0 filter excludes from all
            ' later runs. The error itself is logged with 0, so the next mail reports it.
            Database.doQuery("UPDATE logJalrolia SET blnEmail = -1 WHERE blnEmail = 0")
            WriteLog("error", "Jalrolia Daily 2", "Email Log", ex.Message & " :: " & ex.StackTrace, 0, "logJalrolia")
        Finally
            ' The client is disposed on every exit path of the Try, including both Catch branches.
            SMTPClient.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Runs only on Mondays. It lists approved requisitions of active request types that have no
    ''' invoice number and are dated before the cut-off, together with each one's manager addresses.
    ''' </summary>
    Public Shared Sub EmailUnIinvoicedRequisitions()

        Dim MailMsg As System.Net.Mail.MailMessage
        Dim FromEmailID As String = ""
        Dim SMTPClient As New System.Net.Mail.SmtpClient(My.Settings.SMTPServer, 587)
        SMTPClient.EnableSsl = True
        SMTPClient.UseDefaultCredentials = False
        SMTPClient.Credentials = New System.Net.NetworkCredential("smtp@company.example", "YOUR_SMTP_PASSWORD")
        FromEmailID = "FreeStock Requisition <smtp@company.example>"

        Dim dsRequisitions As DataSet
        Dim drRequisition As Object

        Dim strHTML As String = ""
        Dim strEmails As String = ""
        Dim DaysCheck As Date
        ' The cut-off is 14 days back at the current time of day. A run on Monday the 15th at
        ' 08:00 compares against the 1st at 08:00.
        DaysCheck = Date.Now.AddDays(-14)

        If Date.Now.DayOfWeek = DayOfWeek.Monday Then
            ' DaysCheck is passed to Database.doQuery along with the query text, which refers to
            ' it as @p0. The results are newest first.
            dsRequisitions = Database.doQuery("SELECT fsrRequisition.RequisitionID, strPinkSlipNumber, mstUser.strUserName, fsrRequestType.strRequestType, LEFT(CONVERT(varchar(24),fsrRequisition.dtDate,120), 10)  AS dtDate, fsrRequisition.strRegion," & _
"fsrRequisition.strExpense,ISNULL(tBillTo.strCustomerName, '') AS strBillToAccount,  ISNULL(tShipTo.strCustomerName, '') AS strShipToAccount, fsrRequisition.strContactPerson ,fsrRequisition.txtRequestDetail, fsrRequisition.strContactNumber, " & _
"fsrRequisition.blnDelivery, fsrRequisition.strStatus, fsrRequisition.strInvoiceNumber, fsrRequisition.dtLastEdit, fsrRequisition.strAuthorizedBy, Item.TotalValue FROM fsrRequisition INNER JOIN " & _
"mstUser ON fsrRequisition.refUserID = mstUser.UserID INNER JOIN fsrRequestType ON fsrRequisition.refRequestTypeID = fsrRequestType.RequestTypeID LEFT OUTER JOIN " & _
"(SELECT refRequisitionID, SUM(dblTotal) AS TotalValue FROM fsrItem GROUP BY refRequisitionID) AS Item ON fsrRequisition.RequisitionID = Item.refRequisitionID LEFT OUTER JOIN " & _
"dwdCustomer AS tShipTo ON fsrRequisition.strShipToAccount = tShipTo.strCustomerNo LEFT OUTER JOIN " & _
"dwdCustomer AS tBillTo ON fsrRequisition.strBillToAccount = tBillTo.strCustomerNo" & _
" WHERE (fsrRequestType.blnActive = 1) AND strStatus = 'Approved' AND (strInvoiceNumber IS NULL OR strInvoiceNumber = '') AND dtDate < @p0 ORDER BY fsrRequisition.dtDate DESC, mstUser.strUserName, fsrRequestType.strRequestType, fsrRequisition.strStatus, fsrRequisition.strBillToAccount, fsrRequisition.strShipToAccount", DaysCheck)

            ' The test counts tables, not rows. A query that matches nothing still sends a mail
            ' holding only the header row.
            If dsRequisitions.Tables.Count > 0 Then
                strHTML &= "<BODY><style>body{ font-family: Arial; color: #333333; font-size: 11px;}</style><div style='border: 1px solid black; width: 100%;'><table width='100%' cellpadding='2' cellspacing='1' border='0' style='border: 1px solid maroon;'><tr bgcolor='#E0E0E0'><th nowrap><b>Pink Slip Number</b></th><th>Requested By</th><th>Date</th><th>Bill-To Account</th><th>Ship-To Account</th><th>Request Type</th><th>" &
                    " Detail of Request</th><th>" &
                    " Contact </th><th>" &
                    "Manager Email Address</th><th>" &
                    "Alternative Manager Email Address</th><th>" &
                    " Executive Manager Email Address</th></tr>"
                For Each drRequisition In dsRequisitions.Tables(0).Rows
                    ' One extra lookup runs per requisition. The ISNULL defaults make a missing
                    ' manager, alternate or executive show as an empty cell.
                    Dim drManager As DataRow = Database.getRow("SELECT fsrRequisition.RequisitionID, ISNULL(fsrRequisition.refManagerID, '0') AS refManagerID, ISNULL(fsrRequisition.refAlternateManagerID, '0') AS refAlternateManagerID, ISNULL(mstUser.strEmail, '') AS ManagerEmail, ISNULL(mstUser.refManagerExecutiveID, '0') AS refManagerExecutiveID, ISNULL(mstUser_2.strEmail, '') " & _
                    " AS ExecutiveManagerEmail, ISNULL(mstUser_1.strEmail, '') AS AltManagerEmail FROM fsrRequisition LEFT OUTER JOIN" & _
                         " mstUser AS mstUser_2 ON fsrRequisition.refExecutiveManagerID = mstUser_2.UserID LEFT OUTER JOIN" & _
                         " mstUser AS mstUser_1 ON fsrRequisition.refAlternateManagerID = mstUser_1.UserID LEFT OUTER JOIN" & _
                         " mstUser ON fsrRequisition.refManagerID = mstUser.UserID WHERE(fsrRequisition.RequisitionID = " & drRequisition("RequisitionID") & ")", False)

                    'gets  req. emails managers and alternative managers
                    strHTML &= "<tr><td>" & HtmlText(drRequisition("strPinkSlipNumber")) & "</td><td>" & HtmlText(drRequisition("strUserName")) & "</td><td>" & HtmlText(drRequisition("dtDate")) & "  </td><td> " & HtmlText(drRequisition("strBillToAccount")) & " </td><td>  " & HtmlText(drRequisition("strShipToAccount")) & " </td><td> " & HtmlText(drRequisition("strRequestType")) & " </td><td>" & HtmlText(drRequisition("txtRequestDetail")) & "  </td><td>" & HtmlText(drRequisition("strContactPerson")) & " - " & HtmlText(drRequisition("strContactNumber")) & " </td><td> " & HtmlText(drManager("ManagerEmail")) & " </td><td> " & HtmlText(drManager("AltManagerEmail")) & " </td><td> " & HtmlText(drManager("ExecutiveManagerEmail")) & " </td></tr>"

                Next

                strHTML &= "</table></div></BODY>"

                strEmails = "accounts@customer.example"
                If strEmails.Length > 0 Then

                    ' One message goes to the fixed recipient with two fixed CC addresses and a
                    ' subject that carries no date.
                    MailMsg = New System.Net.Mail.MailMessage(FromEmailID, strEmails, "Un-Invoiced Requisitions ", strHTML)
                    MailMsg.IsBodyHtml = True
                    Dim ccFirst As New Net.Mail.MailAddress("manager1@company.example") 'cc
                    MailMsg.CC.Add(ccFirst)

                    Dim ccSecond As New Net.Mail.MailAddress("manager2@company.example") 'cc
                    MailMsg.CC.Add(ccSecond)

                    SMTPClient.Send(MailMsg)
                    MailMsg.Dispose()
                End If
            End If
        End If
        SMTPClient.Dispose()


    End Sub
    Public Shared Sub CheckPeriods()
        ' strPeriod is ordered as text. For yyyyMM values, text order matches time order, so this
        ' is the latest month stored.
        Dim drPeriod As DataRow = Database.getRow("SELECT TOP 1 * FROM mstPeriod ORDER BY strPeriod DESC", False)
        Dim strSql As String
        Dim dbPeriod As New Duodecimal(drPeriod.Item("strPeriod").ToString)
        Dim checkPeriod As Duodecimal
        ' The gap between the stored last period and the current month, as measured by
        ' Duodecimal.Diff, decides whether more months are added.
        Dim intDiff As Double = dbPeriod.Diff(Date.Now.ToString("yyyyMM"))

        ' The company row supplies strFYStart, the month number that starts the fiscal year.
        Dim drCompany As DataRow = Database.getRow("SELECT * FROM mstCompany WHERE strCompany = 'TORTERIO'", False)


        Dim intFiscalYear, intFiscalMonth, intFiscalQuarter As Integer
        If intDiff < 30 Then
            ' Each month is inserted in its own Try. A failed insert is logged, and the next pass
            ' still moves dbPeriod on to the following month.
            For v As Integer = 1 To 6
                Try
                    dbPeriod.Add(1)
                    ' checkPeriod is a separate instance built from the same period, so shifting
                    ' it for the fiscal month leaves dbPeriod in place.
                    checkPeriod = New Duodecimal(dbPeriod.getPeriod)
                    ' Months before the fiscal start month belong to the fiscal year equal to the
                    ' calendar year, and later months to the next one. With a start month of 7,
                    ' March 2024 is in fiscal 2024 and August 2024 in fiscal 2025. A fiscal year
                    ' that starts in January is the calendar year.
                    If dbPeriod.Month < CInt(drCompany.Item("strFYStart")) OrElse CInt(drCompany.Item("strFYStart")) = 1 Then
                        intFiscalYear = dbPeriod.Year
                    Else
                        intFiscalYear = dbPeriod.Year + 1
                    End If
                    ' The shift moves the period back by strFYStart - 1 months, which maps the
                    ' fiscal start month onto month 1. With a start of 7, August moves to
                    ' February, and the value Add returns is stored as the fiscal month.
                    intFiscalMonth = checkPeriod.Add(-1 * CInt(drCompany.Item("strFYStart")) + 1)

                    ' Months 1–3 map to quarter 1, months 4–6 to quarter 2, and so on. Fiscal
                    ' month 7 gives 6 \ 3 + 1 = 3.
                    intFiscalQuarter = (intFiscalMonth - 1) \ 3 + 1


                    ' The calendar quarter uses the same formula on the calendar month. The "MMMM"
                    ' month name follows the current culture.
                    strSql = vbCr & "INSERT INTO mstPeriod(strPeriod, intFiscalYear, intCalendarYear, intFiscalQuarter, intCalendarQuarter, intFiscalMonth, intCalendarMonth, strMonth) " & _
                        " VALUES('" & dbPeriod.getPeriod & "'," & intFiscalYear & "," & dbPeriod.Year & "," & intFiscalQuarter & "," & (dbPeriod.Month - 1) \ 3 + 1 & "," & intFiscalMonth & "," & dbPeriod.Month & ",'" & dbPeriod.DuoDate.ToString("MMMM") & "');"
                    Database.doQuery(strSql)
                Catch ex As Exception
                    WriteLog("error", "Jalrolia Daily 2", "Check mstPeriod", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
                Finally

                End Try
            Next

        End If

    End Sub
    Public Shared Sub LogDWD()
        Try
            ' Adds one row per call with a tick stamp, the yyyyMMdd date and the counts of
            ' dwdCustomer and dwdProduct. COUNT on a column skips nulls. Two runs on the same day
            ' give two rows that differ only in dtStamp.
            Database.doQuery("INSERT INTO dlyDataWarehouse(dtStamp, strDate, intCustomers, intProducts) SELECT '" & Date.Now.Ticks & "' AS dt,'" & Date.Now.ToString("yyyyMMdd") & "' AS strDate,(SELECT COUNT(strCustomerNo) FROM dwdCustomer) as C,(SELECT COUNT(strProdCode) FROM dwdProduct) as P")
        Catch ex As Exception
            WriteLog("error", "Jalrolia Daily 2", "Log DWD", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
        End Try
    End Sub

    ''' <summary>
    ''' Runs only on Mondays. SELECT INTO creates a new table named with today's date, so a second
    ''' run on the same Monday fails on the existing table and logs an error instead of overwriting.
    ''' </summary>
    Public Shared Sub BackupMintPromos()


        If Date.Today.DayOfWeek = System.DayOfWeek.Monday Then
            Try
                Database.doQuery("SELECT * INTO xOffconPromo_" & Date.Now.ToString("yyyyMMdd") & " FROM dwfOffconPromo")
                WriteLog("info", "Jalrolia Daily 2", "Backup OffconPromo", "Backup Complete", 0, "stgJalroliaLog")
            Catch ex As Exception
                WriteLog("error", "Jalrolia Daily 2", "Backup OffconPromo", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
            End Try


            ' Each promo table has its own Try, so a failure backing up one still lets the other
            ' be copied.
            Try
                Database.doQuery("SELECT * INTO xOnconPromo_" & Date.Now.ToString("yyyyMMdd") & " FROM dwfOnconPromo")
                WriteLog("info", "Jalrolia Daily 2", "Backup OnconPromo", "Backup Complete", 0, "stgJalroliaLog")
            Catch ex As Exception
                WriteLog("error", "Jalrolia Daily 2", "Backup OnconPromo", ex.Message & " :: " & ex.StackTrace, 0, "stgJalroliaLog")
            End Try
        End If


    End Sub
End Class
