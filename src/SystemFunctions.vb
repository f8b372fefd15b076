Imports System.Data.SqlClient
Public Class SystemFunctions
    Shared Function DisplayDate(strDT As String, Optional format As String = "") As String
        Try
            Dim dt As DateTime
            ' Length chooses the layout. Any length not listed falls out of the Select, and the
            ' function returns Nothing.
            Select Case strDT.Length
                Case 6
                    ' yyyyMM
                    dt = New DateTime(strDT.Substring(0, 4), strDT.Substring(4, 2), 1)
                    If format = "" Then
                        Return dt.ToString("MMM yyyy")
                    Else
                        Return dt.ToString(format)
                    End If
                Case 8
                    ' yyyyMMdd
                    dt = New DateTime(strDT.Substring(0, 4), strDT.Substring(4, 2), strDT.Substring(6, 2))
                    If format = "" Then
                        Return dt.ToString("d MMM yyyy")
                    Else
                        Return dt.ToString(format)
                    End If
                Case 12
                    ' yyyyMMddHHmm
                    dt = New DateTime(strDT.Substring(0, 4), strDT.Substring(4, 2), strDT.Substring(6, 2), strDT.Substring(8, 2), strDT.Substring(10, 2), 0)
                    If format = "" Then
                        Return dt.ToString("d MMM yyyy HH:mm")
                    Else
                        Return dt.ToString(format)
                    End If
                Case 14
                    ' yyyyMMddHHmmss
                    dt = New DateTime(strDT.Substring(0, 4), strDT.Substring(4, 2), strDT.Substring(6, 2), strDT.Substring(8, 2), strDT.Substring(10, 2), strDT.Substring(12, 2))
                    If format = "" Then
                        ' The default format drops seconds, the same as the 12-character case.
                        Return dt.ToString("d MMM yyyy HH:mm")
                    Else
                        Return dt.ToString(format)
                    End If
                Case 18
                    ' long ticks
                    dt = New DateTime(strDT)
                    If format = "" Then
                        Return dt.ToString("d MMM yyyy HH:mm:ss")
                    Else
                        Return dt.ToString(format)
                    End If
            End Select
        Catch ex As InvalidCastException
            ' A non-numeric substring fails conversion and gives "n/a". An out-of-range part, such
            ' as month 13, gives "err" instead.
            Return "n/a"
        Catch ex As Exception
            Return "err"
        End Try

    End Function
    Shared Function getLastCompletedFiscalStart() As DateTime
        ' Fiscal settings come from company 1. The fiscal year comes from the mstPeriod row for
        ' the current month.
        Dim rowCompany As Object = Database.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)
        Dim rowPeriod As Object = Database.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & DateTime.Today.ToString("yyyyMM") & "'", False)
        ' The comparison is against the string "01". With a January start, the last completed year
        ' begins in January of intFiscalYear - 1.
        If rowCompany("strFYStart") = "01" Then
            Return New DateTime(rowPeriod("intFiscalYear") - 1, 1, 1)
        Else
            ' For another start month M, the result is month M of intFiscalYear - 2, so the fiscal
            ' year is numbered by the calendar year it ends in.
            Return New DateTime(rowPeriod("intFiscalYear") - 2, rowCompany("strFYStart"), 1)
        End If

    End Function
    Shared Function getLastCompletedFiscalEnd() As DateTime
        Dim rowCompany As Object = Database.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)
        Dim rowPeriod As Object = Database.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & DateTime.Today.ToString("yyyyMM") & "'", False)
        If rowCompany("strFYStart") = "01" Then
            ' Returns the first day of the end month, not its last day.
            Return New DateTime(rowPeriod("intFiscalYear") - 1, 12, 1)
        Else
            Return New DateTime(rowPeriod("intFiscalYear") - 1, rowCompany("strFYEnd"), 1)
        End If

    End Function

    Shared Function getHexColour(strTime As String) As String
        ' Reads three two-digit numbers and halves each, rounding to Integer. Adding 200 keeps
        ' every channel between 200 and 250, giving light colours. For example, "123456" gives
        ' 206, 217 and 228, which is "#CED9E4".
        Dim colourR As Integer = strTime.Substring(0, 2) / 2
        Dim colourG As Integer = strTime.Substring(2, 2) / 2
        Dim colourB As Integer = strTime.Substring(4, 2) / 2
        Return "#" & Hex(colourR + 200) & Hex(colourG + 200) & Hex(colourB + 200)
    End Function
    Shared Function getHexColourString(strSting As String) As String
        Dim dblPoint As Double = 1
        Dim arrChars() As Char = strSting.ToCharArray()
        For Each c As Char In arrChars
            ' Starts from 1 and adds each character code, so "ab" sums to 196.
            dblPoint = dblPoint + Asc(c)
        Next
        ' 196 × π × 100000 is about 61575216.0. Its first six characters, "615752", become
        ' "#E6E4E2" through getHexColour.
        dblPoint = dblPoint * Math.PI * 100000
        Return getHexColour(dblPoint.ToString)
    End Function
End Class
