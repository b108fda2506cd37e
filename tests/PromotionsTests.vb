Imports System.Web.UI.WebControls

Public Class PromotionsTests
    Private ReadOnly promo As New CPromotions

    Private Shared Function Ids(table As DataTable, column As String) As String()
        Return table.AsEnumerable().Select(Function(r) r(column).ToString()).ToArray()
    End Function

    Private Function AddPromo(db As TestDatabase, id As Integer, name As String, fromDate As String) As String
        Return promo.AddUpdatePromo(1, id, name, fromDate, "NULL", "'10:00:00'", "NULL", "5", "0", "1,7", "", 0, 1, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, db.Connection)
    End Function

    <Fact>
    Public Sub PriceGroupPromotions_AddUpdateActivateDelete()
        Using db As New TestDatabase
            Assert.Equal("Success", AddPromo(db, 0, "Happy hour", "'2024-01-01'"))
            Assert.Equal("Success", promo.AddUpdatePromo(1, 0, "Lunch", "NULL", "NULL", "NULL", "NULL", "0", "20", "", "", 0, 0, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, 1, db.Connection))
            Assert.Equal({"Happy hour", "Lunch"}, Ids(promo.GetPromotionInfo(-1, -1, "", db.Connection), "PromotionPriceName"))
            Assert.Equal("Success", AddPromo(db, 1, "O'Brien hour", "'2024-02-01'"))
            Assert.Equal("Success", promo.ActivatePromo(2, 1, db.Connection))
            Assert.Equal({"O'Brien hour", "Lunch"}, Ids(promo.GetPromotionInfo(-1, 1, "", db.Connection), "PromotionPriceName"))
            Dim row As DataRow = promo.PromotionData(1, db.Connection).Rows(0)
            Assert.Equal("1,7", row("WeeklyString"))
            Assert.True(IsDBNull(row("MonthlyString")))
            Assert.Equal(1, CInt(promo.PromotionData(2, db.Connection).Rows(0)("CalculateVATWhenFreeBill")))
            db.Execute("INSERT INTO PromotionDiscount VALUES (1, 5)")
            Assert.Equal("Success", promo.DelPromo(1, db.Connection))
            Assert.Equal({"Lunch"}, Ids(promo.GetPromotionInfo(-1, -1, "", db.Connection), "PromotionPriceName"))
            Assert.Equal(0, db.Query("SELECT * FROM PromotionDiscount").Rows.Count)
            Assert.Equal(2, promo.PromotionData(0, db.Connection).Rows.Count)
            ' A bad literal returns the SQL text
            Assert.StartsWith("INSERT INTO PromotionPriceGroup", AddPromo(db, 0, "Bad", "NoSuchDate"))
        End Using
    End Sub
End Class
