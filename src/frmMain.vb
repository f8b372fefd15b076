''' <summary>
''' When the Run button is clicked, this runs three CSV jobs and then one export, in a fixed order,
''' followed by the closing steps. Each CSV job gets its own Process, built from a display name, a
''' file name, the downloads folder from settings and a comma-separated field list. Each is given
''' its progress bar and then run through its own class. The export writes a SELECT over dwdCustomer
''' to a CSV file in the uploads folder.
''' </summary>
Public Class frmMain

    Private Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        Dim prc As Process

        prc = New Process("Offcon Survey", "OffconSurvey.csv", My.Settings.dirDownloads, "strCustomerNo,strProdCode,strDateSurveyed")
        prc.barProcess = barOffconSurvey
        Dim prcOffconSurvey As New OffconSurvey_Process(prc)
        prcOffconSurvey.Run()

        prc = New Process("Oncon Survey", "OnconSurvey.csv", My.Settings.dirDownloads, "strCustomerNo,strBrand,strDateSurveyed")
        prc.barProcess = barOnconSurvey
        Dim prcOnconSurvey As New OnconSurvey_Process(prc)
        prcOnconSurvey.Run()

        prc = New Process("Rep Calls", "RepCalls.csv", My.Settings.dirDownloads, "strDate,RepID")
        prc.barProcess = barRepCalls
        Dim prcRepCalls As New RepCalls_Process(prc)
        prcRepCalls.Run()

        Dim prcExport As New Export_Process("Customer Export", "Customers.csv", My.Settings.dirUploads, "SELECT strCustomerNo, strCustomerName FROM dwdCustomer ORDER BY strCustomerNo")
        prcExport.barProcess = barExport
        prcExport.Run()

        CheckPeriods()
        LogDWD()
        BackupMintPromos()
        EmailUnIinvoicedRequisitions()
        ' The staged log rows are copied into logJalrolia before the staging table is truncated;
        ' in the other order, the rows staged during this run would be lost.
        Database.doQuery("INSERT INTO logJalrolia (strStamp, dtLog, strType, strProcess, strAction, txtLog, blnEmail) SELECT strStamp, dtLog, strType, strProcess, strAction, txtLog, blnEmail FROM stgJalroliaLog")
        Database.doQuery("TRUNCATE TABLE stgJalroliaLog")
        EmailLog()
    End Sub

End Class
