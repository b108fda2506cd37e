Public Class MembersTests
    ' Groups 1 (system), 2 "Gold" and 3 "Silver"; shops 1 and 2; members 10 (Gold), 11 and 12 (Silver).
    Private Shared Sub Seed(db As TestDatabase)
        db.Execute("INSERT INTO MemberGroup (MemberGroupID, MemberGroupName) VALUES (1,'System'),(2,'Gold'),(3,'Silver')")
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder) VALUES (1,'Shop A',2),(2,'Shop B',1)")
        db.Execute("INSERT INTO Provinces VALUES (5,1,'North'),(6,1,'South')")
        db.Execute("INSERT INTO Members (MemberID, MemberCode, MemberGroupID, MemberFirstName, MemberLastName, MemberMobile, MemberCity, MemberProvince, MemberGender, MemberBirthDay, InputDate, MemberExpiration, UpdateDate) VALUES " &
                   "(10,'10',2,'Ann','Lee','0811','Hilltown',5,1,'1990-03-05','2024-01-10','2030-01-01',NOW())," &
                   "(11,'9',3,'Bob','Lee','0822','Hilltown',6,2,'1985-07-20','2024-02-10',NULL,NULL)," &
                   "(12,'12',3,'Cid','Moe','0833','Seaside',5,1,'1990-11-11','2024-03-10','2020-01-01',NOW())")
    End Sub

    Private Shared Function Col(t As DataTable, name As String) As String()
        Return t.AsEnumerable().Select(Function(r) r(name).ToString()).ToArray()
    End Function

    Private Shared Function ListOf(ParamArray selected() As String) As System.Web.UI.WebControls.ListBox
        Dim list As New System.Web.UI.WebControls.ListBox
        For Each v As String In selected
            list.Items.Add(New System.Web.UI.WebControls.ListItem(v, v) With {.Selected = True})
        Next
        Return list
    End Function

    <Fact>
    Public Sub J1_MemberAndGroupLists()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO MemberGroupProp VALUES (2,1),(3,2)")
            Dim m As New CMembers
            Dim t As DataTable = m.GetMemberInfo(1, -1, -1, -1, "CodeOrder", db.Connection)
            Assert.Equal({"9", "10", "12"}, Col(t, "MemberCode"))
            Assert.Equal({"Bob", "Cid"}, Col(m.GetMemberInfo(1, 3, -1, -1, "", db.Connection), "MemberFirstName"))
            Assert.Equal({"Shop A", "Shop B", ""}, Col(m.GetMemberInfo(2, -1, -1, -1, "", db.Connection), "ProductLevelName"))
            Assert.Equal({"Silver"}, Col(m.GetMemberInfo(3, -1, -1, 2, "", db.Connection), "MemberGroupName"))
            Assert.Equal({"Gold", "Silver"}, Col(m.GetMemberInfo(4, -1, -1, -1, "", db.Connection), "MemberGroupName"))
            Assert.Equal({"Ann"}, Col(m.GetMemberInfo(5, -1, 10, -1, "MemberID", db.Connection), "MemberFirstName"))
            Assert.Equal(3, m.GetMemberInfo(0, -1, -1, -1, "", db.Connection).Rows.Count)
            Assert.Equal(3, CInt(m.GetMaxMemberGroup(db.Connection).Rows(0)("MaxID")))
        End Using
    End Sub

    <Fact>
    Public Sub J2_SoftDeleteAndPassword()
        Using db As New TestDatabase
            Seed(db)
            Dim m As New CMembers
            Assert.Equal("Success", m.DeleteMemberData(11, db.Connection))
            Assert.Equal("Success", m.ChangeMemberPassword(12, "it's new", db.Connection))
            Assert.Equal({"10", "12"}, Col(m.GetMemberInfo(1, -1, -1, -1, "MemberID", db.Connection), "MemberID"))
            Dim t As DataTable = db.Query("SELECT MemberPassword, Deleted, UpdateDate FROM Members WHERE MemberID IN (11,12) ORDER BY MemberID")
            Assert.Equal(1, CInt(t.Rows(0)("Deleted")))
            Assert.Equal("it's new", t.Rows(1)("MemberPassword"))
            Assert.False(IsDBNull(t.Rows(0)("UpdateDate")))
            Assert.Equal("Success", m.DeleteMemberData(99, db.Connection))
        End Using
    End Sub

    <Fact>
    Public Sub J3_ShopsOfAGroup()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder) VALUES (3,'Shop C',3)")
            db.Execute("INSERT INTO MemberGroupProp VALUES (2,1)")
            Dim m As New CMembers
            Assert.Equal({"Shop B", "Shop C"}, Col(m.GetShopInfo(2, -1, "", db.Connection), "ProductLevelName"))
            Assert.Equal({"Shop B", "Shop A", "Shop C"}, Col(m.GetShopInfo(3, -1, "", db.Connection), "ProductLevelName"))
            Assert.True(m.AddMemberAccess(2, 1, db.Connection))
            Assert.True(m.AddMemberAccess(2, 2, db.Connection))
            Assert.True(m.AddMemberAccess(3, 2, db.Connection))
            Assert.False(m.AddMemberAccess(0, 2, db.Connection))
            Assert.Equal({"Shop A", "Shop B"}, Col(m.MemberAccessInfo(2, 0, db.Connection), "ProductLevelName"))
            Assert.Equal({"Gold", "Silver"}, Col(m.MemberAccessInfo(0, 2, db.Connection), "MemberGroupName"))
            Assert.True(m.DelMemberAccess(2, 2, db.Connection))
            Assert.False(m.DelMemberAccess(2, -1, db.Connection))
            Assert.Equal(2, m.MemberAccessInfo(0, 0, db.Connection).Rows.Count)
        End Using
    End Sub
End Class
