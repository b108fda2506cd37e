' Reads and writes product price rows, per-branch component price overrides and per-shop licence
' data through objDB on a MySQL connection the caller supplies. The three UpdateProductPrice
' overloads narrow down to parallel arrays of sale modes and prices and end in AUDUpdatePrice.
' That call takes its start date and row ID from the product's open-ended sale-mode-1 main price
' row. PriceComponentByBranch lists the shops under one master and their override rows, and
' PriceComponentByBranchUpdate rebuilds those overrides from posted form fields. CheckShopLicense
' adds the licence columns and gives shops a UUID and device code. GetShopLicense and
' ShopLicense_Update read and write those columns, so CheckShopLicense has to run first on a
' database that lacks them.
Imports System.Text
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeLanguage.CLanguage
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.GlobalFunctions.MyDateTime
Imports POSMySQL.My.Resources


Partial Public Class CCategory

#Region "Product & Country"

    ''' <summary>
    ''' Each argument above zero adds one AND filter, so all zeros list every ProductPrice row
    ''' ordered by price. A MainPrice above zero does not filter on MainPrice; it keeps only rows
    ''' whose ToDate is 9999-01-01. For example, (5, 0, 0, 1) gives "WHERE 0=0  AND ProductID=5 AND
    ''' ToDate = { d '9999-01-01' }".
    ''' </summary>
    Function GetProductPriceInfo(ByVal ProductID As Integer, ByVal SaleMode As Integer, ByVal ProductPriceID As Integer, ByVal MainPrice As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim SQL As String
        Dim sqlAdd As String = ""
        If ProductID > 0 And IsNumeric(ProductID) Then
            sqlAdd &= " AND ProductID=" & ProductID.ToString
        End If
        If SaleMode > 0 And IsNumeric(ProductID) Then
            sqlAdd &= " AND SaleMode=" & SaleMode.ToString
        End If
        If ProductPriceID > 0 And IsNumeric(ProductPriceID) Then
            sqlAdd &= " AND ProductPriceID=" & ProductPriceID.ToString
        End If
        If MainPrice > 0 And IsNumeric(ProductID) Then
            sqlAdd &= " AND ToDate = { d '9999-01-01' }"
        End If
        ' The 0=0 term lets every optional filter begin with AND, whichever ones were added.
        SQL = "SELECT * FROM ProductPrice WHERE 0=0 " & sqlAdd & " ORDER BY ProductPrice"
        Return objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' The delete is always limited to this ProductID and to rows ending 9999-01-01. MainPrice and
    ''' SaleMode narrow it only when above zero, so passing zeros removes every open-ended row of
    ''' the product. "Success" is returned without checking the affected rows, and an exception from
    ''' sqlExecute reaches the caller.
    ''' </summary>
    Function DelProductPrice(ByVal ProductID As Integer, ByVal SaleMode As Integer, ByVal MainPrice As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim sqlAdd As String = ""
        If MainPrice > 0 Then
            sqlAdd = sqlAdd & " AND MainPrice=" & MainPrice.ToString
        End If
        If SaleMode > 0 Then
            sqlAdd = sqlAdd & " AND SaleMode=" & SaleMode.ToString
        End If
        objDB.sqlExecute("DELETE FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " AND ToDate = { d '9999-01-01' } " & sqlAdd, objCnn)
        Return "Success"
    End Function

    ''' <summary>
    ''' Shorthand that writes the price for sale mode 1.
    ''' </summary>
    Function UpdateProductPrice(ByVal ProductID As Integer, ByVal ProductPrice As Decimal, ByVal PrepaidPrice As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Return UpdateProductPrice(ProductID, 1, ProductPrice, PrepaidPrice, objCnn)
    End Function

    ''' <summary>
    ''' Wraps the single mode and price in one-element arrays so that both overloads share the array
    ''' path; the Decimal price is stored as text.
    ''' </summary>
    Function UpdateProductPrice(ByVal ProductID As Integer, ByVal SaleMode As Integer, ByVal ProductPrice As Decimal, ByVal PrepaidPrice As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim saleModeID(0) As Integer
        Dim saleModePrice(0) As String
        saleModeID(0) = SaleMode
        saleModePrice(0) = ProductPrice

        Return UpdateProductPrice(ProductID, saleModeID, saleModePrice, PrepaidPrice, objCnn)

    End Function


    ''' <summary>
    ''' Looks up the open-ended main price row of sale mode 1 whichever modes are being written, so
    ''' every mode shares its FromDate and ProductPriceID. Without that row, the start falls back to
    ''' PriceBeginDate and the ID to 0. saleModeID(i) pairs with saleModePrice(i).
    ''' </summary>
    Function UpdateProductPrice(ByVal ProductID As Integer, ByVal saleModeID() As Integer, saleModePrice() As String, ByVal PrepaidPrice As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String


        Dim SQL As String = "SELECT * FROM ProductPrice WHERE ProductID=" & ProductID & " AND SaleMode = 1" & " AND MainPrice = 1 AND ToDate = " & PriceEndDate
        Dim dtt As DataTable = objDB.List(SQL, objCnn)
        Dim FromDate As String
        Dim ProductPriceID As Integer
        If dtt.Rows.Count = 0 Then
            FromDate = PriceBeginDate
            ProductPriceID = 0
        Else
            FromDate = FormatDateForMySQL(dtt.Rows(0).Item("FromDate"))
            ProductPriceID = dtt.Rows(0).Item("ProductPriceID")
        End If
        Dim ToDate As String = Me.PriceEndDate

        ' FromDate fills two argument positions here, and the last text argument is empty.
        Return AUDUpdatePrice(saleModeID, ProductPriceID, ProductID, saleModePrice, PrepaidPrice, FromDate, FromDate, ToDate, "", objCnn)

    End Function


    ''' <summary>
    '''用在批次更新價格
    ''' </summary>
    Function UpdateProductPrice_Old(ByVal ProductID As Integer, ByVal SaleMode As Integer, ByVal ProductPrice As Decimal, ByVal PrepaidPrice As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dt As DataTable
        Dim PrepaidPriceStr As String
        Dim PrepaidPriceChgAddSQL As String

        ' Blank prepaid text is written as 0; otherwise ToSafeSqlNumber parses it with the
        ' invariant culture, so "12.5" stays 12.5 and unparsable text becomes 0.
        If Trim(PrepaidPrice) = "" Then
            PrepaidPriceStr = "0"
            PrepaidPriceChgAddSQL = ",PrepaidPrice=0"
        Else
            PrepaidPriceStr = ToSafeSqlNumber(PrepaidPrice)
            PrepaidPriceChgAddSQL = ",PrepaidPrice=" & ToSafeSqlNumber(PrepaidPrice)
        End If
        Dim FromDate As String
        Dim SQL As String = "SELECT * FROM ProductPrice WHERE ProductID=" & ProductID & " AND SaleMode=" & SaleMode _
        & " AND MainPrice = 1 AND ToDate = " & PriceEndDate
        dt = objDB.List(SQL, objCnn)
        ' With no open-ended main row for this mode, one is inserted later. For modes other than
        ' 1, its FromDate is copied from the sale-mode-1 row when that row exists, so the modes
        ' start on the same date.
        If dt.Rows.Count = 0 Then
            If SaleMode = 1 Then
                FromDate = PriceBeginDate
            Else
                SQL = "SELECT * FROM ProductPrice WHERE ProductID=" & ProductID & " AND SaleMode = 1" & " AND MainPrice = 1 AND ToDate = " & PriceEndDate
                Dim dtt As DataTable = objDB.List(SQL, objCnn)
                If dtt.Rows.Count = 0 Then
                    FromDate = PriceBeginDate
                Else
                    FromDate = FormatDateForMySQL(dtt.Rows(0).Item("FromDate"))
                End If
            End If
        Else
            FromDate = PriceBeginDate
        End If

        Dim ProductPriceID As Integer
        If dt.Rows.Count = 0 Then
            ' The new row takes its ID from GetInsertPriceID for this product, has MainPrice=1 and
            ' ends at PriceEndDate, so the ToDate lookups above find it next time.
            ProductPriceID = GetInsertPriceID(ProductID, objCnn)
            SQL = "INSERT INTO ProductPrice (ProductPriceID,ProductID,SaleMode,ProductPrice,MainPrice,PrepaidPrice,FromDate,ToDate) Values (" & ProductPriceID & "," & ProductID & "," & SaleMode & "," & ProductPrice & ",1," & PrepaidPriceStr & "," & FromDate & "," & PriceEndDate & ")"
        Else
            ' The update is keyed by the row ID found above plus product and sale mode, and it
            ' changes only the price and prepaid price, leaving both dates as they are.
            SQL = "UPDATE ProductPrice SET ProductPrice=" & ProductPrice & PrepaidPriceChgAddSQL _
                      & " WHERE ProductPriceID=" & dt.Rows(0).Item("ProductPriceID") & " AND ProductID=" & ProductID & " AND " & " SaleMode=" & SaleMode
        End If

        Dim ResultStr As String
        ' Failures do not throw: the exception text is returned in place of "Success", so callers
        ' must compare the string.
        Try
            objDB.sqlExecute(SQL, objCnn)
            ResultStr = "Success"
        Catch ex As Exception
            ResultStr = ex.ToString
        End Try
        Return ResultStr
    End Function

    ''' <summary>
    ''' Reads the MasterShop of ShopID and lists the non-deleted ProductLevel rows whose
    ''' MasterShopLink equals it into ShopData. Their IDs, joined by commas, go to ShopIDL and bound
    ''' the override query whose rows fill ProductShopData. Group, product and material filters
    ''' apply only when non-zero. For example, shops 3 and 7 give ShopIDL "3,7".
    ''' </summary>
    Function PriceComponentByBranch(ByRef ShopData As DataTable, ByRef ProductShopData As DataTable, ByRef ShopIDL As String, ByVal ShopID As Integer, ByVal PGroupID As Integer, ByVal ProductID As Integer, ByVal SubProductID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim sqlAdd As String = ""

        If PGroupID <> 0 Then
            sqlAdd = sqlAdd & " AND PGroupID=" & PGroupID.ToString
        End If
        If ProductID <> 0 Then
            sqlAdd = sqlAdd & " AND ProductID=" & ProductID.ToString
        End If
        If SubProductID <> 0 Then
            sqlAdd = sqlAdd & " AND MaterialID=" & SubProductID.ToString
        End If
        Dim ParentData As DataTable = objDB.List("select MasterShop from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        ' When ShopID has no ProductLevel row, 0 is used as the master link.
        Dim noParentID As Integer = 0
        If ParentData.Rows.Count > 0 Then
            noParentID = CInt(ParentData.Rows(0).Item("MasterShop"))
        End If
        Dim SQL As String = "Select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName From ProductLevel Where Deleted=0 AND MasterShopLink=" & noParentID.ToString & " Order by ProductLevelOrder, ProductLevelCode"
        ShopData = objDB.List(SQL, objCnn)
        Dim sbSubShop As New StringBuilder()
        ' A comma goes before every ID except the first, so the list has no leading or trailing
        ' separator.
        For mm As Integer = 0 To ShopData.Rows.Count - 1
            If mm = 0 Then
                sbSubShop = sbSubShop.Append(ShopData.Rows(mm).Item("ProductLevelID").ToString)
            Else
                sbSubShop = sbSubShop.Append("," & ShopData.Rows(mm).Item("ProductLevelID").ToString)
            End If

        Next
        Dim subShopList As String = ""
        subShopList = sbSubShop.ToString

        Dim sbSubShop2 As New StringBuilder()

        ' With no shops the list is empty, and "IN ()" is not valid MySQL, so "0" is used in its
        ' place.
        SQL = "Select * from ProductComponentOverwrite Where ProductLevelID IN (" & If(subShopList = "", "0", subShopList) & ") " & sqlAdd
        ProductShopData = objDB.List(SQL, objCnn)
        ShopIDL = subShopList
        Return "Success"
    End Function
    ''' <summary>
    ''' A sale mode of 0 means every sale mode.
    ''' </summary>
    Function PriceComponentByBranchUpdate(ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Return PriceComponentByBranchUpdate(Request, 0, objCnn)
    End Function

    ''' <summary>
    ''' For each sale mode, all override rows of the product, group and material are deleted, then
    ''' one row is recreated for each posted shop whose numeric price differs from the base price. A
    ''' shop posting the base price is left with no override. The late-bound Request needs Form and
    ''' QueryString, and ToString throws if the ProductID, SubProductID or PGroupID query value is
    ''' missing.
    ''' </summary>
    Function PriceComponentByBranchUpdate(ByVal Request As Object, ByVal onlySaleMode As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim AllKeys As String()
        Dim nvc As System.Collections.Specialized.NameValueCollection
        nvc = Request.Form
        AllKeys = nvc.AllKeys
        Dim SQL As String
        Dim Value_Field As String = ""
        Dim ChangeDate As String = DateTimeUtil.CurrentDateTime
        Dim PriceOri, ShopPrice As Decimal
        Dim aData, SaleModeData As DataTable
        Dim shop, smm As Integer
        Dim chushop As String
        Dim ShopIDArray() As String
        Dim dt2 As DataTable

        Dim ProductID, PGroupID, SubProductID As String

        ' Without ShopIDList the shop loop runs zero times, and the call only deletes overrides
        ' and stamps the product.
        If Request.Form("ShopIDList") IsNot Nothing Then
            ShopIDArray = Request.Form("ShopIDList").Split(","c)
        Else
            ReDim ShopIDArray(-1)
        End If

        ' For columns A and B this builds ",A,B". It serves as both the insert column list after
        ' ProductLevelID and the select list, so ProductComponentOverwrite must carry every
        ' ProductComponent column.
        dt2 = objDB.List("DESCRIBE ProductComponent", objCnn)
        Value_Field = ""
        For shop = 0 To dt2.Rows.Count - 1
            Value_Field += ("," + dt2.Rows(shop).Item("Field"))
        Next

        ' ToSafeSqlID turns non-integer text into "0", which matches no real row.
        ProductID = ToSafeSqlID(Request.QueryString("ProductID").ToString)
        SubProductID = ToSafeSqlID(Request.QueryString("SubProductID").ToString)
        PGroupID = ToSafeSqlID(Request.QueryString("PGroupID").ToString)

        If onlySaleMode <> 0 Then
            SaleModeData = POSDBSQLFront.POSUtilSQL.GetSaleModeData(objDB, objCnn, onlySaleMode)
        Else
            SaleModeData = POSDBSQLFront.POSUtilSQL.ListAllSaleMode(objDB, objCnn)
        End If

        For smm = 0 To SaleModeData.Rows.Count - 1

            SQL = "Select * FROM ProductComponent" & " WHERE" & " ProductID=" & ProductID & " AND PGroupID=" & PGroupID & " AND " & " MaterialID=" & SubProductID & " AND SaleMode=" & SaleModeData.Rows(smm).Item("SaleModeID").ToString
            aData = objDB.List(SQL, objCnn)
            ' With no component row, or an include flag of 0, the base price is 0, so any nonzero
            ' posted price creates an override.
            If aData.Rows.Count = 0 Then
                PriceOri = 0
            Else
                If aData.Rows(0).Item("FlexibleProductIncludePrice") = 0 Then
                    PriceOri = 0
                Else
                    PriceOri = aData.Rows(0).Item("FlexibleProductPrice")
                End If
            End If

            SQL = "DELETE FROM ProductComponentOverwrite" & " WHERE" & " ProductID=" & ProductID & " AND PGroupID=" & PGroupID & " AND " & " MaterialID=" & SubProductID & " AND SaleMode=" & SaleModeData.Rows(smm).Item("SaleModeID").ToString
            objDB.sqlExecute(SQL, objCnn)
            For shop = 0 To ShopIDArray.Length - 1

                ' The field name uses the query text as posted, not the parsed IDs. For example,
                ' shop 3, group 2, product 10, material 15 and mode 1 give "Price:3:2:10:15:1".
                chushop = "Price:" & ShopIDArray(shop) & ":" & Request.QueryString("PGroupID").ToString() & ":" & Request.QueryString("ProductID").ToString() & ":" & Request.QueryString("SubProductID").ToString() & ":" & SaleModeData.Rows(smm).Item("SaleModeID").ToString
                If Request.Form(chushop) IsNot Nothing Then
                    If IsNumeric(Request.Form(chushop)) Then
                        ' Thousands separators are removed before conversion, so "1,250" becomes
                        ' 1250.
                        ShopPrice = Replace(Request.Form(chushop), ",", "").ToString
                        If PriceOri <> ShopPrice Then
                            ' The base component row is copied for the shop first, then only
                            ' FlexibleProductPrice is overwritten. With no ProductComponent row
                            ' for this mode, the insert copies nothing and the update matches no
                            ' row.
                            SQL = "INSERT INTO ProductComponentOverwrite (ProductLevelID" & Value_Field & ")" & "  SELECT " & ToSafeSqlID(ShopIDArray(shop)) & Value_Field & " FROM ProductComponent WHERE ProductID=" & ProductID & " AND PGroupID=" & PGroupID & " AND MaterialID=" & SubProductID & " AND " & " SaleMode=" & SaleModeData.Rows(smm).Item("SaleModeID").ToString
                            objDB.sqlExecute(SQL, objCnn)
                            SQL = "UPDATE ProductComponentOverwrite" & "  SET FlexibleProductPrice=" & Replace(Request.Form(chushop), ",", "").ToString() & " WHERE ProductLevelID=" & ToSafeSqlID(ShopIDArray(shop)) & " AND ProductID=" & ProductID & " AND PGroupID=" & PGroupID & " AND " & " MaterialID=" & SubProductID & " AND SaleMode=" & SaleModeData.Rows(smm).Item("SaleModeID").ToString
                            objDB.sqlExecute(SQL, objCnn)
                        End If
                    End If
                End If
            Next
        Next


        ' The product's UpdateDate gets the time read at the start, once per call, even when no
        ' override changed.
        SQL = "UPDATE Products" & " SET " & "UpdateDate=" & ChangeDate & " WHERE ProductID = " & ProductID
        objDB.sqlExecute(SQL, objCnn)

        Return "Success"
    End Function
#End Region
#Region "License"
    ''' <summary>
    ''' Licensing counts as on only when that programpropertyvalue row holds 1; otherwise the method
    ''' returns False and changes nothing. When on, it ensures the licence columns exist and gives
    ''' each active shop lacking a UUID a new one.
    ''' </summary>
    Public Function CheckShopLicense(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim isLicPOS As Boolean = False
        '先判斷是否有ShopLicense Config
        Dim dtL As DataTable = objDB.List("select * from programpropertyvalue where ProgramTypeID=2 AND PropertyID=9999 AND KeyID=1", objCnn)
        If dtL.Rows.Count > 0 AndAlso dtL.Rows(0).Item("PropertyValue") = 1 Then
            isLicPOS = True
        End If

        If isLicPOS Then
            '檢查是否有UUID欄位
            Dim CheckColumn As Boolean = getProp.CheckTableColumn("ShopExtData", "UUID", objCnn)
            ' A column is added when CheckTableColumn returns True for it. Each After clause names
            ' the column added just before, so these blocks must keep this order.
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD UUID varchar(50) After ShopID", objCnn)
            End If

            CheckColumn = getProp.CheckTableColumn("ShopExtData", "DeviceCode", objCnn)
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD DeviceCode varchar(50) After UUID", objCnn)
            End If

            CheckColumn = getProp.CheckTableColumn("ShopExtData", "LicenseCode", objCnn)
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD LicenseCode varchar(50) After DeviceCode", objCnn)
            End If

            CheckColumn = getProp.CheckTableColumn("ShopExtData", "RegisterCode", objCnn)
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD RegisterCode varchar(50) After LicenseCode", objCnn)
            End If

            CheckColumn = getProp.CheckTableColumn("ShopExtData", "LicenseExpireDate", objCnn)
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD LicenseExpireDate datetime After RegisterCode", objCnn)
            End If

            CheckColumn = getProp.CheckTableColumn("ShopExtData", "LicenseStatus", objCnn)
            If CheckColumn Then
                objDB.sqlExecute("ALTER TABLE ShopExtData ADD LicenseStatus tinyint NOT NULL Default '0' After LicenseExpireDate", objCnn)
            End If

            ' The left join keeps shops with no ShopExtData row, whose ShopID comes back null; a
            ' blank or whitespace UUID also counts as missing.
            Dim sql As String = "select pl.ProductLevelID,b.ShopID,b.UUID from productlevel pl left outer join shopextdata b on pl.ProductLevelID=b.shopID  where (b.UUID is NULL OR TRIM(b.UUID) = '') AND pl.Deleted=0 AND pl.IsShop=1 "
            Dim dtUUID As DataTable = objDB.List(sql, objCnn)
            For i As Integer = 0 To dtUUID.Rows.Count - 1
                ' The GUID has its hyphens removed, and the licence library derives the device
                ' code from the result.
                Dim UUID As String = Replace(GenerateGUID(), "-", "")
                Dim DeviceCode As String = pRoMiSeLicenseLib.LicenseManager.GenDeviceCodeFromUUID(UUID)

                ' A null joined ShopID means the shop has no extension row yet, so one is inserted
                ' instead of updated.
                If Not IsDBNull(dtUUID.Rows(i).Item("ShopID")) Then
                    objDB.sqlExecute("UPDATE ShopExtData SET UUID='" & UUID & "',DeviceCode='" & DeviceCode & "' where ShopID=" & dtUUID.Rows(i).Item("ProductLevelID").ToString, objCnn)
                Else
                    objDB.sqlExecute("INSERT INTO ShopExtData (ShopID,UUID,DeviceCode) values (" & dtUUID.Rows(i).Item("ProductLevelID").ToString & ",'" & UUID & "','" & DeviceCode & "')", objCnn)
                End If

            Next
        End If

        Return isLicPOS
    End Function

    ''' <summary>
    ''' Returns one row per active shop; the licence columns are null where the shop has no
    ''' ShopExtData row.
    ''' </summary>
    Public Function GetShopLicense(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim dtResult As DataTable = objDB.List("select pl.ProductLevelID As ShopID, pl.ProductLevelCode As ShopCode, pl.ProductLevelName As ShopName, b.DeviceCode, b.LicenseCode, b.RegisterCode, b.LicenseExpireDate, b.LicenseStatus, b.UUID from ProductLevel pl left outer join ShopExtData b ON pl.ProductLevelID=b.ShopID where pl.Deleted=0 AND pl.IsShop=1", objCnn)
        Return dtResult
    End Function

    ''' <summary>
    ''' For each active shop this reads LicCode:&lt;ShopID&gt; and RegCode:&lt;ShopID&gt;, treating
    ''' a missing field as "". It recomputes the register code from the licence code and device
    ''' code. Both codes are stored with LicenseStatus=1 only on an exact match; otherwise they are
    ''' cleared and the status set to 0. ResultTable is then re-read.
    ''' </summary>
    Public Function ShopLicense_Update(ByRef ResultTable As DataTable, ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtL As DataTable = GetShopLicense(objCnn)
        Dim AllKeys As String()
        Dim nvc As System.Collections.Specialized.NameValueCollection
        nvc = Request.Form
        AllKeys = nvc.AllKeys

        For i As Integer = 0 To dtL.Rows.Count - 1
            Dim canCal As Boolean = False
            Dim LicCode As String = "LicCode:" & dtL.Rows(i).Item("ShopID").ToString
            Dim RegCode As String = "RegCode:" & dtL.Rows(i).Item("ShopID").ToString
            ' This holds the shop's DeviceCode; a shop without one is checked with "" and refused.
            Dim UUID As String = dtL.Rows(i).Item("DeviceCode").ToString
            Dim getLicCode As String = ""
            Dim getRegCode As String = ""

            If Request.Form(LicCode) IsNot Nothing Then
                getLicCode = Request.Form(LicCode)
            End If
            If Request.Form(RegCode) IsNot Nothing Then
                getRegCode = Request.Form(RegCode)
            End If

            Dim newRegCode As String

            ' canCal records a library exception, so the pair is refused even when the posted
            ' register code is empty and equals the empty fallback.
            Try
                newRegCode = pRoMiSeLicenseLib.LicenseManager.GetRegisterCode(getLicCode, UUID)
            Catch ex As Exception
                newRegCode = ""
                canCal = True
            End Try


            If newRegCode = getRegCode And canCal = False Then
                objDB.sqlExecute("UPDATE ShopExtData SET LicenseCode='" & ToSafeSqlText(getLicCode) & "',RegisterCode='" & ToSafeSqlText(getRegCode) & "',LicenseStatus=1 WHERE ShopID=" & dtL.Rows(i).Item("ShopID").ToString, objCnn)
            Else
                objDB.sqlExecute("UPDATE ShopExtData SET LicenseCode=NULL,RegisterCode=NULL,LicenseStatus=0 WHERE ShopID=" & dtL.Rows(i).Item("ShopID").ToString, objCnn)
            End If
        Next

        ResultTable = GetShopLicense(objCnn)
        Return "Success"
    End Function
#End Region

    ''' <summary>
    ''' Trimmed integer text is rebuilt from the parsed Long, so " 42 " gives "42"; empty, decimal
    ''' or other text gives "0".
    ''' </summary>
    Private Function ToSafeSqlID(ByVal Value As String) As String
        Dim id As Long
        If Long.TryParse(Trim(Value), id) Then
            Return id.ToString
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Parsing uses the invariant culture with thousands separators allowed, so "1,234.50" gives
    ''' "1234.50", keeping its scale; failure gives "0".
    ''' </summary>
    Private Function ToSafeSqlNumber(ByVal Value As String) As String
        Dim number As Decimal
        If Decimal.TryParse(Trim(Value), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Return number.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function

    Private Function ToSafeSqlText(ByVal Value As String) As String
        ' Backslashes are doubled before quotes are doubled, so "it's" becomes "it''s" and no
        ' backslash remains to escape a quote.
        Return Replace(Replace(Value, "\", "\\"), "'", "''")
    End Function
End Class
