' Copies the document types stored under ShopID 1 into another product level, and records which
' staff roles may access or view which product levels. The three public UpdateDocType overloads
' first pick a target shop id, using the highest ProductLevelID when they are given 0. They then
' read the ShopID 1 template rows and insert only the rows the target does not already have. The
' four- and five-argument forms also swap each header's leading shop code and group their inserts
' into multi-row statements. The staff access methods build SQL from integer ids and send it
' through objDB on the caller's connection.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Partial Public Class CCategory


    ''' <summary>
    ''' Copies each ShopID 1 template row except types 8, 9 and 11 into the target shop, one row at
    ''' a time. Headers are copied unchanged and ComputerID is set to 0.
    ''' </summary>
    Public Function UpdateDocType(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dr, ds As DataTable
        Dim i As Integer
        Dim shopid As Integer

        ' A ProductLevelID of 0 means the newest level: with ids 1 to 5 present, shopid becomes 5.
        ' If ProductLevel is empty, MAX returns NULL and the conversion to Integer throws.
        If ProductLevelID = 0 Then
            Dim drc As DataTable
            drc = objDB.List("SELECT MAX(ProductLevelID) AS ProductLevelID FROM ProductLevel", objCnn)
            shopid = drc.Rows(0).Item("ProductLevelID")
        Else
            shopid = ProductLevelID
        End If

        ' ShopID 1 holds the template set. Each of its (DocumentTypeID, LangID) pairs is a
        ' candidate for the target shop.
        ds = objDB.List("select * from documenttype where ShopID=1 and documenttypeid NOT IN (8,9,11) order by documenttypeid, langid", objCnn)

        For i = 0 To ds.Rows.Count - 1
            ' Checks whether the target already has a row with the same DocumentTypeID, LangID and
            ' ShopID. This check is what makes a second run add nothing.
            dr = objDB.List("select * from DocumentType where DocumentTypeID=" & ds.Rows(i).Item("DocumentTypeID").ToString & _
            " AND LangID=" & ds.Rows(i).Item("LangID").ToString & _
            " AND ShopID=" & shopid.ToString, objCnn)

            If dr.Rows.Count = 0 Then
                ' Backslashes are doubled so MySQL does not read them as escapes, and single
                ' quotes are doubled so they stay inside the literal. The flag columns are copied
                ' as their ToString text.
                objDB.sqlExecute("INSERT INTO documenttype (DocumentTypeID, LangID, ShopID, ComputerID, DocumentTypeHeader, DocumentTypeName, ShowOnSearch, " & _
                    "MovementInStock, IsAddReduceDoc, CalculateInProfitLoss, CalculateNetUse, CalculateStandardProfitLoss) VALUES (" & _
                    ds.Rows(i).Item("DocumentTypeID").ToString & "," & ds.Rows(i).Item("LangID").ToString & "," & shopid.ToString & _
                    ",0,'" & Replace(Replace(ds.Rows(i).Item("DocumentTypeHeader").ToString, "\", "\\"), "'", "''") & "','" & _
                    Replace(Replace(ds.Rows(i).Item("DocumentTypeName").ToString, "\", "\\"), "'", "''") & "'," & _
                    ds.Rows(i).Item("ShowOnSearch").ToString & "," & _
                    ds.Rows(i).Item("MovementInStock").ToString & "," & _
                    ds.Rows(i).Item("IsAddReduceDoc").ToString & "," & _
                    ds.Rows(i).Item("CalculateInProfitLoss").ToString & "," & _
                    ds.Rows(i).Item("CalculateNetUse").ToString & "," & _
                    ds.Rows(i).Item("CalculateStandardProfitLoss").ToString & ")", objCnn)
            End If
        Next
        ' The result is "Success" whenever no exception escapes, whether zero rows or many were
        ' inserted.
        Return "Success"

    End Function

    ''' <summary>
    ''' Differs from the two-argument form in three ways. It excludes only types 8 and 11, so type 9
    ''' is copied as well. It finds all missing rows with one query. It rewrites each header's
    ''' shop-code prefix before inserting.
    ''' </summary>
    Public Function UpdateDocType(ByVal TypeID As Integer, ByVal ProductLevelID As Integer, ByVal OldShopCode As String, ByVal objCnn As MySqlConnection) As String
        Dim ds As DataTable
        Dim NewHeader As String
        Dim i, Counter As Integer
        Dim dsProductLvl, drProductLvl As DataTable
        Dim shopid As Integer
        Dim myAddString As System.Text.StringBuilder
        Dim myDebugString As String
        Dim AddBatch As Boolean

        If ProductLevelID = 0 Then
            Dim drc As DataTable
            drc = objDB.List("SELECT MAX(ProductLevelID) AS ProductLevelID FROM ProductLevel", objCnn)
            shopid = drc.Rows(0).Item("ProductLevelID")
        Else
            shopid = ProductLevelID
        End If

        ' The ProductLevelCode of level 1 gives the prefix length stripped from template headers,
        ' and the target level's code becomes the new prefix. Both lookups read Rows(0), so each
        ' level row must exist.
        myDebugString = "select * from ProductLevel where ProductLevelID=1"
        dsProductLvl = objDB.List(myDebugString, objCnn)
        myDebugString = "select * from ProductLevel where ProductLevelID=" & shopid.ToString
        drProductLvl = objDB.List(myDebugString, objCnn)

        ' This is an anti-join. Each template row is matched with the target's row for the same
        ' type and language, and only rows with no match (dt1 is NULL) are kept. Example: the
        ' template has type 1 in languages 1 and 2, and the target already has language 1, so only
        ' language 2 is returned.
        myDebugString = "Select dt.* From DocumentType dt LEFT OUTER JOIN DocumentType dt1 ON dt.DocumentTypeID = dt1.DocumentTypeID AND dt.LangID = dt1.LangID AND  dt.ShopID = 1 AND dt.DocumentTypeID NOT IN (8,11) AND dt1.ShopID = " & shopid & " Where dt.ShopID = 1 AND dt.DocumentTypeID NOT IN (8,11) AND dt1.DocumentTypeID IS NULL "
        ds = objDB.List(myDebugString, objCnn)
        Counter = 0

        myAddString = New System.Text.StringBuilder


        ' The loop runs one pass past the last row (i = Rows.Count). That extra pass only flushes
        ' the final batch and then leaves at the Exit For below.
        For i = 0 To ds.Rows.Count
            ' No flush happens on the first pass, and the last pass always flushes. Otherwise a
            ' flush happens once more than 100 tuples are buffered. So rows 0 to 100 go out
            ' together when i reaches 101, and a statement carries at most 101 rows.
            If i = 0 Then
                AddBatch = False
            ElseIf i = ds.Rows.Count Then
                AddBatch = True
            ElseIf Counter > 100 Then
                AddBatch = True
            Else
                AddBatch = False
            End If

            If AddBatch Then
                myDebugString = myAddString.ToString
                ' An empty buffer means no template rows were missing, so no INSERT is sent. Mid
                ' drops the final two characters, the ", " left by the last tuple.
                If myDebugString <> "" Then
                    myDebugString = "INSERT INTO documenttype (DocumentTypeID, LangID, ShopID, ComputerID, DocumentTypeHeader, DocumentTypeName, ShowOnSearch, " & _
                        " MovementInStock, IsAddReduceDoc, CalculateInProfitLoss, CalculateNetUse, CalculateStandardProfitLoss) VALUES " & _
                        Mid(myDebugString, 1, Len(myDebugString) - 2)
                    objDB.sqlExecute(myDebugString, objCnn)
                End If
                ' Starts a new buffer so already-sent tuples are not sent again.
                myAddString = New System.Text.StringBuilder
                Counter = 0
            End If

            If i = ds.Rows.Count Then
                Exit For
            End If
            ' A NULL header becomes "" so Mid and Len get a string. Only the in-memory row
            ' changes.
            If IsDBNull(ds.Rows(i).Item("DocumentTypeHeader")) Then
                ds.Rows(i).Item("DocumentTypeHeader") = ""
            End If

            ' Mid from Len(prefix)+1 drops the first Len(prefix) characters. Example: the level 1
            ' code is "HQ" and the header is "HQ-Sale", giving "-Sale". The test uses the
            ' ProductLevelID argument, not shopid, so 0 takes this branch. A header shorter than
            ' the prefix becomes "".
            If ProductLevelID <> 1 Then ' if not converting to from retail speedy to group speedy for example
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(dsProductLvl.Rows(0).Item("ProductLevelCode")) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            Else
                ' When the target is level 1, the prefix length comes from the caller's
                ' OldShopCode rather than from level 1's own code.
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(OldShopCode) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            End If

            ' The target's code goes in front. Continuing the example, the target code "S02" gives
            ' "S02-Sale".
            NewHeader = drProductLvl.Rows(0).Item("ProductLevelCode") + NewHeader

            ' Each tuple ends with ", ", which the flush trims from the last one. ComputerID is
            ' always 0, and only the header is rewritten; the name is copied escaped but
            ' unchanged.
            myDebugString = "(" & ds.Rows(i).Item("DocumentTypeID").ToString & "," & _
            ds.Rows(i).Item("LangID").ToString & "," & _
            shopid.ToString & "," & _
            "0" & ",'" & _
            Replace(Replace(NewHeader, "\", "\\"), "'", "''") & "','" & _
            Replace(Replace(ds.Rows(i).Item("DocumentTypeName").ToString, "\", "\\"), "'", "''") & "'," & _
            ds.Rows(i).Item("ShowOnSearch").ToString & "," & _
            ds.Rows(i).Item("MovementInStock").ToString & "," & _
            ds.Rows(i).Item("IsAddReduceDoc").ToString & "," & _
            ds.Rows(i).Item("CalculateInProfitLoss").ToString & "," & _
            ds.Rows(i).Item("CalculateNetUse").ToString & "," & _
            ds.Rows(i).Item("CalculateStandardProfitLoss").ToString & "), "

            myAddString.Append(myDebugString)
            ' Counter counts tuples since the last flush and drives the more-than-100 test.
            Counter = Counter + 1
        Next
        Return "Success"
    End Function

    ''' <summary>
    ''' Same steps as the four-argument form, except that every List and sqlExecute passes objTrans.
    ''' The anti-join therefore sees rows written earlier in the same transaction, and commit or
    ''' rollback is left to the caller.
    ''' </summary>
    Public Function UpdateDocType(ByVal TypeID As Integer, ByVal ProductLevelID As Integer, ByVal OldShopCode As String, ByVal objcnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As String
        Dim ds As DataTable
        Dim NewHeader As String
        Dim i, Counter As Integer
        Dim dsProductLvl, drProductLvl As DataTable
        Dim shopid As Integer
        Dim myAddString As System.Text.StringBuilder
        Dim myDebugString As String
        Dim AddBatch As Boolean
        If ProductLevelID = 0 Then
            Dim drc As DataTable
            drc = objDB.List("SELECT MAX(ProductLevelID) AS ProductLevelID FROM ProductLevel", objcnn, objTrans)
            shopid = drc.Rows(0).Item("ProductLevelID")
        Else
            shopid = ProductLevelID
        End If

        myDebugString = "select * from ProductLevel where ProductLevelID=1"
        dsProductLvl = objDB.List(myDebugString, objcnn, objTrans)
        myDebugString = "select * from ProductLevel where ProductLevelID=" & shopid.ToString
        drProductLvl = objDB.List(myDebugString, objcnn, objTrans)
        ' Because this query runs inside objTrans, rows inserted earlier in the caller's
        ' transaction count as present and are not inserted twice.
        myDebugString = "Select dt.* From DocumentType dt LEFT OUTER JOIN DocumentType dt1 ON dt.DocumentTypeID = dt1.DocumentTypeID AND dt.LangID = dt1.LangID AND  dt.ShopID = 1 AND dt.DocumentTypeID NOT IN (8,11) AND dt1.ShopID = " & shopid & " Where dt.ShopID = 1 AND dt.DocumentTypeID NOT IN (8,11) AND dt1.DocumentTypeID IS NULL "
        ds = objDB.List(myDebugString, objcnn, objTrans)
        Counter = 0

        myAddString = New System.Text.StringBuilder


        ' Same batching as the four-argument form: the extra final pass flushes the tail, and a
        ' flush happens once more than 100 tuples are buffered.
        For i = 0 To ds.Rows.Count
            If i = 0 Then
                AddBatch = False
            ElseIf i = ds.Rows.Count Then
                AddBatch = True
            ElseIf Counter > 100 Then
                AddBatch = True
            Else
                AddBatch = False
            End If

            If AddBatch Then
                myDebugString = myAddString.ToString
                If myDebugString <> "" Then
                    myDebugString = "INSERT INTO documenttype (DocumentTypeID, LangID, ShopID, ComputerID, DocumentTypeHeader, DocumentTypeName, ShowOnSearch, " & _
                        " MovementInStock, IsAddReduceDoc, CalculateInProfitLoss, CalculateNetUse, CalculateStandardProfitLoss) VALUES " & _
                        Mid(myDebugString, 1, Len(myDebugString) - 2)
                    objDB.sqlExecute(myDebugString, objcnn, objTrans)
                End If
                myAddString = New System.Text.StringBuilder
                Counter = 0
            End If

            If i = ds.Rows.Count Then
                Exit For
            End If
            If IsDBNull(ds.Rows(i).Item("DocumentTypeHeader")) Then
                ds.Rows(i).Item("DocumentTypeHeader") = ""
            End If

            ' Same prefix rule as above: the ProductLevelID argument selects between level 1's
            ' code length and OldShopCode's length.
            If ProductLevelID <> 1 Then ' if not converting to from retail speedy to group speedy for example
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(dsProductLvl.Rows(0).Item("ProductLevelCode")) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            Else
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(OldShopCode) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            End If

            NewHeader = drProductLvl.Rows(0).Item("ProductLevelCode") + NewHeader

            myDebugString = "(" & ds.Rows(i).Item("DocumentTypeID").ToString & "," & _
            ds.Rows(i).Item("LangID").ToString & "," & _
            shopid.ToString & "," & _
            "0" & ",'" & _
            Replace(Replace(NewHeader, "\", "\\"), "'", "''") & "','" & _
            Replace(Replace(ds.Rows(i).Item("DocumentTypeName").ToString, "\", "\\"), "'", "''") & "'," & _
            ds.Rows(i).Item("ShowOnSearch").ToString & "," & _
            ds.Rows(i).Item("MovementInStock").ToString & "," & _
            ds.Rows(i).Item("IsAddReduceDoc").ToString & "," & _
            ds.Rows(i).Item("CalculateInProfitLoss").ToString & "," & _
            ds.Rows(i).Item("CalculateNetUse").ToString & "," & _
            ds.Rows(i).Item("CalculateStandardProfitLoss").ToString & "), "

            myAddString.Append(myDebugString)
            Counter = Counter + 1
        Next
        Return "Success"
    End Function
    'Procedure is not used any more
    'We rather recreate all new Document Type then updating all entries.
    Private Function UpdateDocType_Old(ByVal TypeID As Integer, ByVal ProductLevelID As Integer, ByVal OldShopCode As String, ByVal objCnn As MySqlConnection) As String
        ' Handles one template row at a time. It inserts the rewritten header when the target row
        ' is missing, and otherwise overwrites only the existing row's header.
        Dim dr, ds As DataTable
        Dim NewHeader As String
        Dim i As Integer
        Dim dsProductLvl, drProductLvl As DataTable
        Dim shopid As Integer

        If ProductLevelID = 0 Then
            Dim drc As DataTable
            drc = objDB.List("SELECT MAX(ProductLevelID) AS ProductLevelID FROM ProductLevel", objCnn)
            shopid = drc.Rows(0).Item("ProductLevelID")
        Else
            shopid = ProductLevelID
        End If

        ' Like the batched forms, this excludes only types 8 and 11.
        ds = objDB.List("select * from documenttype where ShopID=1 and documenttypeid NOT IN (8,11) order by documenttypeid, langid", objCnn)
        dsProductLvl = objDB.List("select * from ProductLevel where ProductLevelID=1", objCnn)
        drProductLvl = objDB.List("select * from ProductLevel where ProductLevelID=" & shopid.ToString, objCnn)

        For i = 0 To ds.Rows.Count - 1
            dr = objDB.List("select * from DocumentType where DocumentTypeID=" & ds.Rows(i).Item("DocumentTypeID").ToString & _
            " AND LangID=" & ds.Rows(i).Item("LangID").ToString & _
            " AND ShopID=" & shopid.ToString, objCnn)

            ' A NULL header is not replaced with "" here before Mid is applied.
            If ProductLevelID <> 1 Then ' if not converting to from retail speedy to group speedy for example
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(dsProductLvl.Rows(0).Item("ProductLevelCode")) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            Else
                NewHeader = Mid(ds.Rows(i).Item("DocumentTypeHeader"), Len(OldShopCode) + 1, Len(ds.Rows(i).Item("DocumentTypeHeader")))
            End If

            NewHeader = drProductLvl.Rows(0).Item("ProductLevelCode") + NewHeader

            If dr.Rows.Count = 0 Then


                objDB.sqlExecute("INSERT INTO documenttype (DocumentTypeID, LangID, ShopID, ComputerID, DocumentTypeHeader, DocumentTypeName, ShowOnSearch, MovementInStock, IsAddReduceDoc, CalculateInProfitLoss, CalculateNetUse, CalculateStandardProfitLoss) VALUES (" & _
                ds.Rows(i).Item("DocumentTypeID").ToString & "," & ds.Rows(i).Item("LangID").ToString & _
                "," & shopid.ToString & _
                ",0,'" & _
                Replace(Replace(NewHeader, "\", "\\"), "'", "''") & "','" & _
                Replace(Replace(ds.Rows(i).Item("DocumentTypeName").ToString, "\", "\\"), "'", "''") & "'," & _
                ds.Rows(i).Item("ShowOnSearch").ToString & "," & _
                ds.Rows(i).Item("MovementInStock").ToString & "," & _
                ds.Rows(i).Item("IsAddReduceDoc").ToString & "," & _
                ds.Rows(i).Item("CalculateInProfitLoss").ToString & "," & _
                ds.Rows(i).Item("CalculateNetUse").ToString & "," & _
                ds.Rows(i).Item("CalculateStandardProfitLoss").ToString & ")", objCnn)
            Else
                ' The UPDATE also matches on the template row's ComputerID. A target row with a
                ' different ComputerID keeps its old header.
                objDB.sqlExecute("UPDATE DocumentType SET DocumentTypeHeader='" & Replace(Replace(NewHeader, "\", "\\"), "'", "''") & _
                "' where DocumentTypeID=" & ds.Rows(i).Item("DocumentTypeID").ToString & _
                " AND LangID=" & ds.Rows(i).Item("LangID").ToString & _
                " AND ShopID=" & shopid.ToString & _
                " AND ComputerID=" & ds.Rows(i).Item("ComputerID").ToString, objCnn)
            End If
        Next
        Return "Success"

    End Function

    Public Function DelSelMaterial(ByVal MaterialID As Integer, ByVal SelMaterialID As Integer, ByVal objCnn As MySqlConnection) As String
        ' The row is picked by the MaterialID and SelMaterialID pair. The result is whatever
        ' sqlExecute returns for the DELETE.
        Return objDB.sqlExecute("DELETE FROM MaterialComponent WHERE MaterialID=" & MaterialID.ToString & " AND SelMaterialID=" & SelMaterialID.ToString, objCnn)
    End Function

    'Staff Access Inventory
    Public Function DelStaffAccessInv(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Both ids must be positive, otherwise nothing is sent and False comes back. VB's And
        ' evaluates both sides, which is harmless here. True means the DELETE was sent, not that a
        ' row was removed.
        If StaffRoleID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("DELETE FROM StaffRoleAccessInventory WHERE StaffRoleID=" & StaffRoleID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function AddStaffAccessInv(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Same guard as the delete. True means the INSERT was sent for the role and product level
        ' pair.
        If StaffRoleID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("INSERT INTO StaffRoleAccessInventory (StaffRoleID,ProductLevelID) VALUES (" & StaffRoleID.ToString & "," & ProductLevelID.ToString & ")", objCnn)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function StaffAccessInvInfo(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        ' Comma joins act as inner joins, so an access row whose role or level is missing does not
        ' appear, and roles marked Deleted are left out. An id of 0 or less drops that filter.
        ' Example: StaffRoleID 3 with ProductLevelID 0 lists every level for role 3.
        strSQL = "SELECT a.*,b.StaffRoleName,c.ProductLevelName FROM StaffRoleAccessInventory a, StaffRole b, ProductLevel c WHERE a.StaffRoleID=b.StaffRoleID AND a.ProductLevelID=c.ProductLevelID AND b.Deleted=0"
        If StaffRoleID > 0 Then
            strSQL &= " AND b.StaffRoleID=" & StaffRoleID.ToString
        End If
        If ProductLevelID > 0 Then
            strSQL &= " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        Return objDB.List(strSQL, objCnn)
    End Function
    'Staff Access - Change from Staff Access Shop to Staff Access Inventory
    Public Function DelStaffAccess(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Same guard and meaning of True as DelStaffAccessInv, but on the StaffAccess table.
        If StaffRoleID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("DELETE FROM StaffAccess WHERE StaffRoleID=" & StaffRoleID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function AddStaffAccess(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Same as AddStaffAccessInv, writing to StaffAccess instead.
        If StaffRoleID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("INSERT INTO StaffAccess (StaffRoleID,ProductLevelID) VALUES (" & StaffRoleID.ToString & "," & ProductLevelID.ToString & ")", objCnn)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function StaffAccessInfo(ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        ' Same filters and joins as StaffAccessInvInfo, read from StaffAccess.
        strSQL = "SELECT a.*,b.StaffRoleName,c.ProductLevelName FROM StaffAccess a, StaffRole b, ProductLevel c WHERE a.StaffRoleID=b.StaffRoleID AND a.ProductLevelID=c.ProductLevelID AND b.Deleted=0"
        If StaffRoleID > 0 Then
            strSQL &= " AND b.StaffRoleID=" & StaffRoleID.ToString
        End If
        If ProductLevelID > 0 Then
            strSQL &= " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        Return objDB.List(strSQL, objCnn)
    End Function
    'Staff Access Inventory
    Public Function StaffAccessInvData(ByVal TypeID As Integer, ByVal StaffRoleID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strSQL, strTmp, strdata As String

        ' TypeID 0 reads the access table. Any other value reads the view table limited to that
        ' ViewType. Either way only non-deleted levels with IsInv=1 are returned.
        If TypeID = 0 Then
            strSQL = "select a.* from ProductLevel a, StaffRoleAccessInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1"
        Else
            strTmp = " AND b.ViewType=" & TypeID.ToString
            strSQL = "select a.* from ProductLevel a, StaffRoleViewInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1" & strTmp
        End If

        ' A StaffRoleID or ProductLevelID of 0 or less leaves that column unfiltered.
        If StaffRoleID > 0 Then
            strSQL &= " AND b.StaffRoleID=" & StaffRoleID.ToString
        End If
        If ProductLevelID > 0 Then
            strSQL &= " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        strdata = objDB.GetDBList(strSQL, "ProductLevelID", objCnn)
        ' Adds a comma at both ends of the ProductLevelID list from GetDBList. If that list is
        ' "3,7", the result is ",3,7,", so a search for ",7," can only match a whole entry.
        Return "," & strdata & ","
    End Function
    'Staff Access Inventory
    Public Function AddStaffAccessInv2(ByVal TypeID As Integer, ByVal StaffRoleID As Integer, ByVal ProductLevelIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim listPLID() As String
        Dim i As Integer
        ' The list replaces the role's rows instead of adding to them. All existing rows for the
        ' role are deleted first: every access row when TypeID is 0, or only rows of that ViewType
        ' otherwise. A blank list therefore clears them all.
        If StaffRoleID > 0 Then
            If TypeID = 0 Then
                objDB.sqlExecute("DELETE FROM StaffRoleAccessInventory WHERE StaffRoleID=" & StaffRoleID.ToString, objCnn)
            Else
                objDB.sqlExecute("DELETE FROM StaffRoleViewInventory WHERE StaffRoleID=" & StaffRoleID.ToString & " AND ViewType=" & TypeID.ToString, objCnn)
            End If

            If Trim(ProductLevelIDList) <> "" Then
                ' Each comma-separated entry is kept only if it is numeric and above zero.
                ' Example: "4,,x,-2,9" inserts 4 and 9. Entries go into the SQL as written, and a
                ' repeated entry is inserted once per repeat.
                listPLID = ProductLevelIDList.Split(",")
                For i = 0 To listPLID.Length - 1
                    If IsNumeric(listPLID(i)) Then
                        If CDbl(listPLID(i)) > 0 Then
                            If TypeID = 0 Then
                                objDB.sqlExecute("INSERT INTO StaffRoleAccessInventory (StaffRoleID,ProductLevelID) VALUES (" & StaffRoleID.ToString & "," & listPLID(i) & ")", objCnn)
                            Else
                                objDB.sqlExecute("INSERT INTO StaffRoleViewInventory (StaffRoleID,ProductLevelID,ViewType) VALUES (" & StaffRoleID.ToString & "," & listPLID(i) & "," & TypeID.ToString & ")", objCnn)
                            End If
                        End If
                    End If
                Next
            End If

            ' True once the role id was positive and the delete and inserts were sent. A
            ' non-positive StaffRoleID changes nothing and returns False.
            Return True
        Else
            Return False
        End If
    End Function


End Class
