Public Class CategoryTests
    <Fact>
    Public Sub Categories_AddTwoAndList()
        Using db As New TestDatabase
            Dim category As New CCategory
            For Each code As String In {"G1", "G2"}
                Dim request As New FakeRequest("ProductGroupID", "0", "ProductGroupCode", code, "ProductGroupName", "Group " & code, "ProductLevelID", "2")
                Assert.Equal("Success", category.AddUpdateCategory(request, {"", ""}, "ProductGroup", "ProductGroupID", db.Connection))
            Next
            Dim list As DataTable = category.FirstLevel("ProductGroup", "ProductGroupID", -1, "ProductGroupCode", db.Connection)
            Assert.Equal({"Group G1", "Group G2"}, list.AsEnumerable().Select(Function(r) r("ProductGroupName").ToString()).ToArray())
            Assert.All(list.AsEnumerable(), Sub(r) Assert.Equal(2, CInt(r("ProductLevelID"))))
        End Using
    End Sub
End Class
