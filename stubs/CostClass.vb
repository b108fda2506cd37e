' Plain stand-in for the costing engine CostingClass.pRoMiSeCosting.CostClass (not in the repository).
' Rule: a material's standard cost for a month is what the shop's finished stock documents (DocumentStatus 2)
' of that month hold for it: TotalAmount is the sum of the line amounts, TotalPrice the sum of amount * unit price.
Imports POSMySQL.POSControl

Namespace CostingClass.pRoMiSeCosting
    Public Class CostClass
        Private objDB As New CDBUtil

        Public Sub MaterialStdCost(ByVal tableName As String, ByVal month As Integer, ByVal year As Integer, ByVal shopID As Integer, ByVal cnn As MySqlConnection)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & tableName, cnn)
            Using cmd As New MySqlCommand("CREATE TABLE " & tableName & " AS SELECT c.ProductID AS MaterialID, SUM(c.ProductAmount * c.ProductPricePerUnit) AS TotalPrice, SUM(c.ProductAmount) AS TotalAmount " &
                                          "FROM Document b INNER JOIN DocDetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID " &
                                          "WHERE b.DocumentStatus=2 AND b.DocumentMonth=@month AND b.DocumentYear=@year AND (@shop=0 OR b.ShopID=@shop) GROUP BY c.ProductID", cnn)
                cmd.Parameters.AddWithValue("@month", month)
                cmd.Parameters.AddWithValue("@year", year)
                cmd.Parameters.AddWithValue("@shop", shopID)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
