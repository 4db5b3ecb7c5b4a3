' Copies shipped sales order lines not yet marked exported from the local OLE DB tables into the
' accounting library as sales invoices, one per sales order and packing order pair, and records
' each outcome as a row in saResult. ExportInvoices nests three readers (sales orders, their
' distinct packing orders, then that pair's lines), each on its own connection, while a fourth
' connection writes result rows and the IsExported marks that stop lines being exported twice. It
' calls SbaLogOn before any invoice work and SbaLogOff afterwards; both share mSbaInstance and the
' log-on flags. GetCustomerByName finds each order's bill-to customer.
Option Strict Off
Option Explicit On

#Region "Imports Statements"
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.BusinessSolutions.SmallBusinessAccounting
Imports Microsoft.Win32

#End Region


Partial Public Class ClsSBA

#Region "Reentrancy Variables to Cover Code Paths"
    'There are 3 ways that error handling can be reentered:
    '  1) An error results and DisplayErrorMsgs needs to show it but DisplayErrorMsgs contains an error
    '  2) Within the code for a function or sub, a call to a function or sub results in that function 
    '     contains a call to the original function/sub. IE) A->B and B->A
    '  3) DoEvents is called and then the code from (2) occurs     

#End Region

    ''' <summary>
    ''' A failure on one packing order's invoice is written to saResult and the loop moves on to the
    ''' next packing order. A failure outside that per-invoice Try writes one row for the whole
    ''' sales order and moves on to the next order; invoices already saved for that order are not
    ''' undone by that catch.
    ''' </summary>
    Public Sub ExportInvoices()
        ' Runs before the validity check, so saResult is handled on every call, including one that
        ' exits at the check below.
        ClearTableData("saResult")

#Region "Check CrypKey Validity"
        ' Exits before any connection is opened, so nothing needs closing on this path;
        ' mCrypKeyMsg supplies the reason shown to the user.
        If Not CrypkeyIsValid() Then
            DisplayErrorMsgsString("Cannot complete required function because:" & System.Environment.NewLine & _
                System.Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
            Exit Sub
        End If
#End Region

#Region "Open Connections to Table(s)"
        ' Becomes True only when all four Open calls succeed; if a later Open throws, the earlier
        ' connections stay open until the close region at the end of the method.
        Dim OpenConnectionsSuccess As Boolean = False

        ' An OleDbConnection is busy while one of its data readers is open, so the main reader,
        ' the two nested readers and the INSERT/UPDATE commands each get their own connection on
        ' the same connection string.
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim Rs1Conn As New System.Data.OleDb.OleDbConnection
        Dim Rs2Conn As New System.Data.OleDb.OleDbConnection
        Dim Rs3Conn As New System.Data.OleDb.OleDbConnection

        Conn.ConnectionString = feConnectionString
        Rs1Conn.ConnectionString = feConnectionString
        Rs2Conn.ConnectionString = feConnectionString
        Rs3Conn.ConnectionString = feConnectionString

        Try
            Conn.Open()
            Rs1Conn.Open()
            Rs2Conn.Open()
            Rs3Conn.Open()
            OpenConnectionsSuccess = True
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try
#End Region

#Region "Use Connection to Table(s)"
        If OpenConnectionsSuccess Then
            ' Invoice work happens only after a successful log on, and SbaLogOff runs only inside
            ' this branch, after every reader has been closed.
            If SbaLogOn() Then

#Region "Enumerate Sales Invoices"

                'Created (if needed) and destroyed (if needed) at end in the Failure route 
                '  if Failure occurs and the (record(set) related) invoice was created.  
                'Not shared because of this.
                Dim ProposedSbaInvoice As ISalesInvoice = Nothing

                ' Declared outside the loops so the cleanup after the main loop can close
                ' whichever reader is still open.
                Dim MainRs As OleDbDataReader = Nothing
                Dim FirstLevelNestedRs As OleDbDataReader = Nothing
                Dim SecondLevelNestedRs As OleDbDataReader = Nothing

                ' For each line in the main datareader (main and first two levels of nests are 
                '  shared between Pro and Local)...
                ' For each line in the secondlevelnested datareader (first and second levels
                '  of nests are shared between Pro and Local)...
                Dim ModifiedSelectStatement As String '= "Modified" to allow for easy revision
                ' Both queries return one row per sales order that still has an exportable line:
                ' ID starting with SO, StatusID not 1, line CustomerID not 0, IsExported 0 or
                ' NULL, UnitsShipped above 0 and TransferFromID not 10. GROUP BY removes the
                ' duplicates the line join creates, and ORDER BY SOAutoID sets the export order.
                ' Pro also returns ClassFullName and Initials through LEFT JOINs, so orders with
                ' no class or rep still appear.
                If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                    ModifiedSelectStatement = "SELECT [Sales Orders].SalesOrderID AS SalesOrderID, [Sales Orders].SOAutoID AS SOAutoID, ST.[ShippingTerm], " & _
                        "Cust.CustomerName AS CustomerName, " & _
                        "CE.Address AS Address, CE.City AS City, " & _
                        "CE.StateOrProvince AS StateOrProvince, CE.PostalCode AS PostalCode, CE.Country AS Country, Classes.ClassFullName AS ClassFullName, " & _
                        "Employees.Initials AS Initials " & _
                        "FROM ( ( ( ( ( ( [Sales Orders] INNER JOIN [Inventory Transactions] ON [Sales Orders].SalesOrderID = [Inventory Transactions].SalesOrderID ) INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) INNER JOIN [CustomersExtraShipTo] CE ON [Sales Orders].ShipToID = CE.CustomerExtraID ) INNER JOIN [Customers] Cust ON Cust.CustomerID = [Sales Orders].CustomerID ) LEFT JOIN [Shipping Terms] ST ON [Sales Orders].ShippingTermID = ST.ShippingTermID ) LEFT JOIN [Classes] ON [Sales Orders].ClassID = [Classes].ClassID ) LEFT JOIN [Employees] ON [Sales Orders].SalesRepID = [Employees].EmployeeID " & _
                        "WHERE [Sales Orders].[SalesOrderID] LIKE ""SO%"" AND " & _
                        " NOT([Sales Orders].[StatusID] = 1) AND [Inventory Transactions].[CustomerID] <> 0 AND ([Inventory Transactions].[IsExported] = 0 OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[UnitsShipped] > 0 AND [Inventory Transactions].[TransferFromID] <> 10 GROUP BY [Sales Orders].SalesOrderID, [Sales Orders].SOAutoID, ST.[ShippingTerm], Cust.CustomerName, CE.Address, CE.City, CE.StateOrProvince, CE.PostalCode, CE.Country, Classes.ClassFullName, Employees.Initials ORDER BY [Sales Orders].[SOAutoID] "
                Else
                    ModifiedSelectStatement = "SELECT  [Sales Orders].SalesOrderID AS SalesOrderID, [Sales Orders].SOAutoID AS SOAutoID, ST.[ShippingTerm], " & _
                        "Cust.CustomerName AS CustomerName, " & _
                        "CE.Address AS Address, CE.City AS City, " & _
                        "CE.StateOrProvince AS StateOrProvince, CE.PostalCode AS PostalCode, CE.Country AS Country FROM ( ( ( ( [Sales Orders] INNER JOIN [Inventory Transactions] ON [Sales Orders].SalesOrderID = [Inventory Transactions].SalesOrderID ) INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) INNER JOIN [CustomersExtraShipTo] CE ON [Sales Orders].ShipToID = CE.CustomerExtraID ) INNER JOIN [Customers] Cust ON Cust.CustomerID = [Sales Orders].CustomerID ) LEFT JOIN [Shipping Terms] ST ON [Sales Orders].ShippingTermID = ST.ShippingTermID WHERE [Sales Orders].[SalesOrderID] LIKE ""SO%"" AND  [Sales Orders].[StatusID] <> 1 AND [Inventory Transactions].[CustomerID] <> 0 AND ([Inventory Transactions].[IsExported] = 0 OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[UnitsShipped] > 0 AND [Inventory Transactions].[TransferFromID] <> 10 GROUP BY [Sales Orders].SalesOrderID, [Sales Orders].SOAutoID, ST.[ShippingTerm], Cust.CustomerName, CE.Address, CE.City, CE.StateOrProvince, CE.PostalCode, CE.Country ORDER BY [Sales Orders].[SOAutoID] "
                End If

                'Main query
                MainRs = Nothing

                ' If the query throws, the error is shown and MainRs stays Nothing, which the
                ' check below treats like an empty result.
                Try
                    Dim MainCmd As New OleDbCommand(ModifiedSelectStatement, Rs1Conn)
                    'Main recordset for primary sales invoice info. This recordset is shared
                    '  between Pro and Local
                    MainRs = MainCmd.ExecuteReader
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try

                'Does main RS contain data?
                If MainRs Is Nothing OrElse Not MainRs.HasRows Then
                    ' With no sales orders to export, the reader is closed and control goes
                    ' straight to cleanup and log off; no saResult rows are written.
                    If MainRs IsNot Nothing Then MainRs.Close()
                Else

                    ' Declared outside the loop so the outer catch can still build its failure row
                    ' from SOItem after an error partway through a sales order.
                    Dim SQL As String
                    Dim SalesOrderID As String
                    Dim SOItem As String
                    Dim BillToName As String
                    Dim PackingOrderID As String

                    'Main Loop
                    While MainRs.Read

                        ' Reset to False before each invoice attempt and set True by either catch
                        ' below.
                        Dim Rec As Boolean
                        Dim ErrorMessage As String

                        Try
                            SalesOrderID = MainRs("SalesOrderID").ToString 'Get next line number
                            ' Builds a double-quoted SQL literal with embedded quotes doubled, for
                            ' example SO"5 becomes "SO""5". SOItem is pasted into SQL2, SQL, the
                            ' saResult INSERTs and the export UPDATE.
                            SOItem = """" & Replace(SalesOrderID, """", """""") & """" 'Fully quotes value

                            BillToName = MainRs("CustomerName").ToString

                            ' The customer is resolved once per sales order from CustomerName; a
                            ' miss throws to the outer catch, which records one failed row
                            ' covering all of the order's shipments and skips to the next order.
                            Dim SbaBillToCustomer As ICustomerAccount = GetCustomerByName(BillToName)
                            If SbaBillToCustomer Is Nothing Then
                                Throw New ArgumentException(String.Format("No customer found in SBA by the given name ""{0}"".", BillToName))
                            End If

                            'SQL Statement to get PackingOrders
                            'First Level Nested Recordset

                            'elsewhere in this model the packing list id is grouped by, so we use a distinct to find the packing order
                            Dim SQL2 As String = "SELECT DISTINCT [Inventory Transactions].PackingOrderID AS PackingOrderID" & _
                                     " FROM [Inventory Transactions] INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID" & _
                                     " WHERE [Inventory Transactions].SalesOrderID = " & SOItem & _
                                     " AND [Inventory Transactions].[CustomerID] <> 0 AND ([Inventory Transactions].[IsExported] = 0" & _
                                     " OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[UnitsShipped] > 0" & _
                                     " AND [Inventory Transactions].[TransferFromID] <> 10" & _
                                     " ORDER BY [Inventory Transactions].PackingOrderID;"

                            ' SQL2 repeats the line filters of the main query, so only packing
                            ' orders that still have exportable lines come back; each distinct
                            ' PackingOrderID, including NULL, becomes its own invoice.
                            FirstLevelNestedRs = Nothing
                            Try
                                ' Runs on Rs2Conn so this reader can stay open while MainRs is
                                ' still reading on Rs1Conn.
                                Dim RsCmd2 As New OleDbCommand(SQL2, Rs2Conn)
                                FirstLevelNestedRs = RsCmd2.ExecuteReader
                            Catch ex As Exception
                                DisplayErrorMsgs(ex, 0)
                            End Try

                            ' A sales order with no matching packing orders produces no saResult
                            ' row.
                            If Not FirstLevelNestedRs.HasRows Then
                                FirstLevelNestedRs.Close()
                            Else
                                'FirstLevelNested loop starts off linked to main loop (.Read()'s down). Loops
                                '  within itself until FirstLevelNestedRs.Read() returns false. At that point
                                '  FirstLevelNested looping stops but calling (wraping routine) continues
                                '  because MainRs.Read() is called. This causes a .Read() on MainRs, returning
                                '  to main loop processing from nested processing.
                                While FirstLevelNestedRs.Read
                                    ' A NULL PackingOrderID arrives here as an empty string,
                                    ' because DBNull.ToString returns String.Empty, and the test
                                    ' below sends it to the NULL branch.
                                    PackingOrderID = FirstLevelNestedRs("PackingOrderID").ToString 'PackingOrderID from data table record linked to a SOAuto
                                    Dim PoItem As String '''PackingOrderID formatted for insertion in SQL 
                                    Dim PackingOrderString2 As String 'is of the form "= 'PackingOrderID' " or "IS NULL "

                                    'Format vars to avoid errors at runtime
                                    If 0 < PackingOrderID.Length Then
                                        PoItem = """" & Replace(PackingOrderID, """", """""") & """"
                                        PackingOrderString2 = " = " & PoItem & " "
                                    Else
                                        PoItem = "NULL"
                                        PackingOrderString2 = " IS NULL "
                                    End If

                                    ' Selects the lines of one sales order and packing order pair
                                    ' with the same export filters as the outer queries. Pro also
                                    ' reads the Conv quantity and price columns and each line's
                                    ' own class through a LEFT JOIN.
                                    If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                                        SQL = "SELECT [Inventory Transactions].UnitsShipped, " & _
                                            " [Inventory Transactions].UnitsShippedConv, [Inventory Transactions].UnitPrice, [Inventory Transactions].UnitPriceConv, [Inventory Transactions].TransactionDate, [Inventory Transactions].TransactionDescription, [Inventory Transactions].ProductID, [Inventory Transactions].GLAccount, " & _
                                            "Products.ProductName, Products.ItemType As ItemType, Products.qbFullName As qbFullName, Products.Manufacturer As Manufacturer, Classes.ClassFullName AS ClassFullName FROM ( [Inventory Transactions] " & _
                                            "INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID )" & _
                                            " LEFT JOIN Classes ON [Inventory Transactions].ClassID = Classes.ClassID " & _
                                            "WHERE [Inventory Transactions].SalesOrderID = " & SOItem & " AND [Inventory Transactions].[CustomerID] <> 0 AND ([Inventory Transactions].[IsExported] = 0 " & _
                                            " OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[UnitsShipped] > 0 AND [Inventory Transactions].[TransferFromID] <> 10 AND [Inventory Transactions].PackingOrderID " & PackingOrderString2 & ";"

                                    Else
                                        SQL = "SELECT [Inventory Transactions].UnitsShipped, " & _
                                        "[Inventory Transactions].UnitPrice, [Inventory Transactions].TransactionDate, [Inventory Transactions].TransactionDescription, [Inventory Transactions].ProductID, [Inventory Transactions].GLAccount, " & _
                                        "Products.ProductName, Products.ItemType As ItemType, Products.qbFullName As qbFullName, Products.Manufacturer As Manufacturer FROM ( [Inventory Transactions] " & _
                                        "INNER JOIN Products ON [Inventory Transactions].ProductID = Products.ProductID ) " & _
                                        "WHERE [Inventory Transactions].SalesOrderID = " & SOItem & " AND [Inventory Transactions].[CustomerID] <> 0 AND ([Inventory Transactions].[IsExported] = 0 " & _
                                        " OR [Inventory Transactions].[IsExported] IS NULL) AND [Inventory Transactions].[UnitsShipped] > 0 AND [Inventory Transactions].[TransferFromID] <> 10 AND [Inventory Transactions].PackingOrderID " & PackingOrderString2 & ";"

                                    End If

                                    SecondLevelNestedRs = Nothing
                                    Try
                                        ' Runs on Rs3Conn because Rs1Conn and Rs2Conn still hold
                                        ' open readers.
                                        Dim RsCmd3 As New OleDbCommand(SQL, Rs3Conn)
                                        SecondLevelNestedRs = RsCmd3.ExecuteReader
                                    Catch ex As Exception
                                        DisplayErrorMsgs(ex, 0)
                                    End Try

                                    ' With no lines, no invoice is created and neither a saResult
                                    ' row nor an export mark is written for this packing order.
                                    If Not SecondLevelNestedRs.HasRows Then
                                        SecondLevelNestedRs.Close()
                                    Else

                                        ' Cleared before creating, so the catch below deletes only
                                        ' an invoice made in this attempt and never one already
                                        ' saved for the previous packing order.
                                        ProposedSbaInvoice = Nothing
                                        Try
                                            'Initalize Invoice
                                            Rec = False

                                            ' The new invoice is tied to the customer found for
                                            ' the sales order, and the three Allow flags are set
                                            ' before any line is added.
                                            ProposedSbaInvoice = mSbaInstance.CreateSalesInvoice(False)
                                            ProposedSbaInvoice.CustomerAccount = SbaBillToCustomer
                                            ProposedSbaInvoice.AllowNegativeInventory = True
                                            ProposedSbaInvoice.AllowMoreThanUpStreamQuantity = True
                                            ProposedSbaInvoice.AllowLessThanQuantityInvoiced = True

                                            'Set SbaInvoice's header properties
                                            If PoItem <> "NULL" Then
                                                ProposedSbaInvoice.FriendlyDocumentName = "Invoice (ERPlite)"
                                                ProposedSbaInvoice.ReferenceNumber = "ERPlite - " & SalesOrderID & " - " & PackingOrderID
                                                ProposedSbaInvoice.DocumentDisplayNumber = PackingOrderID
                                            End If

                                            'Enumerate Second Level Nested Recordset's Lines
                                            While SecondLevelNestedRs.Read

                                                'Set Date for each line
                                                ProposedSbaInvoice.FinancialDateTime = SecondLevelNestedRs("TransactionDate")

                                                ' The financial date assigned just above is
                                                ' overwritten for every row, so the saved invoice
                                                ' carries the TransactionDate of the last row read.
                                                ' NestProduct is the ProductID as text and is the
                                                ' name passed to GetItemByName.
                                                Dim NestProduct As String = SecondLevelNestedRs("ProductID").ToString
                                                Dim SbaSalesInvoiceItemLine As IItemLine = Nothing
                                                Dim SbaSalesInvoiceKitLine As IKitLine = Nothing
                                                Dim SbaSalesInvoiceExpenseLine As IExpenseLine = Nothing
                                                Dim SbaSalesInvoiceDescriptionOnlyLine As IDescriptionLine = Nothing
                                                Dim SbaSalesInvoiceTaxLine As ITaxLine = Nothing

                                                Dim SaleLineType As DocumentLineType
                                                ' The tests run in order, so a row whose
                                                ' Manufacturer is Comment becomes a description line
                                                ' even when its ProductID is 99999999999 or its
                                                ' ItemType is Group; every row matching none of the
                                                ' three tests becomes an item line.
                                                If SecondLevelNestedRs("Manufacturer").ToString = "Comment" Then
                                                    SaleLineType = DocumentLineType.SalesInvoiceDescriptionLine
                                                ElseIf NestProduct = "99999999999" Then
                                                    SaleLineType = DocumentLineType.SalesInvoiceTaxLine
                                                    ' BillToName is reused to hold the GL account name;
                                                    ' the customer object was already resolved from it,
                                                    ' so this does not change who is billed, and the tax
                                                    ' case sets it again before using it.
                                                    BillToName = SecondLevelNestedRs("GLAccount").ToString
                                                ElseIf SecondLevelNestedRs("ItemType").ToString = "Group" Then
                                                    SaleLineType = DocumentLineType.SalesInvoiceKitLine
                                                Else
                                                    SaleLineType = DocumentLineType.SalesInvoiceItemLine
                                                End If

                                                Select Case SaleLineType
                                                    Case DocumentLineType.SalesInvoiceItemLine
                                                        ' A ProductID with no matching item throws into the
                                                        ' inner catch: the partly built invoice is deleted,
                                                        ' a failed row is written and the lines stay
                                                        ' unexported, so the next run tries them again.
                                                        Dim LineItem As IItemAccount = GetItemByName(NestProduct)

                                                        If LineItem Is Nothing Then
                                                            Throw New ArgumentException(String.Format("No item found in SBA by the given name ""{0}""", NestProduct))
                                                        End If

                                                        SbaSalesInvoiceItemLine = ProposedSbaInvoice.CreateSalesInvoiceLine(DocumentLineType.SalesInvoiceItemLine)
                                                        SbaSalesInvoiceItemLine.LineItem = LineItem
                                                        ' Quantity comes from UnitsShipped in both models,
                                                        ' while Pro takes the price from UnitPriceConv; 4
                                                        ' shipped at a UnitPriceConv of 2.50 gives a line of
                                                        ' quantity 4 at 2.50. A NULL in either column makes
                                                        ' CDec throw, which fails the whole invoice.
                                                        SbaSalesInvoiceItemLine.Quantity = CDec(SecondLevelNestedRs("UnitsShipped"))
                                                        If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                                                            SbaSalesInvoiceItemLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPriceConv"))
                                                        Else
                                                            SbaSalesInvoiceItemLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPrice"))
                                                        End If
                                                        SbaSalesInvoiceItemLine.Description = SecondLevelNestedRs("TransactionDescription").ToString

                                                    Case DocumentLineType.SalesInvoiceKitLine
                                                        Dim kitItem As IItemAccount = GetItemByName(NestProduct)

                                                        If kitItem Is Nothing Then
                                                            Throw New ArgumentException(String.Format("No item found in SBA by the given name ""{0}""", NestProduct))
                                                        End If

                                                        ' Same item lookup and pricing as an item line, but
                                                        ' created as a kit line for rows whose ItemType is
                                                        ' Group.
                                                        SbaSalesInvoiceKitLine = ProposedSbaInvoice.CreateSalesInvoiceLine(DocumentLineType.SalesInvoiceKitLine)
                                                        SbaSalesInvoiceKitLine.LineItem = kitItem
                                                        SbaSalesInvoiceKitLine.Quantity = CDec(SecondLevelNestedRs("UnitsShipped"))
                                                        SbaSalesInvoiceKitLine.Description = SecondLevelNestedRs("TransactionDescription").ToString
                                                        If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                                                            SbaSalesInvoiceKitLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPriceConv"))
                                                        Else
                                                            SbaSalesInvoiceKitLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPrice"))
                                                        End If

                                                    ' Tax rows post to a financial account named by the
                                                    ' row's GLAccount instead of to an item; unlike item
                                                    ' and kit lines, Pro here also takes the quantity
                                                    ' from UnitsShippedConv.
                                                    Case DocumentLineType.SalesInvoiceTaxLine
                                                        Dim SbaSaleTaxFinancialAccount As IFinancialAccount = Nothing

                                                        BillToName = SecondLevelNestedRs("GLAccount").ToString

                                                        SbaSaleTaxFinancialAccount = GetFinancialAccountByName(BillToName)

                                                        If SbaSaleTaxFinancialAccount Is Nothing Then
                                                            Throw New ArgumentException(String.Format("No Financial Account found in SBA by the given name ""{0}"".", BillToName))
                                                        End If

                                                        ' Created with SaleLineType, which is the tax line
                                                        ' type at this point, and handled through the
                                                        ' expense line interface, which supplies
                                                        ' FinancialAccount, Quantity and UnitPrice.
                                                        SbaSalesInvoiceExpenseLine = ProposedSbaInvoice.CreateSalesInvoiceLine(SaleLineType)
                                                        SbaSalesInvoiceExpenseLine.FinancialAccount = SbaSaleTaxFinancialAccount
                                                        If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                                                            SbaSalesInvoiceExpenseLine.Quantity = CDec(SecondLevelNestedRs("UnitsShippedConv"))
                                                            SbaSalesInvoiceExpenseLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPriceConv"))
                                                        Else
                                                            SbaSalesInvoiceExpenseLine.Quantity = CDec(SecondLevelNestedRs("UnitsShipped"))
                                                            SbaSalesInvoiceExpenseLine.UnitPrice = CDec(SecondLevelNestedRs("UnitPrice"))
                                                        End If

                                                        SbaSalesInvoiceExpenseLine.Description = SecondLevelNestedRs("TransactionDescription").ToString

                                                    Case DocumentLineType.SalesInvoiceDescriptionLine

                                                        ' Comment rows carry only the description; no item,
                                                        ' quantity or price is set.
                                                        SbaSalesInvoiceDescriptionOnlyLine = CType(ProposedSbaInvoice.CreateSalesInvoiceLine(SaleLineType), IDescriptionLine)
                                                        SbaSalesInvoiceDescriptionOnlyLine.Description = SecondLevelNestedRs("TransactionDescription").ToString

                                                    Case Else
                                                        Throw New ArgumentException("Unknown Line Type for Shipment.")

                                                End Select

                                            End While 'End Second Level Nested Recordset's Lines enumeration

                                            ' The reader is closed before Save, and
                                            ' ProposedSbaInvoice is cleared only after Save
                                            ' returns, so a Save that throws still leaves the
                                            ' catch an invoice to delete.
                                            SecondLevelNestedRs.Close()
                                            ProposedSbaInvoice.Save()
                                            ProposedSbaInvoice = Nothing ' Done with proposed invoice, release for whatever memory svg

                                        Catch ex As Exception
                                            ' Rec controls both the saResult text and whether the
                                            ' lines get marked. ErrorMessage carries the message
                                            ' into the failure row.
                                            Rec = True

                                            ' Closes the line reader if the failure happened
                                            ' mid-read, so Rs3Conn is free for the next packing
                                            ' order's query.
                                            If SecondLevelNestedRs IsNot Nothing AndAlso Not SecondLevelNestedRs.IsClosed Then SecondLevelNestedRs.Close()

                                            ErrorMessage = ex.Message

                                            ' Deletes the invoice of the failed attempt and clears
                                            ' the reference so it is not reused for the next
                                            ' packing order.
                                            If ProposedSbaInvoice IsNot Nothing Then
                                                ProposedSbaInvoice.Delete()
                                                ProposedSbaInvoice = Nothing
                                            End If

                                        End Try 'End Proposed Invoice test

                                        'Show shipment created
                                        If Rec Then
                                            ' Example: SO100, packing order P7 and an error
                                            ' message containing quotes give VALUES ("SO100",
                                            ' "P7", "Failed - ...") with the message's quotes
                                            ' doubled; a success writes Added instead.
                                            SQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & SOItem & ", " & PoItem & ", ""Failed - " & Replace(ErrorMessage, """", """""") & """)"
                                        Else
                                            SQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & SOItem & ", " & PoItem & ", ""Added"")"
                                        End If

                                        ' Written on Conn, which never holds a reader. A failure
                                        ' here is only displayed; the export mark below still
                                        ' runs.
                                        Dim Cmd As New OleDbCommand(SQL, Conn)
                                        Try
                                            Cmd.ExecuteNonQuery()
                                        Catch ex As Exception
                                            DisplayErrorMsgs(ex, 0)
                                        End Try

                                        'Worked- Mark to avoid repeat
                                        If Not Rec Then
                                            ' Marks every line of this sales order and packing
                                            ' order, not only the rows the queries filtered, so
                                            ' none of them is picked up again. The date is
                                            ' formatted MM/dd/yyyy with the invariant culture
                                            ' because a #...# literal is read month first whatever
                                            ' the machine's locale.
                                            SQL = "UPDATE [Inventory Transactions] SET [IsExported] = 1, [qbExportedDate] = #" & Now.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# WHERE SalesOrderID = " & SOItem & " AND PackingOrderID " & PackingOrderString2 & ";"
                                            Cmd = New OleDbCommand(SQL, Conn)
                                            Try
                                                Cmd.ExecuteNonQuery()
                                            Catch ex As Exception
                                                DisplayErrorMsgs(ex, 0)
                                            End Try
                                        End If

                                    End If

                                End While 'End First Level Nested Recordset's Lines enumeration

                                ' Closed after all packing orders so Rs2Conn is free for the next
                                ' sales order's SQL2.
                                FirstLevelNestedRs.Close()
                            End If
                        Catch ex As Exception
                            ' Reached for failures outside the per-invoice Try, such as an unknown
                            ' customer. Any nested reader still open is closed so its connection
                            ' can serve the next sales order, and one failed row covering all of
                            ' the order's shipments is written.
                            Rec = True

                            If SecondLevelNestedRs IsNot Nothing AndAlso Not SecondLevelNestedRs.IsClosed Then SecondLevelNestedRs.Close()
                            If FirstLevelNestedRs IsNot Nothing AndAlso Not FirstLevelNestedRs.IsClosed Then FirstLevelNestedRs.Close()

                            ErrorMessage = ex.Message

                            '''Insert Invoice from Shipped Lots
                            SQL = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & SOItem & ", 'All Shipment(s) for this SO', ""Failed - " & Replace(ErrorMessage, """", """""") & """)"
                            ' A failure writing this row is only displayed; the main loop still
                            ' continues with the next sales order.
                            Dim Cmd As New OleDbCommand(SQL, Conn)
                            Try
                                Cmd.ExecuteNonQuery()
                            Catch ex2 As Exception
                                DisplayErrorMsgs(ex2, 0)
                            End Try
                        End Try 'End Initalization Check

                    End While
                    ' Closes the main reader after a normal finish; the block below repeats the
                    ' checks for any reader left open.
                    MainRs.Close()

                End If 'End Check of Main RS to Determine If Lines

                Try
                    ' Each reader is closed only if it exists and is still open, so these lines do
                    ' nothing after the normal closes above.
                    If MainRs IsNot Nothing AndAlso Not MainRs.IsClosed Then MainRs.Close()
                    If FirstLevelNestedRs IsNot Nothing AndAlso Not FirstLevelNestedRs.IsClosed Then FirstLevelNestedRs.Close()
                    If SecondLevelNestedRs IsNot Nothing AndAlso Not SecondLevelNestedRs.IsClosed Then SecondLevelNestedRs.Close()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try

                ' Ends the session opened by SbaLogOn above, after all readers are closed.
                SbaLogOff()

#End Region
            End If
        End If
#End Region

#Region "Close Record Set(s)"
        Try
            ' Runs on every path past the validity check, including a failed open or log on; a
            ' connection that never opened is in the Closed state and is skipped.
            If Conn IsNot Nothing AndAlso Not Conn.State = ConnectionState.Closed Then Conn.Close()
            If Rs1Conn IsNot Nothing AndAlso Not Rs1Conn.State = ConnectionState.Closed Then Rs1Conn.Close()
            If Rs2Conn IsNot Nothing AndAlso Not Rs2Conn.State = ConnectionState.Closed Then Rs2Conn.Close()
            If Rs3Conn IsNot Nothing AndAlso Not Rs3Conn.State = ConnectionState.Closed Then Rs3Conn.Close()
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

#End Region
    End Sub

#Region "SBA Functions"

    ''' <summary>
    ''' Returns True only when the library instance is created and its LogOn call returns without
    ''' error. On failure it shows a summary with the step reached, assembly path, server, database
    ''' and current machine and user, then the exception details, and returns False instead of
    ''' throwing.
    ''' </summary>
    Private Function SbaLogOn() As Boolean
        ' Marks a log on as in progress for the whole call; both catches handle their exceptions
        ' locally, so the reset at the end runs unless an error handler itself throws.
        mInSbaLogOn = True

        SbaLogOn = False
        Dim AssemblyPath As String = ""


#Region "Value Initalization"

        ' LogOnStep holds the number of the last step reached. It is put into the failure message to
        ' show how far the logon got.
        Dim LogOnStep As String = "0"
        ' Example: an exception from Assembly.LoadFrom leaves LogOnStep at 4, so the message reads
        ' "SbaLogOn() failed at 4".
        LogOnStep = "1" '~~> 1.(need to assign installPath to this variable)
#End Region

#Region "Attempt to Logoff of any Existing Instance of SBA"

        'Initalize SBA Instance
        If mSbaLogOnTried And mSbaLogOnSucceeded And mSbaInstance IsNot Nothing Then
            ' A previously successful session is logged off first if still connected, and
            ' mSbaInstance is cleared either way, so each call starts from a new instance.
            If mSbaInstance.IsConnected = True Then
                SbaLogOff()
            End If
            mSbaInstance = Nothing
        End If
#End Region

        LogOnStep = "2" '~~> 2.(need to assign previousSbaInstance to nothing)

        ' Set before any attempt; SbaLogOff calls LogOff only when this and mSbaLogOnSucceeded are
        ' both True.
        mSbaLogOnTried = True

        ' In order to run the SBA extension code the code needs to reference the SBA objects

        Dim SbaAssembly As System.Reflection.Assembly

        'Get the file path for the SBA assembly
        Try
            LogOnStep = "3" '~~> 3.(needs to get the Installpath)
            ' Failures in GetInstallPath, LoadFrom or CreateInstance go to the outer catch with
            ' LogOnStep at 3, 4 or 5.
            AssemblyPath = GetInstallPath()

            'Try connecting to the SBA instance
            LogOnStep = "4" '~~> 4.(creates assembly using Instalpath from above)
            SbaAssembly = System.Reflection.Assembly.LoadFrom(AssemblyPath)

            'create Sba Instance using the assembly
            LogOnStep = "5" '~~> 5.(creates SBA instance using assembly created above)
            ' Assembly.CreateInstance returns Nothing when the type name is not found;
            ' mSbaInstance is then Nothing and the LogOn call below throws into the inner catch at
            ' step 7.
            mSbaInstance = CType(SbaAssembly.CreateInstance("Microsoft.BusinessSolutions.SmallBusinessAccounting.SmallBusinessInstance"), ISmallBusinessInstance)
            LogOnStep = "6" '~~> 6. (if SBA instance is created successfully, next step is to logon to it)
            Try
                'Actual log on
                LogOnStep = "7" '~~> 7.(Logon to SBA instance using Server Name and Database Name as parameters)
                ' The database name is passed first, then the server name.
                mSbaInstance.LogOn(Me.mDatabaseName, Me.mServerName)

                LogOnStep = "8"

                ' The success flag and the return value are set only after LogOn returns.
                mSbaLogOnSucceeded = True
                SbaLogOn = True

                LogOnStep = "9"

            Catch ex As Exception
                ' A failed LogOn leaves mSbaInstance assigned but unsucceeded, so SbaLogOff clears
                ' it without calling LogOff.
                mSbaLogOnSucceeded = False

                ' Shows the context summary first, then DisplayErrorMsgs shows the exception
                ' itself; the outer catch shows the same pair.
                DisplayErrorMsgsString( _
                    "SbaLogOn() failed at " & LogOnStep & System.Environment.NewLine & _
                    "Tried assembly:   " & AssemblyPath & System.Environment.NewLine & _
                    "Tried server:     " & mServerName & System.Environment.NewLine & _
                    "Tried database:   " & mDatabaseName & System.Environment.NewLine & _
                    "Tried comp\user:  " & System.Environment.MachineName & "\" & System.Environment.UserName & System.Environment.NewLine & _
                    "Tried computer:   " & System.Environment.MachineName & System.Environment.NewLine & _
                    "Tried username:   " & System.Environment.UserName & System.Environment.NewLine & _
                    "Tried domainuser: " & System.Environment.UserDomainName & _
                    System.Environment.NewLine & System.Environment.NewLine & _
                    "For detailed error log see " & mErrorLogPathname, _
                    "Exception in ERPlite to SBA link (ERP.ClsSBA)")

                DisplayErrorMsgs(ex, 0)
            End Try
        Catch ex As Exception

            ' Same report as the inner catch, for failures before LogOn: finding the install path,
            ' loading the assembly or creating the instance.
            DisplayErrorMsgsString( _
                    "SbaLogOn() failed at " & LogOnStep & System.Environment.NewLine & _
                    "Tried assembly:   " & AssemblyPath & System.Environment.NewLine & _
                    "Tried server:     " & mServerName & System.Environment.NewLine & _
                    "Tried database:   " & mDatabaseName & System.Environment.NewLine & _
                    "Tried comp\user:  " & System.Environment.MachineName & "\" & System.Environment.UserName & System.Environment.NewLine & _
                    "Tried computer:   " & System.Environment.MachineName & System.Environment.NewLine & _
                    "Tried username:   " & System.Environment.UserName & System.Environment.NewLine & _
                    "Tried domainuser: " & System.Environment.UserDomainName & _
                    System.Environment.NewLine & System.Environment.NewLine & _
                    "For detailed error log see " & mErrorLogPathname, _
                    "Exception in ERPlite to SBA link (ERP.ClsSBA)")
            DisplayErrorMsgs(ex, 0)
        End Try

        ' Writes the closing marker only when the log was flagged as started, then clears the flag
        ' so the marker is written once per started log.
        If mStartedSbaLogOnErrorLog Then
            ErrorLogAdd("ERP's SbaLogOn() function --END--")
            mStartedSbaLogOnErrorLog = False
        End If

#Region "Reentrancy-Check Code"
        mInSbaLogOn = False
#End Region
    End Function

    ''' <summary>
    ''' Ends the session if a log on succeeded and the instance is still connected, then clears
    ''' mSbaInstance and both flags even when no LogOff was needed. Returns True unless that work
    ''' throws.
    ''' </summary>
    Private Function SbaLogOff() As Boolean
        SbaLogOff = False

        Try
            If mSbaLogOnTried And mSbaLogOnSucceeded And mSbaInstance IsNot Nothing Then
                If mSbaInstance.IsConnected = True Then
                    mSbaInstance.LogOff()
                End If
            End If
            ' Cleared whatever the connection state, so the next SbaLogOn finds no earlier
            ' instance to close.
            mSbaInstance = Nothing
            mSbaLogOnTried = False
            mSbaLogOnSucceeded = False

            SbaLogOff = True
        Catch ex As Exception
            ' A short message box comes first, then the full exception through DisplayErrorMsgs.
            MsgBox("SbaLogOff() failed")
            DisplayErrorMsgs(ex, 0)
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when mSbaInstance gives no customer list or no row has exactly this Name.
    ''' When several customers share the name, the one with the latest ModifiedDateTime is returned.
    ''' </summary>
    Private Function GetCustomerByName(ByVal strName As String) As ICustomerAccount
        GetCustomerByName = Nothing

        Dim SbaRecord As IBaseMasterView = mSbaInstance.CustomerAccounts
        Dim CustomerRow As DataRow = Nothing
        If Not (SbaRecord Is Nothing) Then
            With SbaRecord.DataView
                ' Single quotes are doubled for the DataView filter expression: Bob's Shop becomes
                ' Name='Bob''s Shop'.
                .RowFilter = String.Format("Name='{0}'", VB.Replace(strName, "'", "''"))
                ' Sorting newest first makes row 0 the most recently modified match.
                .Sort = "ModifiedDateTime DESC"
                If .Count > 0 Then
                    CustomerRow = .Item(0).Row
                End If
            End With
            If Not CustomerRow Is Nothing Then
                ' The matching DataRow is turned back into a library customer object through
                ' GetByDataRow on the same view.
                GetCustomerByName = CType(SbaRecord.GetByDataRow(CustomerRow), ICustomerAccount)
            End If
        End If
    End Function
#End Region

End Class
