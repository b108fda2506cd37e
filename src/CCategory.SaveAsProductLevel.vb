' Creates one or more new shops as copies of an existing ProductLevel row, named by the form field
' ProductLevelID. Each copy gets its name, code and IP address from numbered form fields.
' SaveAsProductLevel runs every step inside one serializable transaction. For each filled-in form
' row it copies the shop row and its dependent data to a fresh ID: company profile, sale-mode
' properties, program property values, receipt lines, promotion, reward, redeem and survey links,
' KDS settings and the source's computers. Before each step the label in s is updated, so a
' failure names the step and rolls back every shop created so far. FormValueText supplies
' parameter values, giving an empty string where the form lacks a key.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports BackOfficeClass.pRoMiSeSecurity
Imports System.Web
Imports pRoMiSeUtil
Imports DynamicPropertiesClass
Imports System.Text
Imports BackOfficeClass.getProp
Imports BackOfficeClass.Status
Imports POSMySQL.POSMySQL
Imports POSMySQL.POSUtil
Imports POSDBSQLFront.POSGenerateDBSQL
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeLanguage.engLanguage
Imports BackOfficeClass.pRoMiSeInventoryConst
Imports BackOfficeClass.pRoMiSeBackOfficeConst
Imports BackOfficeClass.DynamicObject
Imports BackOfficeClass.pRoMiSeOnlineConst
Imports System.Math


Partial Public Class CCategory

    ''' <summary>
    ''' Reads the form late-bound, because Request is typed Object. TotalInput is the count of
    ''' numbered field sets (ProductLevelName1, ProductLevelCode1, IPAddress1, ...). LangID is only
    ''' forwarded to SaveAsComputerFromAddShop. The result is "Success", or "Failed : &lt;step
    ''' label&gt; : &lt;exception text&gt;".
    ''' </summary>
    Public Function SaveAsProductLevel(ByVal Request As Object, ByVal TotalInput As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim bCheck As Boolean
        Dim RowCount As Integer
        Dim i As Integer
        Dim s As String = ""
        Dim ProductLevelNameKey As String
        Dim ProductLevelCodeKey As String
        Dim IPAddressKey As String
        Dim IPAddress As String
        Dim NewCompanyID As Integer
        Dim j As Integer
        Dim DocIndex As Integer
        Dim sql As String
        Dim SqlProductLevelName As String
        Dim SqlProductLevelCode As String
        Dim SqlIPAddress As String
        Dim NewPLID As Integer
        Dim objTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim Result As String
        Dim sql1 As String
        Dim sql2 As String
        Dim RFBuilder As StringBuilder

        Dim sql3 As String
        ' Every read and write below, including the DESCRIBE and MAX queries, goes through this
        ' one transaction, so the new IDs and the copied rows are committed or discarded together.
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try

            Dim tblProductLevel As DataTable
            Dim Field As String
            Dim FieldList As String
            Dim InsertFieldList As String
            Dim OriFieldList As String
            Dim CurTime As String
            Dim bCheckProperty As Boolean
            CurTime = DateTimeUtil.CurrentDateTime()

            ' s is a step label only; it is reported in the failure message and never executed.
            s = "Describe ProductLevel Colomn"
            sql = "DESCRIBE ProductLevel"
            tblProductLevel = objDB.List(sql, objCnn, objTrans)
            ' The list starts and ends with a comma so that IndexOf on ",Name," matches whole
            ' column names only. A column called Code would not match ",ProductLevelCode,". These
            ' eight columns are given new values in the insert, and every other column is copied
            ' from the source row.
            OriFieldList = ",ProductLevelID,MasterShop,ShowInReport,MasterShopLink,ProductLevelName,ProductLevelCode,IPAddress,ProductLevelOrder,"
            FieldList = ""
            For j = 0 To tblProductLevel.Rows.Count - 1
                Field = "," & tblProductLevel.Rows(j).Item("Field") & ","
                If OriFieldList.IndexOf(Field) = -1 Then
                    FieldList += "," & tblProductLevel.Rows(j).Item("Field")
                End If
            Next
            ' With extra columns Deleted and Extra, FieldList is ",Deleted,Extra". Here the list
            ' becomes "ProductLevelID,...,ProductLevelOrder,Deleted,Extra", and the next two lines
            ' strip the leading commas. This needs at least one column outside the fixed list,
            ' because Right with a length of -1 raises an error.
            InsertFieldList = Left(OriFieldList, Len(OriFieldList) - 1) & FieldList
            InsertFieldList = Right(InsertFieldList, Len(InsertFieldList) - 1)
            FieldList = Right(FieldList, Len(FieldList) - 1)

            s = "Describe SaleModeProductLevelProperty Colomn"
            sql = "DESCRIBE SaleModeProductLevelProperty"
            Dim tblSaleModeProductLevelProperty As DataTable = objDB.List(sql, objCnn, objTrans)
            Dim OriFieldList_SaleModeProductLevel As String
            Dim FieldList_2 As String
            Dim InsertFieldList_2 As String
            ' Only ProductLevelID is replaced when sale-mode properties are copied; every other
            ' column is carried over, using the same comma-trimming as above.
            OriFieldList_SaleModeProductLevel = ",ProductLevelID,"
            FieldList_2 = ""
            For j = 0 To tblSaleModeProductLevelProperty.Rows.Count - 1
                Field = "," & tblSaleModeProductLevelProperty.Rows(j).Item("Field") & ","
                If OriFieldList_SaleModeProductLevel.IndexOf(Field) = -1 Then
                    FieldList_2 += "," & tblSaleModeProductLevelProperty.Rows(j).Item("Field")
                End If
            Next
            InsertFieldList_2 = Left(OriFieldList_SaleModeProductLevel, Len(OriFieldList_SaleModeProductLevel) - 1) & FieldList_2
            InsertFieldList_2 = Right(InsertFieldList_2, Len(InsertFieldList_2) - 1)
            FieldList_2 = Right(FieldList_2, Len(FieldList_2) - 1)

            s = "Get Max ProductLevelID"
            ' Computed once; later shops in the same call take consecutive IDs via the increment
            ' at the end of each created row. An empty ProductLevel table gives NULL, and the
            ' Integer assignment then fails.
            sql = "select MAX(ProductLevelID)+1 AS MaxID from ProductLevel"
            Dim tblProductLevelID As DataTable = objDB.List(sql, objCnn, objTrans)
            NewPLID = tblProductLevelID.Rows(0).Item("MaxID")

            s = "Get Max Order For ProductLevel"
            sql = "select MAX(ProductLevelOrder) AS MaxOrder from ProductLevel"
            Dim tblMaxOrder As DataTable = objDB.List(sql, objCnn, objTrans)
            ' Each created shop takes an order 5 above the previous one. A maximum of 40 gives 45
            ' for the first new shop and 50 for the second.
            Dim MaxProductLevelOrder As Integer = tblMaxOrder.Rows(0).Item("MaxOrder")

            SqlProductLevelName = ""
            SqlProductLevelCode = ""
            SqlIPAddress = ""
            IPAddress = ""
            Dim LenProductLevel As Integer = 0
            Dim LenCashRegister As Integer = 0
            Dim MasterShopLink As Integer = 0

            s = "Check And Get Master Shop"
            ' CInt makes a non-numeric form value throw here, and the error is reported under this
            ' step's label.
            sql = "select * from ProductLevel where ProductLevelID=" & CInt(Request.Form("ProductLevelID").ToString()).ToString()
            Dim tblData As DataTable = objDB.List(sql, objCnn, objTrans)
            If tblData.Rows.Count > 0 Then
                '/*edit on 12/11/08 fix bug Invalid length parameter passing to the substring function.*/

                LenProductLevel = Len(tblData.Rows(0)("ProductLevelCode"))

                ' A positive MasterShop on the source becomes the MasterShopLink of every new shop
                ' and selects the sibling shops used below.
                If tblData.Rows(0)("MasterShop") > 0 Then
                    MasterShopLink = tblData.Rows(0)("MasterShop")
                End If

            End If

            Dim ProductLevelID As Integer = CInt(Request.Form("ProductLevelID").ToString())
            ' Comma-separated ID list used in the IN clauses that copy staff, promotion, reward,
            ' redeem and survey links. With source 7 and non-deleted siblings 9 and 12 it becomes
            ' "7, 9, 12".
            Dim NewShopLink As String = ProductLevelID
            If Not MasterShopLink = 0 Then
                s = "Get Shop For MasterShopLink = " & MasterShopLink
                sql2 = "Select ProductLevelID From ProductLevel Where Deleted = 0 AND MasterShopLink = " & MasterShopLink
                tblData = objDB.List(sql2, objCnn, objTrans)
                For i = 0 To tblData.Rows.Count - 1
                    NewShopLink &= ", " & tblData.Rows(i).Item("ProductLevelID")
                    ' The check runs after appending, so at most 52 sibling IDs (i = 0 to 51) are
                    ' added.
                    If i > 50 Then Exit For
                Next
            End If

            s = "Get Property 20"
            ' Program type 2, property 20 decides whether staff permissions are copied. Only a
            ' stored value of 1 sets bCheckProperty, which skips that copy; a missing row or any
            ' other value leaves it False.
            sql2 = "Select PropertyValue From ProgramPropertyValue Where ProgramTypeID = 2 AND PropertyID = 20 "
            tblData = objDB.List(sql2, objCnn, objTrans)
            If tblData.Rows.Count = 0 Then
                bCheckProperty = False
            Else
                If tblData.Rows(0).Item("PropertyValue") = 1 Then
                    bCheckProperty = True
                Else
                    bCheckProperty = False
                End If
            End If
            ' Rows with a blank name are skipped and do not consume an ID or an order number.
            For i = 1 To TotalInput
                '*edit on 12/11/08 fix unable to save as from second record*/
                ProductLevelNameKey = "ProductLevelName" & i.ToString()
                ProductLevelCodeKey = "ProductLevelCode" & i.ToString()
                IPAddressKey = "IPAddress" & i.ToString()

                If (Trim(Request.Form(ProductLevelNameKey)) <> "") Then
                    MaxProductLevelOrder = MaxProductLevelOrder + 5
                    ' Insert-select copies the source row. The fixed columns, in InsertFieldList
                    ' order, get the new ID, MasterShop 0, ShowInReport 1, the source's master
                    ' link, the three parameters and the new order. The remaining columns keep the
                    ' source values.
                    sql = "insert into ProductLevel (" & InsertFieldList & ") Select " & NewPLID.ToString() & ",0,1," & MasterShopLink.ToString() & ",@ProductLevelName,@ProductLevelCode,@IPAddress," & MaxProductLevelOrder.ToString() & "," & FieldList & " from ProductLevel where ProductLevelID=" & ProductLevelID.ToString()
                    ' Copies only province and VAT from the source company profile, keyed by the
                    ' same ID as the shop.
                    sql2 = "insert into CompanyProfile (CompanyID,CompanyProvince,CompanyVAT,InsertDate,UpdateDate) Select " & NewPLID.ToString() & ",CompanyProvince,CompanyVAT," & CurTime & "," & CurTime & " from CompanyProfile where CompanyID=" & ProductLevelID.ToString()

                    s = "Insert ProductLevel"
                    Using cmdProductLevel As New MySqlCommand(sql, objCnn, objTrans)
                        ' FormValueText turns a missing key into "", so no parameter is given
                        ' Nothing.
                        cmdProductLevel.Parameters.AddWithValue("@ProductLevelName", FormValueText(Request, ProductLevelNameKey))
                        cmdProductLevel.Parameters.AddWithValue("@ProductLevelCode", FormValueText(Request, ProductLevelCodeKey))
                        cmdProductLevel.Parameters.AddWithValue("@IPAddress", FormValueText(Request, IPAddressKey))
                        cmdProductLevel.ExecuteNonQuery()
                    End Using
                    s = "Insert CompanyProfile"
                    objDB.sqlExecute(sql2, objCnn, objTrans)

                    s = "Update DocumentType "
                    ' These helpers receive the open transaction, so a later failure in this
                    ' iteration also discards their work through the rollback.
                    UpdateDocType(1, NewPLID, "", objCnn, objTrans)
                    AddInventoryView(NewPLID, 1, objCnn, objTrans)
                    AddInventoryView(NewPLID, NewPLID, objCnn, objTrans)
                    AddInventoryView(1, NewPLID, objCnn, objTrans)
                    If bCheckProperty = False Then
                        ' Only runs when property 20 is not 1. Each role holding permission item
                        ' 15053 gets one access row and view rows with ViewType 1, 2 and 3 for the
                        ' new shop.
                        sql = "select * from staffpermission where PermissionItemID=15053"

                        Dim tblStaffPermission As DataTable = objDB.List(sql, objCnn, objTrans)
                        Dim k As Integer
                        For k = 0 To tblStaffPermission.Rows.Count - 1

                            s = "Delete StaffRoleAccess/ View/ Access Inventory"
                            ' Deleting before inserting keeps one row per role and shop, even if
                            ' rows already exist for the reused ID.
                            sql = "DELETE FROM StaffRoleAccessInventory WHERE StaffRoleID=" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & " AND ProductLevelID=" & NewPLID.ToString()
                            objDB.sqlExecute(sql, objCnn, objTrans)

                            sql = "DELETE FROM StaffRoleViewInventory WHERE StaffRoleID=" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & " AND ProductLevelID=" & NewPLID.ToString()
                            objDB.sqlExecute(sql, objCnn, objTrans)

                            sql = "INSERT INTO StaffRoleAccessInventory (StaffRoleID,ProductLevelID) VALUES (" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & "," & NewPLID.ToString() & ")"
                            objDB.sqlExecute(sql, objCnn, objTrans)

                            sql = "INSERT INTO StaffRoleViewInventory (StaffRoleID,ProductLevelID,ViewType) VALUES (" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & "," & NewPLID.ToString() & ",1)"
                            objDB.sqlExecute(sql, objCnn, objTrans)
                            sql = "INSERT INTO StaffRoleViewInventory (StaffRoleID,ProductLevelID,ViewType) VALUES (" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & "," & NewPLID.ToString() & ",2)"
                            objDB.sqlExecute(sql, objCnn, objTrans)
                            sql = "INSERT INTO StaffRoleViewInventory (StaffRoleID,ProductLevelID,ViewType) VALUES (" & tblStaffPermission.Rows(k)("StaffRoleID").ToString & "," & NewPLID.ToString() & ",3)"
                            objDB.sqlExecute(sql, objCnn, objTrans)
                        Next

                        s = "Delete/ Insert StaffAccess"
                        sql = "Delete From StaffAccess Where ProductLevelID = " & NewPLID
                        objDB.sqlExecute(sql, objCnn, objTrans)
                        ' Gives the new shop every role that has access to the source or any of
                        ' its siblings, with DISTINCT collapsing a role shared by several of them.
                        sql = "Insert INTO StaffAccess(StaffRoleID, ProductLevelID) Select Distinct StaffRoleID, " & NewPLID & " From StaffAccess Where ProductLevelID IN (" & NewShopLink & ")  "
                        objDB.sqlExecute(sql, objCnn, objTrans)

                        s = "Delete/ Insert StaffShopData"
                        sql = "Delete From StaffShopData Where ProductLevelID = " & NewPLID
                        objDB.sqlExecute(sql, objCnn, objTrans)
                        sql = "Insert INTO StaffShopData(StaffID, ProductLevelID) Select Distinct StaffID, " & NewPLID & " From StaffShopData Where ProductLevelID IN (" & NewShopLink & ")  "
                        objDB.sqlExecute(sql, objCnn, objTrans)
                    End If


                    s = "Insert ProductRegion"
                    ' A region is created only if none exists for the new ID. Its RegionID equals
                    ' the shop ID, and its name and IP connection reuse the shop's form values.
                    sql1 = "select * from ProductRegion where ProductLevelID=" & NewPLID.ToString()
                    Dim tblProductLevel1 As DataTable = objDB.List(sql1, objCnn, objTrans)
                    If tblProductLevel1.Rows.Count = 0 Then
                        sql1 = "INSERT Into ProductRegion (RegionID,ProductLevelID,RegionName,IP_Connection,AutoSend) Values (" & NewPLID.ToString() & "," & NewPLID.ToString() & ",@RegionName,@IPConnection,1)"
                        Using cmdRegion As New MySqlCommand(sql1, objCnn, objTrans)
                            cmdRegion.Parameters.AddWithValue("@RegionName", FormValueText(Request, ProductLevelNameKey))
                            cmdRegion.Parameters.AddWithValue("@IPConnection", FormValueText(Request, IPAddressKey))
                            cmdRegion.ExecuteNonQuery()
                        End Using
                    End If

                    s = "Insert SaleModeProductLevel Property"
                    ' Delete-then-copy, so the new shop ends with exactly the source's sale-mode
                    ' property rows.
                    sql1 = "Delete From SaleModeProductLevelProperty Where ProductLevelID = " & NewPLID
                    objDB.sqlExecute(sql1, objCnn, objTrans)
                    sql1 = "insert into SaleModeProductLevelProperty (" & InsertFieldList_2 & ") Select " & NewPLID.ToString() & "," & FieldList_2 & " from SaleModeProductLevelProperty Where ProductLevelID=" & ProductLevelID.ToString()
                    objDB.sqlExecute(sql1, objCnn, objTrans)

                    s = "Delete/ Insert Shop ProgramPropertyValue"
                    CopyProgramPropertyValueToNewKeyID(objCnn, objTrans, 2, Request.Form("ProductLevelID").ToString(), NewPLID)
                    s = "Update Extra Shop Info"
                    UpdateExtraShopInfo(NewPLID, Request, objCnn, objTrans)

                    s = "Insert Receipt Header/ Footer"
                    ' From here on the new shop ID is referred to as NewRFShopID; it equals
                    ' NewPLID until the increment at the end of the iteration.
                    Dim NewRFShopID As Integer = NewPLID
                    sql = "Select * from ReceiptHeaderFooter Where ProductLevelID=" & ProductLevelID.ToString() & " AND LineType IN (Select LineType From ReceiptHeaderFooterDescription " & _
                          "          Where ((AutoGen = 1 AND Deleted = 0) OR (LineType IN (0, 1, 2)))) "
                    Dim tblRFsource As DataTable = objDB.List(sql, objCnn, objTrans)

                    ' IDs are assigned in code from the table maximum. An empty table or a NULL
                    ' maximum starts at 1; a maximum of 120 starts at 121.
                    sql = "select MAX(ID) AS MaxID from ReceiptHeaderFooter"
                    Dim tblRF As DataTable = objDB.List(sql, objCnn, objTrans)
                    Dim NewRFID As Integer
                    If tblRF.Rows.Count = 0 Then
                        NewRFID = 1
                    Else
                        If IsDBNull(tblRF.Rows(0)("MaxID")) Then
                            NewRFID = 1
                        Else
                            NewRFID = tblRF.Rows(0)("MaxID") + 1
                        End If
                    End If

                    RFBuilder = New StringBuilder
                    ' The loop runs one step past the last row. On that extra pass, where j equals
                    ' the row count, the builder is flushed as one multi-row INSERT and the loop
                    ' exits before reading a row.
                    For j = 0 To tblRFsource.Rows.Count
                        If j = 0 Then
                            bCheck = False
                        ElseIf j = tblRFsource.Rows.Count Then
                            bCheck = True
                        ElseIf RowCount > 500 Then
                            bCheck = True
                        Else
                            bCheck = False
                        End If
                        If bCheck = True Then
                            '/* add for Checking error on 04/05/07 ("");*/
                            sql3 = CStr(RFBuilder.ToString())
                            ' With no source lines the builder is empty and no INSERT is issued.
                            If sql3 <> "" Then
                                sql3 = "INSERT INTO ReceiptHeaderFooter(ID,TextInLine,LineType,LineOrder,ProductLevelID) " & _
                                 "VALUES " & Mid(sql3, 1, Len(sql3) - 2)
                                objDB.sqlExecute(sql3, objCnn, objTrans)
                            End If
                            RowCount = 0
                            RFBuilder = New StringBuilder
                        End If
                        If j = tblRFsource.Rows.Count Then Exit For
                        ' NULL text is replaced with "" so ReplaceSuitableStringForSQL always
                        ' receives a string.
                        If IsDBNull(tblRFsource.Rows(j).Item("TextInLine")) Then tblRFsource.Rows(j).Item("TextInLine") = ""
                        ' Each line gets the next consecutive ID. Three source lines with a start
                        ' of 121 get IDs 121, 122 and 123, all assigned to the new shop.
                        sql3 = "(" & NewRFID & ", '" & ReplaceSuitableStringForSQL(tblRFsource.Rows(j).Item("TextInLine")) & "', " & _
                            tblRFsource.Rows(j).Item("LineType") & ", " & tblRFsource.Rows(j).Item("LineOrder") & ", " & NewRFShopID & "), "
                        RFBuilder.Append(sql3)
                        NewRFID = NewRFID + 1
                    Next

                    s = "Insert Promotion ShopLink"
                    ' Each link table below is cleared for the new shop first. It then receives
                    ' the distinct groups linked to any shop in NewShopLink, but only where the
                    ' joined setting row has Deleted = 0.
                    sql = "delete from promotionshoplink where ShopID=" & NewRFShopID
                    objDB.sqlExecute(sql, objCnn, objTrans)
                    sql = "Insert INTO promotionshoplink (PriceGroupID,ShopID) Select Distinct ps.PriceGroupID, " & NewRFShopID & " From PromotionPriceGroup pg, PromotionShopLink ps Where pg.Deleted=0 AND pg.PriceGroupID = ps.PriceGroupID AND ps.ShopID IN (" & NewShopLink & ") "
                    objDB.sqlExecute(sql, objCnn, objTrans)

                    s = "Insert Reward ShopLink"
                    sql = "Delete From RewardPointShopLink Where ShopID = " & NewRFShopID
                    objDB.sqlExecute(sql, objCnn, objTrans)
                    sql = "INSERT INTO RewardPointShopLink(RewardSettingID, ShopID) Select Distinct rs.RewardSettingID, " & NewRFShopID & " From RewardPointSetting rw, RewardPointShopLink rs Where rw.Deleted = 0 AND rw.RewardSettingID = rs.RewardSettingID AND rs.ShopID IN (" & NewShopLink & ") "
                    objDB.sqlExecute(sql, objCnn, objTrans)

                    s = "Insert Redeem ShopLink"
                    sql = "Delete From RedeemPointShopLink Where ShopID = " & NewRFShopID
                    objDB.sqlExecute(sql, objCnn, objTrans)
                    sql = "INSERT INTO RedeemPointShopLink(RedeemID, ShopID) Select Distinct rp.RedeemID, " & NewRFShopID & " From RedeemPointSetting rp, RedeemPointShopLink rs Where rp.Deleted = 0 AND rp.RedeemID = rs.RedeemID AND rs.ShopID IN (" & NewShopLink & ") "
                    objDB.sqlExecute(sql, objCnn, objTrans)

                    s = "Insert QRSurveyShopLink"
                    ' Skipped when the survey table is absent from the database.
                    If IsTableExist(objDB, objCnn, objTrans, "QRSurvey_ShopLink") = True Then
                        sql = "Delete From QRSurvey_ShopLink Where ProductLevelID = " & NewRFShopID
                        objDB.sqlExecute(sql, objCnn, objTrans)
                        sql = "INSERT INTO QRSurvey_ShopLink(SettingID, ProductLevelID) Select Distinct SettingID, " & NewRFShopID & " From QRSurvey_ShopLink Where ProductLevelID IN (" & NewShopLink & ") "
                        objDB.sqlExecute(sql, objCnn, objTrans)
                    End If

                    s = "Insert KDSSaleMode/ ProductSetting"
                    Dim StrKeyArray As String() = {"ProductLevelID"}
                    Dim tblSource As String

                    tblSource = "KDS_SaleModePropertySetting"
                    sql = "Delete From " & tblSource & " Where ProductLevelID = " & NewRFShopID
                    ' The returned column list serves as both insert and select columns, while
                    ' ProductLevelID is supplied separately as the new shop ID. Only rows of the
                    ' source shop itself are copied, not those of its siblings.
                    sql = GenerateAllColumnSQL(objDB, objCnn, objTrans, tblSource, StrKeyArray, bCheck)
                    sql = "INSERT INTO " & tblSource & "(" & sql & ", ProductLevelID) Select " & sql & ", " & NewRFShopID & " From " & tblSource & " Where ProductLevelID IN (" & ProductLevelID.ToString() & ") "
                    objDB.sqlExecute(sql, objCnn, objTrans)

                    tblSource = "KDS_ProductSetting"
                    sql = "Delete From " & tblSource & " Where ProductLevelID = " & NewRFShopID
                    StrKeyArray = New String() {"ProductLevelID"}
                    sql = GenerateAllColumnSQL(objDB, objCnn, objTrans, tblSource, StrKeyArray, bCheck)
                    sql = "INSERT INTO " & tblSource & "(" & sql & ", ProductLevelID) Select " & sql & ", " & NewRFShopID & " From " & tblSource & " Where ProductLevelID IN (" & ProductLevelID.ToString() & ") "
                    objDB.sqlExecute(sql, objCnn, objTrans)

                    s = "Create ComputerName From Master"
                    ' Each non-deleted computer with access to the source shop is cloned for the
                    ' new shop.
                    sql = "Select a.ComputerID from ComputerName a, ComputerAccess b Where a.ComputerID=b.ComputerID AND b.ProductLevelID=" & ProductLevelID.ToString() & " AND a.Deleted=0 "

                    Dim tblData1 As DataTable = objDB.List(sql, objCnn, objTrans)
                    Dim tblData2 As DataTable
                    For j = 0 To tblData1.Rows.Count - 1
                        ' Re-read on every pass so each clone is numbered from the table as it
                        ' stands after earlier iterations in this transaction. A NULL maximum
                        ' fails IsNumeric and gives 1.
                        sql = "select MAX(ComputerID) AS MaxID from ComputerName"

                        tblData2 = objDB.List(sql, objCnn, objTrans)
                        If IsNumeric(tblData2.Rows(0)("MaxID")) Then
                            NewCompanyID = tblData2.Rows(0)("MaxID") + 1
                        Else
                            NewCompanyID = 1
                        End If
                        Dim ComputerID As Integer = CInt(tblData1.Rows(j)("ComputerID"))

                        ' Reads back the code just written by the ProductLevel insert. This code
                        ' becomes the new prefix of the cloned document headers.
                        sql = "select * from ProductLevel where ProductLevelID=" & NewRFShopID.ToString()
                        Dim tblShop As DataTable = objDB.List(sql, objCnn, objTrans)
                        Dim ShopCode As String = ""
                        If tblShop.Rows.Count > 0 Then
                            ShopCode = tblShop.Rows(0).Item("ProductLevelCode")
                        End If
                        ' Strips the source code's length from the front of each header. With
                        ' source code "BK01" and header "BK01INV" this gives "INV", which becomes
                        ' "BK02INV" below for new code "BK02".
                        sql = "Select DocumentTypeID, RIGHT(DocumentTypeHeader,CHAR_LENGTH(DocumentTypeHeader)-" & LenProductLevel.ToString() & ") As DocHeader From DocumentType where ComputerID=" & ComputerID.ToString() & " AND DocumentTypeID IN (8,11,33,61) AND LangID=1"

                        Dim tblDocType As DataTable = objDB.List(sql, objCnn, objTrans)
                        ' Reset per computer so a document type missing on this computer does not
                        ' inherit the previous computer's header.
                        SqlProductLevelName = ""
                        SqlProductLevelCode = ""
                        SqlIPAddress = ""
                        IPAddress = ""
                        For DocIndex = 0 To tblDocType.Rows.Count - 1
                            If IsDBNull(tblDocType.Rows(DocIndex)("DocHeader")) Then tblDocType.Rows(DocIndex)("DocHeader") = ""
                            '/*edit on 12/11/08 fix wrong sale/ quotation number<2008.11.12>*/
                            tblDocType.Rows(DocIndex)("DocHeader") = ShopCode & tblDocType.Rows(DocIndex)("DocHeader")

                            ' These four variables carry the headers of document types 8, 11, 33
                            ' and 61 in that order. They are passed positionally to
                            ' SaveAsComputerFromAddShop.
                            Select Case tblDocType.Rows(DocIndex)("DocumentTypeID")
                                Case 8
                                    SqlProductLevelName = tblDocType.Rows(DocIndex)("DocHeader")
                                Case 11
                                    SqlProductLevelCode = tblDocType.Rows(DocIndex)("DocHeader")
                                Case 33
                                    SqlIPAddress = tblDocType.Rows(DocIndex)("DocHeader")
                                Case 61
                                    IPAddress = tblDocType.Rows(DocIndex)("DocHeader")
                            End Select
                        Next

                        s = "Save As Computer From Add Shop"
                        SaveAsComputerFromAddShop(NewCompanyID, CInt(tblData1.Rows(j)("ComputerID")), NewRFShopID, SqlProductLevelName, SqlProductLevelCode, SqlIPAddress, IPAddress, LangID, objCnn, objTrans)

                        s = "Delete/ Add ComputerAccess"
                        ' Access rows for the cloned computer are removed and then added again,
                        ' tying it to the new shop.
                        getProp.DelComputerAccess(NewCompanyID, NewRFShopID, objCnn, objTrans)
                        getProp.AddComputerAccess(NewCompanyID, NewRFShopID, objCnn, objTrans)
                    Next

                    ' Advances to the next ID only after a row was actually created.
                    NewPLID = NewPLID + 1
                End If
            Next
            ' A single commit covers all created shops. Any exception in any iteration rolls back
            ' every one of them.
            objTrans.Commit()
            Return "Success"
        Catch ex As Exception
            objTrans.Rollback()
            ' The caller has to test for the exact text "Success"; failures return this string
            ' instead of throwing.
            Result = "Failed : " & s & " : " & ex.ToString()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Late-bound form lookup that returns "" for a missing key and otherwise the value's text.
    ''' </summary>
    Private Shared Function FormValueText(ByVal Request As Object, ByVal Key As String) As String
        Dim Value As Object = Request.Form(Key)
        If Value Is Nothing Then Return ""
        Return Value.ToString()
    End Function

End Class
