' Mirrors the takeaway-enabled, non-deleted products of one shop level into separate "TW:"
' products, each placed in the matching "TW:" department of that level and linked back through its
' TakeAway column. It creates missing copies or refreshes existing ones, and copies prices and
' component groups as needed. A second pass repoints component materials to their own "TW:"
' copies. Copies whose source is no longer in the set are then marked deleted. The shared column
' list, the running ProductID counter and the accumulated ID lists carry state between these
' phases, which run with autocommit off.
Imports MySql.Data.MySqlClient
Imports System.Text
Imports myAccounting.SQLFront
Imports BackOfficeClass.Utils

Partial Public Class SynData

#Region "Takeaway"

   ''' <summary>
   ''' Returns "Success" once every phase has run. TestString is reset to empty. When TakeAwayOption
   ''' is 0, component groups are copied only for new copies or for sources whose ComponentLevel is
   ''' 2; any other value copies them for every handled product.
   ''' </summary>
   Function SynTakeAwayProduct(ByRef ExitLoop As Boolean, ByRef TestString As String, ByVal DestinationShopID As Integer, ByVal TakeAwayOption As Integer, ByVal objCnn As MySqlConnection) As String
      Dim CurrentProductID, ScArrLength, b, i, k, NewPriceID, NewGroupID, NewProductID As Integer
      Dim ControlString, Sql, PProductID, FieldList, HasServiceCharge, NewValue, OtherFieldList, ComString, LogDateStr As String
      Dim NewProductDB, ProductDept, CheckProduct, CheckPrice, CheckComponentGroup, CheckComponent, Productdb, TW, TableFields As DataTable
      Dim ComponentFieldList As String
      Dim UpdateExisting, GroupCheck, HasColumn As Boolean
      Dim HasSC, PrintWay As Integer
      Dim TakeAwayList, DeptList As String
      Dim ComponentString As StringBuilder

      'SynTakeAwayProduct

      LogDateStr = DateTimeUtil.CurrentDateTime()
      ' HasSC becomes 1 only when the Property table has the SynTakeAwayServiceCharge column and
      ' the first property row holds 1. In that case copies keep the source's HasServiceCharge;
      ' otherwise they get 0.
      HasServiceCharge = ""
      HasColumn = getProp.TableColCheck("Property", "SynTakeAwayServiceCharge", objCnn)
      HasSC = 0
      If HasColumn Then
         TW = getProp.PropertyInfo(1, objCnn)
         HasSC = CInt(TW.Rows(0)("SynTakeAwayServiceCharge"))
      End If

      ' MySQL CONCAT returns NULL if any argument is NULL, so NULL pocket names are blanked first;
      ' otherwise the marker appended at insert would be lost.
      objDB.sqlExecute("UPDATE Products SET ProductPocketName='' WHERE ProductPocketName is NULL", objCnn)

      ' The source set is restricted to the destination shop level and excludes "TW:" codes, so
      ' copies are never copied again. Here TakeAway=1 marks a product as a source.
      Productdb = objDB.List("select * from ProductGroup pg, ProductDept pd, Products p, ProductType pt where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND p.ProductSet=pt.ProductTypeID AND p.Deleted=0 AND p.TakeAway=1 AND pg.IsComment=0 AND p.ProductCode NOT LIKE 'TW:%' AND pg.ProductLevelID=" & DestinationShopID.ToString(), objCnn)

      ' The next free ProductID is read once (1 on an empty table) and then incremented locally
      ' after each insert.
      NewProductDB = objDB.List("select IFNULL(MAX(ProductID),0)+1 AS MaxID From Products", objCnn)
      NewProductID = CInt(NewProductDB.Rows(0)("MaxID"))

      ' TW keeps this column description for the rest of the run; the update branch walks it again
      ' for every existing copy.
      TW = objDB.List("describe Products", objCnn)
      FieldList = ""
      For i = 0 To TW.Rows.Count - 1
         ' FieldList collects every column except the eight set explicitly, each with a leading
         ' comma. For example, extra columns Price and UpdateDate give ",Price,UpdateDate".
         If TW.Rows(i)("Field") <> "ProductID" And TW.Rows(i)("Field") <> "ProductDeptID" And TW.Rows(i)("Field") <> "TakeAway" And TW.Rows(i)("Field") <> "ProductCode" And TW.Rows(i)("Field") <> "ProductName" And TW.Rows(i)("Field") <> "HasServiceCharge" And TW.Rows(i)("Field") <> "ProductName1" And TW.Rows(i)("Field") <> "ProductPocketName" Then FieldList += ("," + TW.Rows(i)("Field"))
      Next
      ' The order of these eight names must match the order of the values in the INSERT…SELECT
      ' statements below.
      ControlString = "ProductID,ProductDeptID,TakeAway,ProductCode,ProductName,ProductName1,ProductPocketName,HasServiceCharge" & FieldList

      PProductID = ""
      DeptList = ""
      TestString = ""
      ComponentString = New StringBuilder()
      PrintWay = 1
      TakeAwayList = " (TW)"
      ' Program property 16 sets the marker: value 1 uses its text as a name suffix, value 2 uses
      ' it as a prefix (PrintWay 2), and anything else keeps the default " (TW)" suffix.
      ProductDept = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=1 AND PropertyID=16 AND KeyID=1", objCnn)
      If ProductDept.Rows.Count > 0 Then
         If ProductDept.Rows(0)("PropertyValue") = 1 Then
            TakeAwayList = ProductDept.Rows(0)("PropertyTextValue").ToString()
         ElseIf ProductDept.Rows(0)("PropertyValue") = 2 Then
            TakeAwayList = ProductDept.Rows(0)("PropertyTextValue").ToString()
            PrintWay = 2
         End If
      End If
      ' The marker is placed inside quoted SQL literals, so it is escaped once here.
      TakeAwayList = MySqlHelper.EscapeString(TakeAwayList)

      ' From here on, statements stay in one transaction until autocommit is set back to 1 at the
      ' end, which commits them.
      objDB.sqlExecute("SET AUTOCOMMIT=0", objCnn)

      For b = 0 To Productdb.Rows.Count - 1
         UpdateExisting = False
         If TakeAwayOption = 0 Then
            GroupCheck = False
         Else
            GroupCheck = True
         End If
         ' Every source ID is recorded here, even if no department matches, so the final
         ' soft-delete keeps its copy.
         PProductID = PProductID & "," & Productdb.Rows(b)("ProductID").ToString()

         ' An existing copy is found by its TakeAway column, which on copies stores the source
         ' ProductID rather than a 1/0 flag.
         CheckProduct = objDB.List("select * from ProductGroup pg, ProductDept pd, Products p where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND p.ProductCode LIKE 'TW:%' AND p.Deleted=0 AND pg.ProductLevelID=" & DestinationShopID.ToString() & " AND p.TakeAway=" & Productdb.Rows(b)("ProductID").ToString(), objCnn)
         ' The target department is the one coded "TW:" plus the source department code in the
         ' same level; if none exists, the source is skipped.
         ProductDept = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestinationShopID.ToString() & " AND ProductDeptCode='TW:" & SqlText(Productdb.Rows(b)("ProductDeptCode")) & "'", objCnn)
         If ProductDept.Rows.Count > 0 Then
            ' ScArrLength here holds the target department ID.
            ScArrLength = CInt(ProductDept.Rows(0)("ProductDeptID"))
            DeptList = DeptList & "," & ProductDept.Rows(0)("ProductDeptID").ToString()

            If CheckProduct.Rows.Count = 0 Then

               ' HasServiceCharge is spliced in as an SQL expression: the column name copies the
               ' source value, while "0" writes a literal zero.
               If HasSC = 1 Then
                  HasServiceCharge = "HasServiceCharge"
               Else
                  HasServiceCharge = "0"
               End If

               If PrintWay = 1 Then
                  ' Values follow ControlString order, and TakeAway receives the source ProductID.
                  ' For example, code "A1" and name "Soup" with the default marker become "TW:A1"
                  ' and "Soup (TW)"; with PrintWay 2 and marker "TW-", the name becomes "TW-Soup".
                  Sql = "insert into Products (" & ControlString & ") select " & NewProductID.ToString() & "," & ScArrLength.ToString() & ",ProductID,CONCAT('TW:',ProductCode) AS ProductCode,CONCAT(ProductName,'" & TakeAwayList & "') AS ProductName,CONCAT(ProductName1,'" & TakeAwayList & "') AS ProductName1,CONCAT(ProductPocketName,'" & TakeAwayList & "') AS ProductPocketName," & HasServiceCharge & FieldList & " from Products where ProductID=" & Productdb.Rows(b)("ProductID").ToString()
               Else
                  Sql = "insert into Products (" & ControlString & ") select " & NewProductID.ToString() & "," & ScArrLength.ToString() & ",ProductID,CONCAT('TW:',ProductCode) AS ProductCode,CONCAT('" & TakeAwayList & "',ProductName) AS ProductName,CONCAT('" & TakeAwayList & "',ProductName1) AS ProductName1,CONCAT('" & TakeAwayList & "',ProductPocketName) AS ProductPocketName," & HasServiceCharge & FieldList & " from Products where ProductID=" & Productdb.Rows(b)("ProductID").ToString()
               End If

               objDB.sqlExecute(Sql, objCnn)
               ' The insert copied the source's date columns through FieldList, so both dates are
               ' overwritten with this run's timestamp.
               objDB.sqlExecute("update Products set UpdateDate=" & LogDateStr & ",InsertDate=" & LogDateStr & " WHERE ProductID=" & NewProductID.ToString(), objCnn)
               CurrentProductID = NewProductID
               NewProductID += 1
               ' A new copy always gets its prices and component groups copied below.
               UpdateExisting = True
               GroupCheck = True
            Else
               Sql = ""
               For i = 0 To TW.Rows.Count - 1
                  ' A SET list is built from the source row, skipping the explicitly set columns
                  ' and both dates. Source columns that are NULL are skipped, so the copy keeps
                  ' its current value for them.
                  If TW.Rows(i)("Field") <> "ProductID" And TW.Rows(i)("Field") <> "ProductDeptID" And TW.Rows(i)("Field") <> "TakeAway" And TW.Rows(i)("Field") <> "ProductCode" And TW.Rows(i)("Field") <> "ProductName" And TW.Rows(i)("Field") <> "UpdateDate" And TW.Rows(i)("Field") <> "InsertDate" And TW.Rows(i)("Field") <> "HasServiceCharge" And TW.Rows(i)("Field") <> "ProductName1" And TW.Rows(i)("Field") <> "ProductPocketName" Then
                     If Not IsDBNull(Productdb.Rows(b).Item(TW.Rows(i)("Field"))) Then
                        If TW.Rows(i)("Type").IndexOf("datetime") >= 0 Then
                           NewValue = "'" + CDate(Productdb.Rows(b).Item(TW.Rows(i)("Field"))).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) + "'"
                        ElseIf TW.Rows(i)("Type").IndexOf("tinyint(1)") >= 0 Then
                           If Productdb.Rows(b).Item(TW.Rows(i)("Field")) = 1 Then
                              NewValue = "1"
                           Else
                              NewValue = "0"
                           End If

                        ElseIf TW.Rows(i)("Type").IndexOf("int") >= 0 Or TW.Rows(i)("Type").IndexOf("decimal") >= 0 Then
                           If IsNumeric(Productdb.Rows(b).Item(TW.Rows(i)("Field"))) Then
                              ' Commas are stripped from numeric text, so "1,250.00" is written as
                              ' 1250.00. A value that is not numeric is written as 0.
                              NewValue = Replace(Productdb.Rows(b).Item(TW.Rows(i)("Field")), ",", "")
                           Else
                              NewValue = "0"
                           End If


                        ElseIf TW.Rows(i)("Type").IndexOf("varchar") >= 0 Or TW.Rows(i)("Type").IndexOf("text") >= 0 Then
                           ' Single quotes are doubled and backslashes doubled so the value
                           ' survives as a MySQL string literal.
                           NewValue = "'" + Productdb.Rows(b).Item(TW.Rows(i)("Field")).Replace("'", "''") + "'"
                           NewValue = NewValue.Replace("\", "\\")
                        Else
                           NewValue = "'" + Productdb.Rows(b).Item(TW.Rows(i)("Field")).Replace("'", "''") + "'"
                           NewValue = NewValue.Replace("\", "\\")
                        End If

                        ' Empty strings are stored as NULL.
                        If Trim(NewValue) = "" Or Trim(NewValue) = "''" Then NewValue = "NULL"
                        Sql += "," + TW.Rows(i)("Field") + "=" + NewValue
                     End If
                  End If
               Next

               If HasSC = 1 Then
                  HasServiceCharge = ",HasServiceCharge=" & Productdb.Rows(b)("HasServiceCharge").ToString()
               Else
                  HasServiceCharge = ",HasServiceCharge=0"
               End If

               If PrintWay = 1 Then
                  ' The update replaces Sql with the full statement. Code and names are rebuilt
                  ' from the source plus the marker on each run, so renames reach the copy.
                  Sql = "update Products set UpdateDate=" & LogDateStr & ",ProductDeptID=" & ScArrLength.ToString() & ",TakeAway=" & Productdb.Rows(b)("ProductID").ToString() & ",ProductCode='TW:" & Replace(Productdb.Rows(b)("ProductCode"), "'", "''") & "',ProductName='" & Replace(Productdb.Rows(b)("ProductName"), "'", "''") & TakeAwayList & "',ProductName1='" & Replace(Productdb.Rows(b)("ProductName1"), "'", "''") & TakeAwayList & "',ProductPocketName='" & Replace(Productdb.Rows(b)("ProductPocketName"), "'", "''") & TakeAwayList & "'" & HasServiceCharge & Sql & " where ProductID=" & CheckProduct.Rows(0)("ProductID").ToString()
               Else
                  Sql = "update Products set UpdateDate=" & LogDateStr & ",ProductDeptID=" & ScArrLength.ToString() & ",TakeAway=" & Productdb.Rows(b)("ProductID").ToString() & ",ProductCode='TW:" & Replace(Productdb.Rows(b)("ProductCode"), "'", "''") & "',ProductName='" & TakeAwayList & Replace(Productdb.Rows(b)("ProductName"), "'", "''") & "',ProductName1='" & TakeAwayList & Replace(Productdb.Rows(b)("ProductName1"), "'", "''") & "',ProductPocketName='" & TakeAwayList & Replace(Productdb.Rows(b)("ProductPocketName"), "'", "''") & "'" & HasServiceCharge & Sql & " where ProductID=" & CheckProduct.Rows(0)("ProductID").ToString()
               End If

               objDB.sqlExecute(Sql, objCnn)
               CurrentProductID = CInt(CheckProduct.Rows(0)("ProductID"))
               ' For an existing copy, prices are left as they are; component groups are refreshed
               ' only when ComponentLevel is 2 or TakeAwayOption is nonzero.
               If Productdb.Rows(b)("ComponentLevel") = 2 Then GroupCheck = True

            End If

            ' Copies of ComponentLevel 2 products are collected for the material repointing pass
            ' after the loop.
            If Productdb.Rows(b)("ComponentLevel") = 2 Then ComponentString = ComponentString.Append("," & CurrentProductID.ToString())

            If UpdateExisting Then
               ' The copy's prices are removed first, so re-running never duplicates price rows.
               objDB.sqlExecute("delete from ProductPrice where ProductID=" & CurrentProductID.ToString(), objCnn)

               CheckPrice = objDB.List("select * from ProductPrice where ProductID=" & Productdb.Rows(b)("ProductID").ToString(), objCnn)
               If CheckPrice.Rows.Count > 0 Then
                  ' MAX is non-null here because the source has at least one price row; new IDs
                  ' continue from it.
                  NewProductDB = objDB.List("select MAX(ProductPriceID) AS MaxID From ProductPrice", objCnn)
                  NewPriceID = CInt(NewProductDB.Rows(0)("MaxID"))
                  TableFields = objDB.List("describe ProductPrice", objCnn)
                  OtherFieldList = ""
                  For i = 0 To TableFields.Rows.Count - 1
                     If TableFields.Rows(i)("Field") <> "ProductPriceID" And TableFields.Rows(i)("Field") <> "ProductID" Then
                        OtherFieldList += "," + TableFields.Rows(i)("Field")
                     End If
                  Next
                  For i = 0 To CheckPrice.Rows.Count - 1
                     NewPriceID += 1
                     ' The insert gives no column list, so ProductPriceID and ProductID must be
                     ' the first two columns in table order, followed by OtherFieldList.
                     Sql = "insert into ProductPrice select " & NewPriceID.ToString() & "," & CurrentProductID.ToString() & OtherFieldList & " from ProductPrice where ProductPriceID=" & CheckPrice.Rows(i)("ProductPriceID").ToString()
                     objDB.sqlExecute(Sql, objCnn)
                  Next
               End If

            End If

            If GroupCheck Then
               ' The copy's groups and components are cleared before re-copying, for the same
               ' reason as prices.
               objDB.sqlExecute("delete from PComponentGroup where ProductID=" & CurrentProductID.ToString(), objCnn)
               objDB.sqlExecute("delete from ProductComponent where ProductID=" & CurrentProductID.ToString(), objCnn)

               CheckComponentGroup = objDB.List("select * from PComponentGroup where ProductID=" & Productdb.Rows(b)("ProductID").ToString(), objCnn)
               If CheckComponentGroup.Rows.Count > 0 Then
                  NewProductDB = objDB.List("select MAX(PGroupID) AS MaxID From PComponentGroup", objCnn)
                  NewGroupID = CInt(NewProductDB.Rows(0)("MaxID"))
                  TableFields = objDB.List("describe PComponentGroup", objCnn)
                  OtherFieldList = ""
                  For i = 0 To TableFields.Rows.Count - 1
                     If TableFields.Rows(i)("Field") <> "PGroupID" And TableFields.Rows(i)("Field") <> "ProductID" Then
                        OtherFieldList += "," + TableFields.Rows(i)("Field")
                     End If
                  Next
                  For i = 0 To CheckComponentGroup.Rows.Count - 1
                     NewGroupID += 1
                     ' This relies on the same positional rule: PGroupID and ProductID come first
                     ' in PComponentGroup.
                     Sql = "insert into PComponentGroup select " & NewGroupID.ToString() & "," & CurrentProductID.ToString() & OtherFieldList & " from PComponentGroup where PGroupID=" & CheckComponentGroup.Rows(i)("PGroupID").ToString()
                     objDB.sqlExecute(Sql, objCnn)

                     ' Components are read per source group, so each lands under the new group ID
                     ' created just above.
                     CheckComponent = objDB.List("select * from ProductComponent where ProductID=" & Productdb.Rows(b)("ProductID").ToString() & " AND PGroupID=" & CheckComponentGroup.Rows(i)("PGroupID").ToString(), objCnn)
                     If CheckComponent.Rows.Count > 0 Then
                        TableFields = objDB.List("describe ProductComponent", objCnn)
                        ComponentFieldList = ""
                        For k = 0 To TableFields.Rows.Count - 1
                           ' The component ID column is matched case-insensitively and left out,
                           ' so the insert supplies no value for it.
                           If LCase(TableFields.Rows(k)("Field")) <> "pcomponentid" And TableFields.Rows(k)("Field") <> "ProductID" And TableFields.Rows(k)("Field") <> "PGroupID" Then
                              ComponentFieldList += "," + TableFields.Rows(k)("Field")
                           End If
                        Next
                        Sql = "insert into ProductComponent (PGroupID,ProductID" & ComponentFieldList & ") select " & NewGroupID.ToString() & "," & CurrentProductID.ToString() & ComponentFieldList & " from ProductComponent where ProductID=" & Productdb.Rows(b)("ProductID").ToString() & " AND PGroupID=" & CheckComponentGroup.Rows(i)("PGroupID").ToString()
                        objDB.sqlExecute(Sql, objCnn)
                     End If
                  Next
               End If

            End If

         End If
      Next

      ComString = ComponentString.ToString()
      If ComString <> "" Then
         ' The leading "0" turns the comma-prefixed list into valid IN syntax; for example,
         ' ",12,15" becomes "0,12,15".
         ComString = "0" & ComString
         Productdb = objDB.List("select * from Products p, ProductType pt where p.ProductSet=pt.ProductTypeID AND p.ProductID IN (" & ComString & ")", objCnn)
         For b = 0 To Productdb.Rows.Count - 1
            ' Each component's material is joined to Products to get the material's code.
            CheckComponent = objDB.List("select a.*,b.ProductCode from productcomponent a left outer join Products b on a.MaterialID=b.ProductID where a.productid=" & Productdb.Rows(b)("ProductID").ToString(), objCnn)
            For k = 0 To CheckComponent.Rows.Count - 1
               ' The material's "TW:" copy is looked up in the destination level; a material with
               ' no such copy keeps its original MaterialID.
               CheckComponentGroup = objDB.List("select p.* from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid and pg.productlevelid=" & DestinationShopID.ToString() & " AND p.Deleted=0 AND p.ProductCode='TW:" & MySqlHelper.EscapeString(CheckComponent.Rows(k)("ProductCode").ToString()) & "'", objCnn)
               If CheckComponentGroup.Rows.Count > 0 Then
                  objDB.sqlExecute("update ProductComponent set MaterialID=" & CheckComponentGroup.Rows(0)("ProductID").ToString() & " where PComponentID=" & CheckComponent.Rows(k)("PComponentID").ToString(), objCnn)
               End If
            Next
         Next
      End If

      PProductID = "0" & PProductID
      DeptList = "0" & DeptList
      ' Products in the "TW:" departments used this run whose TakeAway is not a current source ID
      ' are soft-deleted, for example the copy of a product that is no longer marked for takeaway.
      ' If no department matched, DeptList is just "0".
      objDB.sqlExecute("update Products set Deleted=1,UpdateDate=" & LogDateStr & " where TakeAway NOT IN (" & PProductID & ") AND ProductDeptID IN (" & DeptList & ")", objCnn)

      ' Turning autocommit back on commits every change made since it was switched off.
      objDB.sqlExecute("SET AUTOCOMMIT=1", objCnn)


      Return "Success"
   End Function
#End Region

End Class
