''' <summary>
''' Represents a month as a count of months (year * 12 + month - 1), with difference and addition helpers.
''' </summary>
Public Class Duodecimal
#Region "Fields"
    Public Year As Integer
    Public Month As Integer
    ''' <summary>
    ''' Months counted from year 0: Year 10, Month 3 gives 10*12 + 3 - 1 = 122.
    ''' </summary>
    Public DuoMonth As Double
    Public DuoDate As Date
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Current year and month; the day is dropped.
    ''' </summary>
    Public Sub New()
        Year = DateTime.Now.Year
        Month = DateTime.Now.Month
        DuoMonth = Year * 12 + Month - 1
        DuoDate = New DateTime(Year, Month, 1)
    End Sub
    ''' <summary>
    ''' Characters 0-3 are the year and 4-5 the month; shorter text or a month outside 1-12 throws.
    ''' </summary>
    Public Sub New(ByVal inputDate As String)
        Year = CInt(inputDate.Substring(0, 4))
        Month = CInt(inputDate.Substring(4, 2))
        DuoMonth = Year * 12 + Month - 1
        DuoDate = New DateTime(Year, Month, 1)
    End Sub
    Public Sub New(ByVal inputDate As Date)
        Year = inputDate.Year
        Month = inputDate.Month
        DuoMonth = Year * 12 + Month - 1
        DuoDate = New DateTime(Year, Month, 1)
    End Sub
#End Region

    Public Function getPeriod() As String
        ' Same layout the string constructor reads, provided the year has four digits.
        Return Year & Month.ToString("00")

    End Function

    ''' <summary>
    ''' Positive when the first month is later: Year 10 Month 3 against Year 9 Month 12 gives 122 -
    ''' 119 = 3. Unreadable text gives NaN instead of an exception.
    ''' </summary>
    Public Shared Function Diff(ByVal strDate1 As String, ByVal strDate2 As String) As Double
        Try
            Dim Duodecimal1 As Duodecimal = New Duodecimal(strDate1)
            Dim Duodecimal2 As Duodecimal = New Duodecimal(strDate2)
            Return Duodecimal1.DuoMonth - Duodecimal2.DuoMonth
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    Public Shared Function Diff(ByVal Date1 As DateTime, ByVal Date2 As DateTime) As Double
        Try
            Dim Duodecimal1 As Duodecimal = New Duodecimal(Date1)
            Dim Duodecimal2 As Duodecimal = New Duodecimal(Date2)
            Return Duodecimal1.DuoMonth - Duodecimal2.DuoMonth
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    ''' <summary>
    ''' Measured from this instance's DuoMonth, so the result shifts after Add.
    ''' </summary>
    Public Function Diff(ByVal strDate1 As String) As Double
        Try
            Dim Duodecimal2 As Duodecimal = New Duodecimal(strDate1)
            Return Me.DuoMonth - Duodecimal2.DuoMonth
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    Public Function Diff(ByVal Date1 As DateTime) As Double
        Try
            Dim Duodecimal2 As Duodecimal = New Duodecimal(Date1)
            Return Me.DuoMonth - Duodecimal2.DuoMonth
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    ''' <summary>
    ''' Shifts this instance and returns the new month number, not the count: 122 + 11 = 133 gives
    ''' Year 11, Month 2. If the year leaves DateTime's range, NaN comes back with Year, Month and
    ''' DuoMonth already changed and DuoDate not.
    ''' </summary>
    Public Function Add(ByVal Months As Integer) As Double
        Try
            Me.DuoMonth += Months
            Me.Year = Me.DuoMonth \ 12
            Me.Month = Me.DuoMonth Mod 12 + 1
            Me.DuoDate = New DateTime(Me.Year, Me.Month, 1)
            Return Me.Month
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    ''' <summary>
    ''' Works on a temporary instance and returns the first of the shifted month, or DateTime's
    ''' minimum value on any failure.
    ''' </summary>
    Public Shared Function Add(ByVal strDate1 As String, ByVal Months As Integer) As Date
        Try
            Dim DuoMonth As New Duodecimal(strDate1)
            DuoMonth.DuoMonth += Months
            DuoMonth.Year = DuoMonth.DuoMonth \ 12
            DuoMonth.Month = DuoMonth.DuoMonth Mod 12 + 1
            Return New DateTime(DuoMonth.Year, DuoMonth.Month, 1)
        Catch ex As Exception
            Return New DateTime
        End Try

    End Function
    ''' <summary>
    ''' Like the string form; the day of Date1 is dropped.
    ''' </summary>
    Public Shared Function Add(ByVal Date1 As DateTime, ByVal Months As Integer) As Date
        Try
            Dim DuoMonth As New Duodecimal(Date1)
            DuoMonth.DuoMonth += Months
            DuoMonth.Year = DuoMonth.DuoMonth \ 12
            DuoMonth.Month = DuoMonth.DuoMonth Mod 12 + 1
            Return New DateTime(DuoMonth.Year, DuoMonth.Month, 1)
        Catch ex As Exception
            Return New DateTime
        End Try

    End Function
End Class
