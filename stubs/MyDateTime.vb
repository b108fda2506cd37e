' Stand-in for POSMySQL.GlobalFunctions.MyDateTime (an outside assembly the library names but the repository
' lacks): formats real dates as complete SQL literals.
Namespace POSMySQL.GlobalFunctions
    Public Class MyDateTime
        Public Function CurrentDateTime() As String
            Return "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function CurrentDate() As String
            Return FormatDate(DateTime.Today.Day, DateTime.Today.Month, DateTime.Today.Year)
        End Function

        ' The ODBC date literal { d 'yyyy-MM-dd' }, or "InvalidDate" when the parts make no date.
        Public Function FormatDate(ByVal day As Object, ByVal month As Object, ByVal year As Object) As String
            Dim d, m, y As Integer
            If Not (Integer.TryParse(Convert.ToString(day), d) AndAlso Integer.TryParse(Convert.ToString(month), m) AndAlso Integer.TryParse(Convert.ToString(year), y)) Then Return "InvalidDate"
            If y < 1 OrElse y > 9999 OrElse m < 1 OrElse m > 12 OrElse d < 1 OrElse d > DateTime.DaysInMonth(y, m) Then Return "InvalidDate"
            Return "{ d '" & New DateTime(y, m, d).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "' }"
        End Function
    End Class
End Namespace
