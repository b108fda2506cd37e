' Stand-in for the POSDBSQLFront assembly (POSUtilSQL module and the enums the library names), which the
' repository lacks: schema probes, server time and sale-mode look-ups run through CDBUtil on the caller's connection.
Imports POSMySQL.POSControl

Namespace POSDBSQLFront
    Public Module POSUtilSQL
        Public Function GetServerCurrentDateTime(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, Optional ByVal trans As MySqlTransaction = Nothing) As Date
            Return CDate(objDB.List("SELECT NOW()", cnn, trans).Rows(0)(0))
        End Function

        Public Function IsTableExist(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal table As String) As Boolean
            Return objDB.List("SHOW TABLES LIKE '" & MySqlHelper.EscapeString(table) & "'", cnn, trans).Rows.Count > 0
        End Function

        ' The table's columns, comma-separated, without the key columns.
        Public Function GenerateAllColumnSQL(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal table As String, ByVal keyColumns() As String, ByVal flag As Boolean) As String
            Dim columns As New List(Of String)
            For Each row As DataRow In objDB.List("DESCRIBE " & table, cnn, trans).Rows
                Dim column As String = row("Field").ToString()
                If Not Array.Exists(keyColumns, Function(k) String.Equals(k, column, StringComparison.OrdinalIgnoreCase)) Then columns.Add(column)
            Next
            Return String.Join(", ", columns)
        End Function

        Public Function GetTableInfo(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal table As String) As DataTable
            Return objDB.List("DESCRIBE " & table, cnn)
        End Function

        Public Function IsFieldNameExist(ByVal tableInfo As DataTable, ByVal field As String) As Boolean
            For Each row As DataRow In tableInfo.Rows
                If String.Equals(row("Field").ToString(), field, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ' Records a statement that failed, with the time, in the table ErrorDetail.
        Public Sub InsertErrorDetail(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal text As String)
            Using cmd As New MySqlCommand("INSERT INTO ErrorDetail (ErrorText, InsertDate) VALUES (@text, NOW())", cnn)
                cmd.Parameters.AddWithValue("@text", text)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function GetSaleModeData(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal saleModeID As Integer) As DataTable
            Return objDB.List("SELECT * FROM SaleMode WHERE SaleModeID=" & saleModeID.ToString, cnn)
        End Function

        Public Function ListAllSaleMode(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection) As DataTable
            Return objDB.List("SELECT * FROM SaleMode WHERE Deleted=0 ORDER BY SaleModeID", cnn)
        End Function
    End Module

    Public Class pRoMiSeCubeProduct
        ' Products.ProductSet codes of the two kinds of sold packages.
        Public Enum POSProductType
            Package = 8
            GiftVoucher = 9
        End Enum
    End Class

    Public Class pRoMiSeCubeDocumentType
        ' Document.DocumentStatus; the library writes 2 for a finished document.
        Public Enum DocumentStatusType
            DocumentFinish = 2
        End Enum
    End Class
End Namespace
