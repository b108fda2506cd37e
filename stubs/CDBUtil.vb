' Stand-in for POSMySQL.POSControl.CDBUtil (an outside assembly the library names but the repository lacks):
' runs the caller's SQL through MySql.Data on the caller's connection and lets every SQL error throw;
' a blank statement runs nothing (List gives an empty table).
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ' The back-office database that EstablishConnection opens; the setting points at this machine by default.
        Public Shared ReadOnly Property ConnectionString As String
            Get
                Dim setting As String = Environment.GetEnvironmentVariable("BACKOFFICE_DB")
                If String.IsNullOrEmpty(setting) Then setting = "Server=127.0.0.1;Port=3306;Database=backoffice;Uid=backoffice;Pwd=backoffice;SslMode=None"
                Return setting
            End Get
        End Property

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Return List(sql, cnn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Dim table As New DataTable
            If String.IsNullOrWhiteSpace(sql) Then Return table
            Using adapter As New MySqlDataAdapter(New MySqlCommand(sql, cnn, trans))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection) As Integer
            Return sqlExecute(sql, cnn, Nothing)
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            If String.IsNullOrWhiteSpace(sql) Then Return 0
            Using cmd As New MySqlCommand(sql, cnn, trans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function GetDBList(ByVal sql As String, ByVal fieldName As String, ByVal cnn As MySqlConnection) As String
            Dim values As New List(Of String)
            For Each row As DataRow In List(sql, cnn).Rows
                values.Add(row(fieldName).ToString())
            Next
            Return String.Join(",", values)
        End Function

        Public Function sqlRetrive(ByVal sql As String, ByVal cnn As MySqlConnection) As MySqlDataReader
            Return New MySqlCommand(sql, cnn).ExecuteReader()
        End Function

        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Sub CloseConnection(ByVal cnn As MySqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
