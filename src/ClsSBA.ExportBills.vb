' Exports purchase-order receipts that have not yet been exported from the local OleDb database
' into the accounting system as vendor bills, creating one bill for each distinct pair of receipt
' date and packing order within an order. Control runs through three nested readers, each on its
' own connection: the orders to export, then the date and packing-order pairs of one order, then
' the lines of one pair. A fourth connection writes one saResult row per bill and flags the
' exported transactions. Vendor, item and financial-account lookups in the accounting system must
' succeed, or the bill or the whole order is recorded as failed. The session opened by SbaLogOn is
' closed at the shared cleanup label.
Option Strict Off
Option Explicit On

Imports Microsoft.BusinessSolutions.SmallBusinessAccounting

Partial Public Class ClsSBA

#Region " Export DATA from ERPlite BILL"
    ''' <summary>
    ''' Create New Bill into SBA based on Data From ERPlite BILL
    ''' </summary>
    Public Sub ExportBills()

        Dim strSQL As String
        Dim strTemp As String
        Dim strMemo1 As String
        Dim strMemo2 As String
        Dim strCriteria As String
        Dim blnError As Boolean
        ' Each reader keeps its own connection busy while it is open, so four connections are
        ' kept: cnADO2 carries the order reader, cnADO4 the receipt-pair reader and cnADO3 the
        ' line reader, while cnADO1 runs every insert and update.
        Dim cnADO1 As OleDb.OleDbConnection
        Dim cnADO2 As OleDb.OleDbConnection
        Dim cnADO3 As OleDb.OleDbConnection
        Dim cnADO4 As OleDb.OleDbConnection
        Dim cmADO As OleDb.OleDbCommand
        Dim rsADO1 As OleDb.OleDbDataReader
        Dim rsADO3 As OleDb.OleDbDataReader
        Dim rsADO4 As OleDb.OleDbDataReader
        Dim strPO As String
        Dim strErrMsg As String
        Dim strPackingOrderID As String
        Dim strPOcriteria As String
        Dim strPOType As String
        Dim datTransDate As Date
        Dim strSupp As String
        ' This is set only between creation and a successful save, so the per-bill catch deletes
        ' only a bill that was left half built.
        Dim objSbaBill As IVendorBill
        Dim internalTypeOfLine As DocumentLineType
        Dim LineItem As IItemLine
        Dim ExpenseLine As IExpenseLine
        Dim CommentLine As IDescriptionLine
        Dim FINAccountNo As String
        Dim objFinAcct As IFinancialAccount
        Dim objSbaSupplier As IVendorAccount
        Dim objItem As IItemAccount

        'Clear lstbxResult
        ClearTableData("saResult")

        'Check license key
        If Not CrypkeyIsValid() Then
            ' saResult has already been emptied at this point, so a refused run leaves the result
            ' table empty.
            DisplayErrorMsgsString("Cannot complete required function because:" & Environment.NewLine & Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
            Exit Sub
        End If

        'Open DB connection
        Dim blnProceed As Boolean = False
        ' All four connections use feConnectionString. If any Open fails, blnProceed stays False
        ' and the connections already opened are closed at Exit_ExportBills.
        cnADO1 = New OleDb.OleDbConnection
        cnADO2 = New OleDb.OleDbConnection
        cnADO3 = New OleDb.OleDbConnection
        cnADO4 = New OleDb.OleDbConnection
        cnADO1.ConnectionString = feConnectionString
        cnADO2.ConnectionString = feConnectionString
        cnADO3.ConnectionString = feConnectionString
        cnADO4.ConnectionString = feConnectionString
        Try
            cnADO1.Open()
            cnADO2.Open()
            cnADO3.Open()
            cnADO4.Open()
            blnProceed = True
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try
        ' This jump and the failed-logon jump both go past SbaLogOff, because no accounting
        ' session is open yet at either point.
        If Not blnProceed Then GoTo Exit_ExportBills

        'Login SBA software try1
        If Not SbaLogOn() Then GoTo Exit_ExportBills

        ' The readers start as Nothing so that the null checks after DelObjects_AllReceiptsFor_PO
        ' still work when a reader was never opened.
        rsADO1 = Nothing
        rsADO3 = Nothing
        rsADO4 = Nothing
        objSbaBill = Nothing

        'Create SQL string for selecting the purchase orders to export
        'Only export the products that have customers other than 10 (system admin)
        If mERPliteModel = ERPliteModel.Pro Then
            ' GROUP BY returns one row per order, keeping only orders that have at least one
            ' unexported line with CustomerID above zero, a matching product and a supplier name
            ' that does not start with a tilde. Orders whose POType is PhysicalCount are left out.
            strCriteria = "SELECT [Purchase Orders].PurchaseOrderID, " &
            "[Purchase Orders].[UserDefinable 1] AS POType, " &
            "Suppliers.SupplierName, " &
            "[Shipping Terms].[ShippingTerm] " &
            "FROM ( ( ( [Purchase Orders] INNER JOIN [Inventory Transactions] ON [Purchase Orders].PurchaseOrderID = [Inventory Transactions].PurchaseOrderID ) " &
            "INNER JOIN Suppliers ON [Purchase Orders].SupplierID = Suppliers.SupplierID ) " &
            "INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) " &
            "LEFT JOIN [Shipping Terms] ON [Purchase Orders].[ShippingTermID] = [Shipping Terms].[ShippingTermID] " &
            "WHERE NOT([Purchase Orders].[StatusID] = 1) " &
            "AND ([Purchase Orders].[UserDefinable 1] <> " & Chr(34) & "PhysicalCount" &
            Chr(34) & " OR [Purchase Orders].[UserDefinable 1] IS NULL) " & "AND [Inventory Transactions].[CustomerID] > 0 " &
            "AND [Inventory Transactions].[TransferFromID] <> 10 AND ([Inventory Transactions].[IsExported] = 0 " &
            "OR [Inventory Transactions].[IsExported] IS NULL) AND Suppliers.SupplierName NOT LIKE " & Chr(34) &
            "~%" & Chr(34) & " GROUP BY [Purchase Orders].PurchaseOrderID, [Purchase Orders].[UserDefinable 1], " &
            "Suppliers.SupplierName, [Shipping Terms].[ShippingTerm] ORDER BY [Purchase Orders].[PurchaseOrderID] "
        Else
            ' Unlike the other model, this query also returns the order's AccountNumber and keeps
            ' only orders whose POType is exactly Expense or Inventory.
            strCriteria = "SELECT [Purchase Orders].PurchaseOrderID, " &
            "[Purchase Orders].[UserDefinable 1] AS POType, Suppliers.SupplierName, " &
            "[Shipping Terms].[ShippingTerm], " &
            "[Purchase Orders].AccountNumber " &
            "FROM ( ( ( [Purchase Orders] INNER JOIN [Inventory Transactions] ON [Purchase Orders].PurchaseOrderID " &
            "= [Inventory Transactions].PurchaseOrderID ) INNER JOIN Suppliers ON [Purchase Orders].SupplierID = Suppliers.SupplierID ) " &
            "INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) " &
            "LEFT JOIN [Shipping Terms] ON [Purchase Orders].[ShippingTermID] = [Shipping Terms].[ShippingTermID] " &
            "WHERE NOT([Purchase Orders].[StatusID] = 1) " &
            "AND ( [Purchase Orders].[Userdefinable 1] = 'Expense' OR [Purchase Orders].[Userdefinable 1] = 'Inventory' ) " &
            "AND [Inventory Transactions].[CustomerID] > 0 " &
            "AND [Inventory Transactions].[TransferFromID] <> 10 " &
            "AND ([Inventory Transactions].[IsExported] = 0 OR [Inventory Transactions].[IsExported] IS NULL) " &
            "AND Suppliers.SupplierName NOT LIKE " & Chr(34) & "~%" & Chr(34) & " " &
            "GROUP BY [Purchase Orders].PurchaseOrderID, [Purchase Orders].[UserDefinable 1], " &
            "Suppliers.SupplierName, [Shipping Terms].[ShippingTerm], " &
            "[Purchase Orders].AccountNumber " &
            "ORDER BY [Purchase Orders].[PurchaseOrderID] "

        End If

        'Get DataReader
        Try
            ' This reader stays open on cnADO2 for the whole outer loop.
            cmADO = New OleDb.OleDbCommand(strCriteria, cnADO2)
            rsADO1 = cmADO.ExecuteReader
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try
        ' If the query failed or found no orders, control goes straight to cleanup and logoff, and
        ' saResult gets no rows.
        If rsADO1 Is Nothing OrElse Not rsADO1.HasRows Then
            If rsADO1 IsNot Nothing AndAlso Not rsADO1.IsClosed Then rsADO1.Close()
            rsADO1 = Nothing
            GoTo DelObjects_AllReceiptsFor_PO
        End If

        'Begin loops
        While rsADO1.Read()
            ' An exception anywhere in this block, such as a missing vendor or account, abandons
            ' the rest of this order and is logged once for all of its receipts.
            Try
                strPO = rsADO1("PurchaseOrderID").ToString
                ' The order ID is wrapped in double quotes, with any embedded quote doubled, so it
                ' can be pasted into the SQL as a string literal. For example, 1234 becomes
                ' "1234".
                strPOcriteria = Chr(34) & Replace(strPO, Chr(34), Chr(34) & Chr(34)) & Chr(34)
                strPOType = rsADO1("POType").ToString
                strSupp = rsADO1("SupplierName").ToString

                'SET SBA SUPPLIER ACCOUNT
                objSbaSupplier = Nothing
                objFinAcct = Nothing
                ' For Expense orders in the non-Pro model, one financial account taken from the
                ' order's AccountNumber serves every expense line of every bill for the order.
                If mERPliteModel <> ERPliteModel.Pro Then
                    If strPOType = "Expense" Then
                        FINAccountNo = rsADO1("AccountNumber").ToString
                        objFinAcct = GetFinancialAccountByName(FINAccountNo)
                        If objFinAcct Is Nothing Then
                            Throw New ArgumentException(String.Format("No Financial Account found in SBA by the given name ""{0}"".", FINAccountNo))
                        End If
                    End If
                End If

                'Find SBA Supplier Account
                objSbaSupplier = GetVendorByName(strSupp)
                ' The vendor is looked up once per order by supplier name and is shared by all of
                ' the order's bills.
                If objSbaSupplier Is Nothing Then
                    Throw New ArgumentException(String.Format("No vendor/supplier found in SBA by the given name ""{0}"".", strSupp))
                End If

                ' Each distinct pair of date and packing order becomes one bill. The WHERE filters
                ' repeat the outer query's line filters so that the pairs match the lines fetched
                ' later.
                strSQL = "SELECT DISTINCT [Inventory Transactions].TransactionDate AS TransactionDate, " &
                        "[Inventory Transactions].PackingOrderID AS PackingOrderID " &
                        "FROM [Inventory Transactions] INNER JOIN Products " &
                        "ON [Inventory Transactions].ProductID = Products.ProductID " &
                        "WHERE [Inventory Transactions].[PurchaseOrderID] = " & strPOcriteria &
                        " AND [Inventory Transactions].[CustomerID] > 0 " &
                        "AND [Inventory Transactions].[TransferFromID] <> 10 " &
                        "AND ([Inventory Transactions].[IsExported] = 0 " &
                        "OR [Inventory Transactions].[IsExported] IS NULL) " &
                        "ORDER BY [Inventory Transactions].TransactionDate, " &
                        "[Inventory Transactions].PackingOrderID "
                'Get DataReader
                Try
                    ' The pair reader runs on cnADO4, so the outer reader on cnADO2 stays open.
                    cmADO = New OleDb.OleDbCommand(strSQL, cnADO4)
                    rsADO4 = cmADO.ExecuteReader
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try

                ' An order with no remaining pairs gets no saResult row at all.
                If rsADO4 Is Nothing OrElse Not rsADO4.HasRows Then
                    If rsADO4 IsNot Nothing Then
                        If Not rsADO4.IsClosed Then rsADO4.Close()
                        rsADO4 = Nothing
                    End If
                Else
                    While rsADO4.Read()
                        strPackingOrderID = rsADO4("PackingOrderID").ToString
                        ' SQL "= NULL" never matches, so an empty packing order switches the
                        ' filter to IS NULL. For example, P-7 gives strMemo2 = " = ""P-7"" ",
                        ' while an empty value gives strMemo1 = NULL and strMemo2 = " IS NULL ".
                        If strPackingOrderID.Length > 0 Then
                            strMemo1 = Chr(34) & Replace(strPackingOrderID, Chr(34), Chr(34) & Chr(34)) & Chr(34)
                            strMemo2 = " = " & strMemo1 & " "
                        Else
                            strMemo1 = "NULL"
                            strMemo2 = " IS NULL "
                        End If
                        ' Only the date part is used in the line filter and the export mark
                        ' below, formatted as MM/dd/yyyy inside # delimiters.
                        datTransDate = rsADO4("TransactionDate")

                        'Create SQL string for selecting the receipt lines
                        If mERPliteModel = ERPliteModel.Pro Then
                            ' The Pro line query returns the converted quantity and price columns.
                            ' Lines are ordered by Control and then TransactionID, which sets the
                            ' order of the bill's lines.
                            strSQL =
                              "SELECT [Inventory Transactions].UnitsShippedConv, [Inventory Transactions].UnitPriceConv, " &
                              "Classes.ClassFullName AS ClassFullName, [Inventory Transactions].TransactionDescription, [Inventory Transactions].UnitsShipped, " &
                              "[Inventory Transactions].UnitPrice, [Inventory Transactions].ProductID, [Inventory Transactions].GLAccount, " &
                              "Products.ProductName, Products.qbFullName AS qbFullName, Products.Manufacturer AS Manufacturer " &
                              "FROM ( [Inventory Transactions] INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) " &
                              "LEFT JOIN Classes ON [Inventory Transactions].ClassID = Classes.ClassID " &
                              "WHERE [Inventory Transactions].[PurchaseOrderID] = " & strPOcriteria &
                              " AND [Inventory Transactions].[CustomerID] > 0 " &
                              "AND [Inventory Transactions].[TransferFromID] <> 10 " &
                              "AND ([Inventory Transactions].[IsExported] = 0 " &
                              " OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[TransactionDate] = #" &
                              datTransDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# AND [Inventory Transactions].[PackingOrderID] " & strMemo2 &
                              " ORDER BY [Inventory Transactions].[Control], [Inventory Transactions].[TransactionID]"
                        Else
                            ' The non-Pro line query has the same filters but only the unconverted
                            ' quantity and price columns.
                            strSQL =
                              "SELECT [Inventory Transactions].TransactionDescription, [Inventory Transactions].UnitsShipped, " &
                              "[Inventory Transactions].UnitPrice, [Inventory Transactions].ProductID, [Inventory Transactions].GLAccount, " &
                              "Products.ProductName, Products.qbFullName AS qbFullName, Products.Manufacturer AS Manufacturer " &
                              "FROM [Inventory Transactions] INNER JOIN Products " &
                              "ON [Inventory Transactions].ProductID = Products.ProductID " &
                              "WHERE [Inventory Transactions].[PurchaseOrderID] = " & strPOcriteria &
                              " AND [Inventory Transactions].[CustomerID] > 0 " &
                              "AND [Inventory Transactions].[TransferFromID] <> 10 " &
                              "AND ([Inventory Transactions].[IsExported] = 0  OR [Inventory Transactions].[IsExported] IS NULL) " &
                              "AND [Inventory Transactions].[TransactionDate] = #" &
                              datTransDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) &
                              "# AND [Inventory Transactions].[PackingOrderID] " & strMemo2 &
                              " ORDER BY [Inventory Transactions].[Control], [Inventory Transactions].[TransactionID] "
                        End If
                        'Get DataReader
                        Try
                            ' The line reader uses cnADO3, leaving the order and pair readers open
                            ' on their own connections.
                            cmADO = New OleDb.OleDbCommand(strSQL, cnADO3)
                            rsADO3 = cmADO.ExecuteReader
                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)
                        End Try

                        ' If a pair has no matching lines, no bill is created, nothing goes into
                        ' saResult and the lines stay unexported.
                        If rsADO3 Is Nothing OrElse Not rsADO3.HasRows Then
                            If rsADO3 IsNot Nothing Then
                                If Not rsADO3.IsClosed Then rsADO3.Close()
                                rsADO3 = Nothing
                            End If
                        Else
                            'Create New Bill in SBA
                            objSbaBill = Nothing
                            ' This inner try covers one bill. A failure here marks only this pair
                            ' as failed, and the loop moves on to the next pair.
                            Try
                                blnError = False

                                ' A new, empty bill is created for the current pair and tied to
                                ' the order's vendor before any lines are added.
                                objSbaBill = mSbaInstance.CreateVendorBill(False, False)
                                objSbaBill.VendorAccount = objSbaSupplier
                                objSbaBill.AllowNegativeInventory = True
                                'This is a hack. Essentially, it allows overfilling of the order (or expense line)
                                objSbaBill.AllowMoreThanUpStreamQuantity = True
                                objSbaBill.AllowLessThanQuantityInvoiced = True

                                'If this is standard lines only, then use dumb labels. Otherwise, add metadata
                                If strMemo1 <> "NULL" Then
                                    ' These labels and the financial date are set only when there
                                    ' is a packing order. Otherwise the bill keeps whatever values
                                    ' CreateVendorBill gave it.
                                    objSbaBill.FriendlyDocumentName = "Vendor Bill (ERPlite)"
                                    ' Order 1234 with packing order P-7 gives the literal prefix
                                    ' followed by " - 1234 - P-7".
                                    objSbaBill.ReferenceNumber = "ERPlite - " & strPO & " - " & strPackingOrderID
                                    objSbaBill.DocumentDisplayNumber = strPackingOrderID
                                    ' The full TransactionDate value from the pair row is used
                                    ' here, not the date-only form used in the SQL filters.
                                    objSbaBill.FinancialDateTime = rsADO4("TransactionDate")
                                End If

                                While rsADO3.Read()
                                    strTemp = rsADO3("ProductID").ToString
                                    LineItem = Nothing
                                    ExpenseLine = Nothing
                                    CommentLine = Nothing
                                    ' All four values are reset for each row, so nothing from the
                                    ' previous line carries over.
                                    internalTypeOfLine = Nothing

                                    ' In the Pro model, each line's type is set by its own data: a
                                    ' product whose Manufacturer is Comment gives a comment line,
                                    ' ProductID 99999999999 gives a GL-account line, and anything
                                    ' else gives an item line.
                                    If mERPliteModel = ERPliteModel.Pro Then
                                        If rsADO3("Manufacturer").ToString = "Comment" Then
                                            internalTypeOfLine = DocumentLineType.Comment
                                        ElseIf strTemp = "99999999999" Then
                                            internalTypeOfLine = DocumentLineType.GeneralLedgerAccount
                                            FINAccountNo = rsADO3("GLAccount").ToString
                                        Else
                                            internalTypeOfLine = DocumentLineType.Item
                                        End If
                                    Else
                                        ' In the non-Pro model, the order's POType decides the
                                        ' type. Inventory orders still turn Comment-manufacturer
                                        ' products into comment lines.
                                        If strPOType = "Inventory" Then
                                            If rsADO3("Manufacturer").ToString = "Comment" Then
                                                internalTypeOfLine = DocumentLineType.Comment
                                            Else
                                                internalTypeOfLine = DocumentLineType.Item
                                            End If
                                        Else
                                            If strPOType = "Expense" Then
                                                internalTypeOfLine = DocumentLineType.GeneralLedgerAccount
                                            Else
                                                ' The non-Pro order query only returns Expense or
                                                ' Inventory orders, so rows from it never reach this
                                                ' branch.
                                                internalTypeOfLine = DocumentLineType.Item
                                            End If
                                        End If
                                    End If

                                    Select Case internalTypeOfLine
                                        Case DocumentLineType.Item
                                            ' The item in the accounting system is looked up by
                                            ' the ProductID text, so its name there must equal the
                                            ' product ID. A missing item fails the whole bill.
                                            objItem = GetItemByName(strTemp)
                                            If objItem Is Nothing Then
                                                Throw New ArgumentException( _
                                                        String.Format("No item found in SBA by the given name ""{0}""",
                                                                      strTemp))
                                            End If
                                            LineItem = objSbaBill.CreateVendorBillLine(internalTypeOfLine)
                                            LineItem.LineItem = objItem
                                            If mERPliteModel = ERPliteModel.Pro Then
                                                ' Option Strict Off lets these object-typed reader
                                                ' values be assigned to the line properties with
                                                ' implicit conversion at run time.
                                                LineItem.Quantity = rsADO3("UnitsShippedConv")
                                                LineItem.UnitPrice = rsADO3("UnitPriceConv")
                                            Else
                                                LineItem.Quantity = rsADO3("UnitsShipped")
                                                LineItem.UnitPrice = rsADO3("UnitPrice")
                                            End If
                                            LineItem.Description = rsADO3("TransactionDescription").ToString


                                        Case DocumentLineType.GeneralLedgerAccount

                                            ' The Pro model resolves the account from each line's
                                            ' GLAccount. The non-Pro model reuses the objFinAcct
                                            ' found for the order.
                                            If mERPliteModel = ERPliteModel.Pro Then
                                                FINAccountNo = rsADO3("GLAccount").ToString
                                                objFinAcct = GetFinancialAccountByName(FINAccountNo)
                                                If objFinAcct Is Nothing Then
                                                    Throw New ArgumentException(String.Format("No Financial Account found in SBA by the given name ""{0}"".", FINAccountNo))
                                                End If
                                            End If
                                            ExpenseLine = objSbaBill.CreateVendorBillLine(internalTypeOfLine)
                                            ExpenseLine.FinancialAccount = objFinAcct
                                            If mERPliteModel = ERPliteModel.Pro Then
                                                ExpenseLine.Quantity = rsADO3("UnitsShippedConv")
                                                ExpenseLine.UnitPrice = rsADO3("UnitPriceConv")
                                            Else
                                                ExpenseLine.Quantity = rsADO3("UnitsShipped")
                                                ExpenseLine.UnitPrice = rsADO3("UnitPrice")
                                            End If
                                            ExpenseLine.Description = rsADO3("TransactionDescription").ToString

                                        Case DocumentLineType.Comment
                                            ' Comment lines carry only a description, with no
                                            ' quantity, price or account.
                                            CommentLine = objSbaBill.CreateVendorBillLine(internalTypeOfLine)
                                            CommentLine.Description = rsADO3("TransactionDescription").ToString

                                            'might still be a comment line in the future, if there are complicated export scenarios
                                        Case Else
                                            Throw New ArgumentException("Unknown Line Type for Receipt.")
                                    End Select

                                End While
                                ' Save is reached only after every line has been built. An
                                ' exception on any line skips Save and goes to the catch, which
                                ' deletes the bill.
                                rsADO3.Close()
                                objSbaBill.Save()

                                ' Clearing this after a successful save stops the catch from
                                ' deleting a bill that was already saved.
                                objSbaBill = Nothing

                            Catch ex As Exception
                                ' The reader is closed here as well, because a failure part way
                                ' through the lines leaves it open on cnADO3.
                                blnError = True
                                If rsADO3 IsNot Nothing AndAlso
                                    Not rsADO3.IsClosed Then rsADO3.Close()

                                ' When PROMPTALLERRORS is False, the message is kept for the
                                ' Failed row in saResult instead of being shown.
                                If Not PROMPTALLERRORS Then
                                    strErrMsg = ex.Message
                                Else
                                    DisplayErrorMsgs(ex, 0)
                                End If

                                ' A bill that was created but not saved is deleted, so a failed
                                ' pair leaves no partial bill in the accounting system.
                                If objSbaBill IsNot Nothing Then
                                    objSbaBill.Delete()
                                    objSbaBill = Nothing
                                End If
                            End Try

                            'A failure occured during or prior to the creation of the Import Bill line
                            ' Items.
                            If blnError Then
                                ' This Failed row holds the quoted order ID, strMemo1 as the
                                ' description, and "Failed - " plus the message with its quotes
                                ' doubled. An empty packing order stores NULL in Description.
                                strSQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" &
                                            strPOcriteria & ", " & strMemo1 & ", " &
                                        """Failed - " &
                                        Replace(strErrMsg, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ")"
                            Else
                                'The Bill seems to have successfully been created.
                                strSQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" &
                                            strPOcriteria & ", " & strMemo1 & ", " &
                                        Chr(34) & "Added" & Chr(34) & ")"
                            End If

                            '1=1. Add records to saResult

                            cmADO = New OleDb.OleDbCommand(strSQL, cnADO1)
                            ' If writing the result row fails, the error is shown, but the export
                            ' flag below is still set when the bill succeeded.
                            Try
                                cmADO.ExecuteNonQuery()
                            Catch ex As Exception
                                DisplayErrorMsgs(ex, 0)
                            End Try

                            '2=2. If no error, update new status IsExported in the Inventory Transactions table
                            If Not blnError Then
                                ' The WHERE clause matches on order, packing order and the receipt's
                                ' date, as the line query does. Every transaction sharing these gets
                                ' IsExported = 1 and today's date, whatever its CustomerID.
                                strSQL = "UPDATE [Inventory Transactions] SET" &
                                    " [IsExported] = 1," &
                                    " [qbExportedDate] = #" & Now().ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#" &
                                    " WHERE PurchaseOrderID = " & strPOcriteria &
                                    " AND PackingOrderID " & strMemo2 &
                                    " AND TransactionDate = #" & datTransDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#;"

                                ' The update runs only after a successful save, so failed pairs
                                ' stay unexported and are picked up again on the next run.
                                cmADO = New OleDb.OleDbCommand(strSQL, cnADO1)
                                Try
                                    cmADO.ExecuteNonQuery()
                                Catch ex As Exception
                                    DisplayErrorMsgs(ex, 0)
                                End Try
                            End If
                            '2=2. END If
                        End If

                    End While 'End Reader of receipts for the PO
                    ' Closing the pair reader frees cnADO4 for the next order's pair query.
                    rsADO4.Close()
                End If

            Catch ex As Exception
                ' This outer catch handles failures outside the per-bill try, such as a missing
                ' vendor or account, or a failure while reading pairs. Both open readers are
                ' closed so their connections can be used for the next order.
                blnError = True
                If rsADO3 IsNot Nothing AndAlso
                    Not rsADO3.IsClosed Then rsADO3.Close()
                If rsADO4 IsNot Nothing AndAlso
                    Not rsADO4.IsClosed Then rsADO4.Close()

                If Not PROMPTALLERRORS Then
                    strErrMsg = ex.Message
                Else
                    DisplayErrorMsgs(ex, 0)
                End If

                ' A single Failed row covers the whole order, using a fixed description in place
                ' of a packing order. Bills already saved for the order earlier keep their own
                ' Added rows.
                strSQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" &
                            strPOcriteria & ", 'All Receipt(s) for this PO', " &
                        """Failed - " &
                        Replace(strErrMsg, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ")"

                cmADO = New OleDb.OleDbCommand(strSQL, cnADO1)
                Try
                    cmADO.ExecuteNonQuery()
                Catch exInsert As Exception
                    DisplayErrorMsgs(exInsert, 0)
                End Try
            End Try

        End While 'End Reader of purchase orders
        ' The outer loop reaches here only when the order reader was opened with rows.
        rsADO1.Close()

' Both the normal path and the no-orders path come through this label, so every reader is closed
' and the session is logged off in one place.
DelObjects_AllReceiptsFor_PO:
        Try
            ' Each reader is closed only if it exists and is still open, because any of them may
            ' already be closed or never opened.
            If rsADO1 IsNot Nothing AndAlso
                Not rsADO1.IsClosed Then rsADO1.Close()
            If rsADO4 IsNot Nothing AndAlso
                Not rsADO4.IsClosed Then rsADO4.Close()
            If rsADO3 IsNot Nothing AndAlso
                Not rsADO3.IsClosed Then rsADO3.Close()
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

        'Logout SBA try
        SbaLogOff()

' Failed connection or logon attempts jump straight here, so only the connections are closed on
' those paths.
Exit_ExportBills:
        Try
            ' Each connection is checked for Closed state first, because this label is reached
            ' even after a partial Open failure.
            If cnADO1 IsNot Nothing AndAlso
                cnADO1.State <> ConnectionState.Closed Then cnADO1.Close()
            If cnADO2 IsNot Nothing AndAlso
                cnADO2.State <> ConnectionState.Closed Then cnADO2.Close()
            If cnADO3 IsNot Nothing AndAlso
                cnADO3.State <> ConnectionState.Closed Then cnADO3.Close()
            If cnADO4 IsNot Nothing AndAlso
                cnADO4.State <> ConnectionState.Closed Then cnADO4.Close()
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

    End Sub
#End Region

End Class
