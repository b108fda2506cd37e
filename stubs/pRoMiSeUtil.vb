' Stand-in for the pRoMiSeUtil assembly (an outside assembly the library names but the repository lacks):
' SQL literal helpers for MySQL.
Namespace pRoMiSeUtil
    Public Module pRoMiSeUtil
        ' Escapes text for a single-quoted MySQL literal.
        Public Function ReplaceSuitableStringForSQL(ByVal text As Object) As String
            Return MySqlHelper.EscapeString(Convert.ToString(text))
        End Function

        ' A complete quoted datetime literal, or NULL for no date.
        Public Function FormatDateTimeForMySQL(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"
            Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ' A complete quoted date literal, or NULL for no date.
        Public Function FormatDateForMySQL(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"
            Return "'" & CDate(value).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function
    End Module
End Namespace
