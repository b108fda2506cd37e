Public Class PreferencesTests
    <Fact>
    Public Sub PayTypes_AddTwoListDeleteOne()
        Using db As New TestDatabase
            db.Execute("INSERT INTO PayTypeGroup (PayTypeGroupID, LangID, PayTypeGroupName) VALUES (1, 1, 'Cash')")
            Dim prefs As New CPreferences
            Assert.Equal("Success", prefs.AddUpdatePayType(0, 1, "Cash", "Cash", "0", 0, 0, db.Connection))
            Assert.Equal("Success", prefs.AddUpdatePayType(0, 1, "Card", "Credit card", "2.5", 1, 0, db.Connection))
            Dim list As DataTable = prefs.PayTypeData(1, 0, 1, db.Connection)
            Assert.Equal({"Cash", "Card"}, list.AsEnumerable().Select(Function(r) r("PayType").ToString()).ToArray())

            Assert.True(prefs.DelPayType(CInt(list.Rows(0)("TypeID")), db.Connection))
            list = prefs.PayTypeData(1, 0, 1, db.Connection)
            Assert.Equal("Card", list.Rows.Cast(Of DataRow).Single()("PayType"))
            Assert.Equal(2.5D, CDec(prefs.PayTypeInfo(0, db.Connection).Rows(0)("PrepaidDiscountPercent")))
        End Using
    End Sub
End Class
