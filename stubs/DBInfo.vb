' Stand-in for POSMySQL.POSControl.DBInfo (an outside assembly the library names but the repository lacks):
' builds the INSERT or UPDATE for a table from the posted form fields that are columns of that table.
Namespace POSMySQL.POSControl
    Public Class DBInfo
        Private objDB As New CDBUtil

        ' ExtraSQL(0) holds extra column text and ExtraSQL(1) the matching values, each with a leading comma.
        Public Function AddUpdateQuery(ByVal table As String, ByVal keyField As String, ByVal Request As Object, ByVal ExtraSQL() As String, ByVal action As String, ByVal cnn As MySqlConnection) As String
            Dim extraColumns As List(Of String) = SplitList(ExtraSQL(0))
            Dim extraValues As List(Of String) = SplitList(ExtraSQL(1))
            Dim columns As New List(Of String), values As New List(Of String)
            Dim form As System.Collections.Specialized.NameValueCollection = Request.Form
            For Each row As DataRow In objDB.List("DESCRIBE " & table, cnn).Rows
                Dim column As String = row("Field").ToString()
                If form(column) Is Nothing OrElse extraColumns.Exists(Function(c) String.Equals(c, column, StringComparison.OrdinalIgnoreCase)) Then Continue For
                If action = "Add" AndAlso String.Equals(column, keyField, StringComparison.OrdinalIgnoreCase) Then Continue For
                columns.Add(column)
                values.Add("'" & MySqlHelper.EscapeString(form(column)) & "'")
            Next
            columns.AddRange(extraColumns)
            values.AddRange(extraValues)
            If action = "Add" Then
                Return "INSERT INTO " & table & " (" & String.Join(",", columns) & ") VALUES (" & String.Join(",", values) & ")"
            End If
            Dim pairs As New List(Of String)
            For i As Integer = 0 To columns.Count - 1
                pairs.Add(columns(i) & "=" & values(i))
            Next
            Return "UPDATE " & table & " SET " & String.Join(",", pairs) & " WHERE " & keyField & "='" & MySqlHelper.EscapeString(Convert.ToString(form(keyField))) & "'"
        End Function

        ' The count of the table's rows whose Deleted flag has the given value (callers pass 0: the live rows).
        Public Function CountRecord(ByVal table As String, ByVal deleted As Integer, ByVal cnn As MySqlConnection) As Integer
            Return CInt(objDB.List("SELECT COUNT(*) FROM " & table & " WHERE Deleted=" & deleted.ToString, cnn).Rows(0)(0))
        End Function

        ' Splits ",a,'b,c',f(x,y)" into its items, keeping commas inside quotes and brackets.
        Private Shared Function SplitList(ByVal text As String) As List(Of String)
            Dim items As New List(Of String)
            If String.IsNullOrEmpty(text) Then Return items
            Dim depth As Integer = 0, quote As Char = Nothing, start As Integer = 0
            text = text.Trim()
            If text.StartsWith(",") Then text = text.Substring(1)
            For i As Integer = 0 To text.Length - 1
                Dim c As Char = text(i)
                If quote <> Nothing Then
                    If c = "\"c Then
                        i += 1
                    ElseIf c = quote Then
                        quote = Nothing
                    End If
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    items.Add(text.Substring(start, i - start).Trim())
                    start = i + 1
                End If
            Next
            items.Add(text.Substring(start).Trim())
            Return items
        End Function
    End Class
End Namespace
