' Each export run as RunMe joins it, behind the licence; what it leaves is read in the front end and
' in the company file.
Public Class ExportTests

    ' The company's rows of a table, each as its columns joined by "|", sorted.
    Private Shared Function Fields(ByVal server As String, ByVal table As String, ByVal ParamArray columns() As String) As List(Of String)
        Dim rows As DataTable = Company(server).Tables(table)
        ' A table the company doesn't hold gives an empty list, so an assertion sees no rows
        ' rather than a NullReferenceException.
        If rows Is Nothing Then Return New List(Of String)
        ' A requested column the table lacks still adds an empty field, and DBNull prints as
        ' empty, so every string has one field per requested column and the positions line up:
        ' asking for Name, AccountType and SalesPrice of a kit with no price gives "Box|KitItem|".
        ' Ordinal sorting makes the result independent of row order and culture, so the expected
        ' arrays are written in that sorted order.
        Return rows.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", columns.Select(Function(c) If(rows.Columns.Contains(c), row(c).ToString, "")))).OrderBy(Function(text) text, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>
    ''' The sql must name its single result column x. Its values come back joined by "|" in the
    ''' order the inner query gives them. No rows gives an empty string, because group_concat then
    ''' yields NULL, which prints as empty.
    ''' </summary>
    Private Shared Function Column(ByVal fe As String, ByVal sql As String) As String
        Return Query(fe, "SELECT group_concat(x, '|') FROM (" & sql & ")").Rows(0)(0).ToString
    End Function

    <Fact>
    Public Sub ExportItemsAddsOrUpdatesCompanyItemsAndLogsTheRowsItCannotExport()
        ' The products cover each outcome. Bolt is an inventory item with all three accounts. Box
        ' is a Group, sent as a kit. Gloves is already in the company. Nut names an income account
        ' the company lacks. Weird has an item type with no mapping. Old, 99999999999 and the
        ' Comment-manufacturer Note leave no log line at all.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO Products (ProductID, ProductName, ProductDescription, ItemType, ReorderLevel, StandardUnitPrice, UnitPrice, CustUnitPrice, Manufacturer, COGSAcct, AssetAcct, IncomeAcct, ExpenseAcct) VALUES " &
            "('Bolt', 'Bolt ""M6""', 'Bolt, M6', 'Inventory Item', 100, 0.1, 0.05, 0.25, 'Purchased', 'COGS', 'Stock', 'Sales', NULL)," &
            "('Box', 'Box of parts', NULL, 'Group', 0, 0, 0, 20, 'Purchased', NULL, NULL, NULL, NULL)," &
            "('Gloves', 'Gloves', 'Leather gloves', 'Non-inventory Item', 0, 1, 2.5, 5, 'Purchased', NULL, NULL, NULL, NULL)," &
            "('Nut', 'Nut', NULL, 'Service', 0, 0, 0, 1, 'Purchased', NULL, NULL, 'Missing', 'Supplies')," &
            "('Old', 'Old', NULL, 'Service', 0, 0, 0, 9, 'Purchased', NULL, NULL, 'Sales', 'Supplies')," &
            "('Weird', 'Weird', NULL, 'Gadget', 0, 0, 0, 1, 'Purchased', NULL, NULL, NULL, NULL)," &
            "('99999999999', 'Tax', NULL, 'Service', 0, 0, 0, 1, 'Purchased', NULL, NULL, 'Sales', 'Supplies')," &
            "('Note', 'Note', NULL, 'Service', 0, 0, 0, 1, 'Comment', NULL, NULL, 'Sales', 'Supplies');")
        Dim server As String = NewCompany()
        ' Dialogs runs the export and collects what it shows. Empty means no message box appeared,
        ' even for the failing items, whose failures go to the log instead.
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ExportItems()))
        Dim logged As List(Of String) = Results(fe)
        ' Added or Updated follows whether the company already had the item. The failure text
        ' names the missing account by its front-end name.
        Assert.Equal(New String() {"Bolt|Inventory Item|Added", "Box|Group|Added", "Gloves|Non-inventory Item|Updated", "Nut|Service|Failed - Income Financial Account not found in SBA 'Missing'"}, logged.Take(4))
        ' The unknown-type message goes on past the item's name, so only its start is fixed.
        Assert.StartsWith("Weird|Gadget|Failed - An Item was found in Item list which was of unknown type:  Weird", logged(4))
        ' Five lines in all: Old, 99999999999 and Note produce none.
        Assert.Equal(5, logged.Count)
        ' Only items the company accepted are marked imported; the failed Nut and Weird rows are
        ' not.
        Assert.Equal("Bolt|Box|Gloves", Column(fe, "SELECT ProductID AS x FROM Products WHERE qbIsImported = 1 ORDER BY ProductID"))
        ' These are items the company holds before the export that this test doesn't check.
        Dim untouched As String() = {"12"" Pipe", "Fitting", "Kit"}
        ' ProductName goes to SalesDescription with its quotes, ProductDescription to
        ' PurchaseDescription, CustUnitPrice to SalesPrice, UnitPrice to PurchasePrice,
        ' StandardUnitPrice to SalesStandardCost and ReorderLevel to ReorderPoint. IncomeAcct,
        ' AssetAcct and COGSAcct go to the sales, purchase and COGS accounts. The kit takes only
        ' its description and price. Gloves keeps the company's sales description "Work gloves"
        ' and its accounts where the front end's are null. Old keeps its company price of 1 rather
        ' than 9, so it was never sent.
        Assert.Equal(New String() {
            "Bolt|InventoryItem|Bolt ""M6""|Bolt, M6|0.25|0.05|0.1|100|Sales|Stock|COGS",
            "Box|KitItem|Box of parts||20||||||",
            "Gloves|NonInventoryItem|Work gloves|Leather gloves|5|2.5|1||Sales|Supplies|",
            "Old|ServiceItem|||1||||||"},
            Fields(server, "Item", "Name", "AccountType", "SalesDescription", "PurchaseDescription", "SalesPrice", "PurchasePrice", "SalesStandardCost", "ReorderPoint", "SalesFinancialAccount", "PurchaseFinancialAccount", "CogsFinancialAccount").
                Where(Function(item) Not untouched.Contains(item.Split("|"c)(0))))
    End Sub

    <Fact>
    Public Sub ExportBillsMakesOneBillAReceiptAndMarksWhatItExported()
        ' PO1's receipt PK1 holds an item row, a comment row and a row with CustomerID 0, and its
        ' receipt PK2 holds an item the company lacks. PO2 is an Expense order with an
        ' AccountNumber and two dates on one receipt, one row with IsExported NULL. PO3's supplier
        ' is missing from the company, PO4 is a physical count and PO5 has status 1.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO Suppliers (SupplierID, SupplierName) VALUES (1, 'Pipe ""Works""'), (2, 'Nobody Inc');" &
            "INSERT INTO Products (ProductID, Manufacturer) VALUES ('12"" Pipe', 'Purchased'), ('Note', 'Comment'), ('Lost', 'Purchased'), ('Paper', 'Purchased');" &
            "INSERT INTO [Purchase Orders] (PurchaseOrderID, [UserDefinable 1], SupplierID, StatusID, AccountNumber) VALUES " &
            "('PO1', 'Inventory', 1, 2, NULL), ('PO2', 'Expense', 1, 2, 'Supplies'), ('PO3', 'Inventory', 2, 2, NULL), ('PO4', 'PhysicalCount', 1, 2, NULL), ('PO5', 'Inventory', 1, 1, NULL);" &
            "INSERT INTO [Inventory Transactions] (PurchaseOrderID, PackingOrderID, TransactionDate, ProductID, TransactionDescription, UnitsShipped, UnitPrice, CustomerID, TransferFromID, Control, IsExported) VALUES " &
            "('PO1', 'PK1', '2026-01-05 00:00:00', '12"" Pipe', 'Pipe', 10, 7.5, 1, 0, 1, 0)," &
            "('PO1', 'PK1', '2026-01-05 00:00:00', 'Note', 'Deliver ""today""', 0, 0, 1, 0, 2, 0)," &
            "('PO1', 'PK1', '2026-01-05 00:00:00', '12"" Pipe', 'Not a sale', 1, 1, 0, 0, 3, 0)," &
            "('PO1', 'PK2', '2026-01-09 00:00:00', 'Lost', 'Lost item', 1, 1, 1, 0, 1, 0)," &
            "('PO2', 'PK3', '2026-01-06 00:00:00', 'Paper', 'Paper', 3, 2, 1, 0, 1, NULL)," &
            "('PO2', 'PK3', '2026-01-08 00:00:00', 'Paper', 'Paper', 1, 2, 1, 0, 1, 0)," &
            "('PO3', 'PK4', '2026-01-07 00:00:00', '12"" Pipe', 'Pipe', 1, 7.5, 1, 0, 1, 0)," &
            "('PO4', 'PK5', '2026-01-07 00:00:00', '12"" Pipe', 'Pipe', 1, 7.5, 1, 0, 1, 0)," &
            "('PO5', 'PK6', '2026-01-07 00:00:00', '12"" Pipe', 'Pipe', 1, 7.5, 1, 0, 1, 0);")
        Dim server As String = NewCompany()
        ' Where the calendar is not the Gregorian one, the dates that the SQL names are still Gregorian.
        Assert.Empty(Dialogs(Sub() InCulture("th-TH", Sub() NewSba(fe, server).ExportBills())))
        ' A failing receipt fails alone: PK2 fails while PK1 of the same order goes through. A
        ' missing vendor fails the whole order under one line. PK3's rows on two dates make two
        ' bills and two Added lines, and the NULL IsExported row goes out like the 0 ones. PO4 and
        ' PO5 leave no line.
        Assert.Equal(New String() {"PO1|PK1|Added", "PO1|PK2|Failed - No item found in SBA by the given name ""Lost""", "PO2|PK3|Added", "PO2|PK3|Added",
                                   "PO3|All Receipt(s) for this PO|Failed - No vendor/supplier found in SBA by the given name ""Nobody Inc""."}, Results(fe))
        ' Only the receipts that became bills are stamped IsExported = 1 with today's date. PK2
        ' and the orders that failed or were skipped are not.
        Assert.Equal("PO1 PK1 " & Today.ToString("yyyy-MM-dd") & "|PO2 PK3 " & Today.ToString("yyyy-MM-dd"),
                     Column(fe, "SELECT DISTINCT PurchaseOrderID || ' ' || PackingOrderID || ' ' || substr(qbExportedDate, 1, 10) AS x FROM [Inventory Transactions] WHERE IsExported = 1 ORDER BY x"))
        ' The Select cuts the last field, FinancialDateTime, down to its first ten characters. For
        ' a string of length n whose last field has length m, Substring(0, n - m + 10) keeps
        ' everything through the date part and drops the time, whose text varies. The reference
        ' number joins a fixed prefix, the PO and the packing order; the display number is the
        ' packing order.
        Assert.Equal(New String() {"1|VendorBill|Pipe ""Works""|ERPlite - PO1 - PK1|PK1|2026-01-05", "2|VendorBill|Pipe ""Works""|ERPlite - PO2 - PK3|PK3|2026-01-06", "3|VendorBill|Pipe ""Works""|ERPlite - PO2 - PK3|PK3|2026-01-08"},
                     Fields(server, "Document", "ID", "Kind", "Account", "ReferenceNumber", "DocumentDisplayNumber", "FinancialDateTime").Select(Function(d) d.Substring(0, d.Length - d.Split("|"c).Last.Length + 10)))
        ' PO1's rows become an Item line (quantity from UnitsShipped, price from UnitPrice) and a
        ' Comment line carrying the description with its quotes. PO2, an Expense order, gives
        ' GeneralLedgerAccount lines on its AccountNumber. The CustomerID 0 row is on no line.
        Assert.Equal(New String() {"1|Comment|||||Deliver ""today""", "1|Item|12"" Pipe||10|7.5|Pipe", "2|GeneralLedgerAccount||Supplies|3|2|Paper", "3|GeneralLedgerAccount||Supplies|1|2|Paper"},
                     Fields(server, "DocumentLine", "DocumentID", "LineType", "Item", "FinancialAccount", "Quantity", "UnitPrice", "Description"))
    End Sub

    <Fact>
    Public Sub ExportInvoicesMakesOneInvoiceAPackingOrderWithItsItemKitDescriptionAndTaxLines()
        Dim fe As String = NewFrontEnd(sql:=InvoiceOrders)
        Dim server As String = NewCompany()
        Assert.Empty(Dialogs(Sub() InCulture("th-TH", Sub() NewSba(fe, server).ExportInvoices())))
        ' A tax row posted to an account the company lacks fails only PK2. An unknown customer
        ' fails all of SO2 under one line. XO3 and SO4 give neither a log line nor an invoice.
        Assert.Equal(New String() {"SO1|PK1|Added", "SO1|PK2|Failed - No Financial Account found in SBA by the given name ""No Such"".",
                                   "SO2|All Shipment(s) for this SO|Failed - No customer found in SBA by the given name ""Stranger""."}, Results(fe))
        ' Only PK1's rows are stamped as exported.
        Assert.Equal("SO1 PK1 " & Today.ToString("yyyy-MM-dd"), Column(fe, "SELECT DISTINCT SalesOrderID || ' ' || PackingOrderID || ' ' || substr(qbExportedDate, 1, 10) AS x FROM [Inventory Transactions] WHERE IsExported = 1"))
        ' Exactly one invoice, made from PK1 and billed to customer 1, with the same reference and
        ' display numbering as bills.
        Assert.Equal(New String() {"1|SalesInvoice|Acme ""Best""|ERPlite - SO1 - PK1|PK1"}, Fields(server, "Document", "ID", "Kind", "Account", "ReferenceNumber", "DocumentDisplayNumber"))
        ' Each row picks its line type. The Group product gives a kit line, the
        ' Comment-manufacturer product a description line, and product 99999999999 a tax line
        ' posted to its GLAccount. The row with UnitsShipped 0 is left off.
        Assert.Equal(New String() {"SalesInvoiceDescriptionLine|||||Thank ""you""", "SalesInvoiceItemLine|Gloves||2|4|Gloves", "SalesInvoiceKitLine|Kit||1|50|Kit", "SalesInvoiceTaxLine||Tax Payable|1|3.6|Sales tax"},
                     Fields(server, "DocumentLine", "LineType", "Item", "FinancialAccount", "Quantity", "UnitPrice", "Description"))
    End Sub

    <Fact>
    Public Sub OnAProFrontEndBillsAndInvoicesTakeTheConvertedFiguresAndEachLedgerLineItsOwnAccount()
        ' Each row carries raw and converted figures (UnitsShippedConv, UnitPriceConv), and the
        ' 99999999999 rows carry their own GLAccount. PO1 has no order kind set and PO2 is a
        ' physical count.
        Dim fe As String = NewFrontEnd(pro:=True, sql:="INSERT INTO Suppliers (SupplierID, SupplierName) VALUES (1, 'Pipe ""Works""');" &
            "INSERT INTO Customers (CustomerID, CustomerName) VALUES (1, 'Acme ""Best""');" &
            "INSERT INTO CustomersExtraShipTo (CustomerExtraID, CustomerID, [Default]) VALUES (1, 1, -1);" &
            "INSERT INTO Products (ProductID, ItemType, Manufacturer) VALUES ('12"" Pipe', 'Inventory Item', 'Purchased'), ('Gloves', 'Non-inventory Item', 'Purchased'), ('Note', NULL, 'Comment'), ('99999999999', NULL, 'Purchased');" &
            "INSERT INTO [Purchase Orders] (PurchaseOrderID, [UserDefinable 1], SupplierID, StatusID) VALUES ('PO1', NULL, 1, 2), ('PO2', 'PhysicalCount', 1, 2);" &
            "INSERT INTO [Sales Orders] (SalesOrderID, SOAutoID, CustomerID, ShipToID, StatusID) VALUES ('SO1', 1, 1, 1, 2);" &
            "INSERT INTO [Inventory Transactions] (PurchaseOrderID, SalesOrderID, PackingOrderID, TransactionDate, ProductID, TransactionDescription, UnitsShipped, UnitsShippedConv, UnitPrice, UnitPriceConv, GLAccount, CustomerID, TransferFromID, Control) VALUES " &
            "('PO1', NULL, 'PK1', '2026-01-05 00:00:00', '12"" Pipe', 'Pipe', 10, 2, 7.5, 37.5, NULL, 1, 0, 1)," &
            "('PO1', NULL, 'PK1', '2026-01-05 00:00:00', '99999999999', 'Freight', 1, 1, 9, 5, 'Supplies', 1, 0, 2)," &
            "('PO1', NULL, 'PK1', '2026-01-05 00:00:00', 'Note', 'Call first', 0, 0, 0, 0, NULL, 1, 0, 3)," &
            "('PO2', NULL, 'PK2', '2026-01-05 00:00:00', '12"" Pipe', 'Count', 1, 1, 1, 1, NULL, 1, 0, 1)," &
            "(NULL, 'SO1', 'PK3', '2026-02-03 00:00:00', 'Gloves', 'Gloves', 2, 1, 4, 8, NULL, 1, 0, 1)," &
            "(NULL, 'SO1', 'PK3', '2026-02-03 00:00:00', '99999999999', 'Sales tax', 1, 1, 0.3, 0.6, 'Tax Payable', 1, 0, 2);")
        Dim server As String = NewCompany()
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ExportBills()))
        Assert.Equal(New String() {"PO1|PK1|Added"}, Results(fe))
        ' Each run's log holds only that run's lines, so the invoice run shows SO1 alone.
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ExportInvoices()))
        Assert.Equal(New String() {"SO1|PK3|Added"}, Results(fe))
        ' On the bill the pipe takes both converted figures (2 at 37.5), and freight takes the
        ' converted price 5 on its own Supplies account. On the invoice the gloves take the raw
        ' quantity 2 with the converted price 8, and tax takes the converted 0.6. Document IDs run
        ' on across bills and invoices, so the invoice is 2 and PO2 made none.
        Assert.Equal(New String() {"1|Comment|||||Call first", "1|GeneralLedgerAccount||Supplies|1|5|Freight", "1|Item|12"" Pipe||2|37.5|Pipe",
                                   "2|SalesInvoiceItemLine|Gloves||2|8|Gloves", "2|SalesInvoiceTaxLine||Tax Payable|1|0.6|Sales tax"},
                     Fields(server, "DocumentLine", "DocumentID", "LineType", "Item", "FinancialAccount", "Quantity", "UnitPrice", "Description"))
    End Sub

    ''' <summary>
    ''' SO1's PK1 holds one row of each line kind plus an unshipped row, and its PK2 posts tax to an
    ''' account the company lacks. SO2's customer isn't in the company. XO3 has SO1's customer,
    ''' ship-to and status but a different ID, and SO4 has status 1.
    ''' </summary>
    Private Const InvoiceOrders As String =
        "INSERT INTO Customers (CustomerID, CustomerName) VALUES (1, 'Acme ""Best""'), (2, 'Stranger');" &
        "INSERT INTO CustomersExtraShipTo (CustomerExtraID, CustomerID, Address, [Default]) VALUES (1, 1, '1 Main St', -1), (2, 2, NULL, -1);" &
        "INSERT INTO [Sales Orders] (SalesOrderID, SOAutoID, CustomerID, ShipToID, StatusID) VALUES ('SO1', 1, 1, 1, 2), ('SO2', 2, 2, 2, 2), ('XO3', 3, 1, 1, 2), ('SO4', 4, 1, 1, 1);" &
        "INSERT INTO Products (ProductID, ItemType, Manufacturer) VALUES ('Gloves', 'Non-inventory Item', 'Purchased'), ('Kit', 'Group', 'Purchased'), ('Note', NULL, 'Comment'), ('99999999999', NULL, 'Purchased');" &
        "INSERT INTO [Inventory Transactions] (SalesOrderID, PackingOrderID, TransactionDate, ProductID, TransactionDescription, UnitsShipped, UnitPrice, GLAccount, CustomerID, TransferFromID, IsExported) VALUES " &
        "('SO1', 'PK1', '2026-02-03 00:00:00', 'Gloves', 'Gloves', 2, 4, NULL, 1, 0, 0)," &
        "('SO1', 'PK1', '2026-02-03 00:00:00', 'Kit', 'Kit', 1, 50, NULL, 1, 0, 0)," &
        "('SO1', 'PK1', '2026-02-03 00:00:00', 'Note', 'Thank ""you""', 1, 0, NULL, 1, 0, 0)," &
        "('SO1', 'PK1', '2026-02-03 00:00:00', '99999999999', 'Sales tax', 1, 3.6, 'Tax Payable', 1, 0, 0)," &
        "('SO1', 'PK1', '2026-02-03 00:00:00', 'Gloves', 'Not shipped', 0, 4, NULL, 1, 0, 0)," &
        "('SO1', 'PK2', '2026-02-04 00:00:00', 'Gloves', 'Gloves', 1, 4, NULL, 1, 0, 0)," &
        "('SO1', 'PK2', '2026-02-04 00:00:00', '99999999999', 'Sales tax', 1, 0.3, 'No Such', 1, 0, 0)," &
        "('SO2', 'PK3', '2026-02-04 00:00:00', 'Gloves', 'Gloves', 1, 4, NULL, 2, 0, 0)," &
        "('XO3', 'PK4', '2026-02-04 00:00:00', 'Gloves', 'Gloves', 1, 4, NULL, 1, 0, 0)," &
        "('SO4', 'PK5', '2026-02-04 00:00:00', 'Gloves', 'Gloves', 1, 4, NULL, 1, 0, 0);"

End Class
