' Copies every product row from an ERP database into Small Business Accounting (SBA) as kit,
' inventory, non-inventory or service items, and logs one outcome row per product in the saResult
' table. ExportItems needs a valid license check, two open OleDb connections to the same ERP
' database and a successful SbaLogOn, in that order. One connection streams the product reader
' while the other runs the per-row UPDATE and INSERT commands. Each row is handled in its own Try,
' so a failing product is logged as failed and the loop goes on to the next. The other export
' methods only reset saResult and show a message.
Imports SBAIAPI = Microsoft.BusinessSolutions.SmallBusinessAccounting

Partial Public Class ClsSBA

    ''' <summary>
    ''' Each product is looked up in SBA by its ProductID, used as the item name. Missing items are
    ''' created with type-specific financial accounts; active items are updated; inactive items are
    ''' skipped. saResult holds the outcome rows.
    ''' </summary>
    Public Sub ExportItems()
        ' Cleared before the license check, so saResult never shows rows from an earlier run, even
        ' when the export stops straight away.
        ClearTableData("saResult")

        'Scope: Export to SBA all items.

        'This export will create, IF NONEXISTING otherwise An Update:
        ' a) a new Kit Item for "Group" items
        ' b) a new Inventory Item for "Inventory Item" items
        ' c) a new Non-Inventory Item for "Non-inventory Item" items
        ' d) a new Service Item for "Service" items

        ' SO .. after running the export, a list of changes are stored in the table saResult.

        'Pre-requisites
        'In SBA, the financial accounts named on the items (COGS, Asset, Income, Expense) must exist.

        If Not CrypkeyIsValid() Then
            ' Nothing is opened or logged on when the license check fails; the reason held in
            ' mCrypKeyMsg is shown to the user.
            DisplayErrorMsgsString("Cannot complete required function because:" & Environment.NewLine & Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
        Else
            'open connection to the eRPs system being exported.
            Dim blnOk As Boolean = False
            ' Two connections are needed because the reader on oleDBcnnProcedure stays open for
            ' the whole loop. An OleDb connection busy with an open data reader cannot run other
            ' commands, so the UPDATE and INSERT statements go through oleDBcnn.
            Dim oleDBcnn As New System.Data.OleDb.OleDbConnection
            Dim oleDBcnnProcedure As New System.Data.OleDb.OleDbConnection
            oleDBcnn.ConnectionString = feConnectionString
            oleDBcnnProcedure.ConnectionString = feConnectionString
            Try
                oleDBcnn.Open()
                oleDBcnnProcedure.Open()
                ' Set only when both Open calls succeed; if either throws, no logon or export
                ' happens, but the cleanup below still closes whichever connection did open.
                blnOk = True
            Catch x As Exception
                DisplayErrorMsgs(x, 0)
            End Try

            If blnOk Then
                ' SbaLogOff further down runs only on this branch, so it is only called after a
                ' successful logon.
                If SbaLogOn() Then
                    'Proceed with initialization, read, and close.
                    Dim ors As System.Data.OleDb.OleDbDataReader = Nothing

                    Dim sbaItem As Microsoft.BusinessSolutions.SmallBusinessAccounting.IItemAccount = Nothing
                    Dim sbaKitItem As Microsoft.BusinessSolutions.SmallBusinessAccounting.IKitItemAccount = Nothing
                    Dim sbaInvItem As Microsoft.BusinessSolutions.SmallBusinessAccounting.IInventoryItemAccount = Nothing
                    Dim sbaNonInvItem As Microsoft.BusinessSolutions.SmallBusinessAccounting.INonInventoryItemAccount = Nothing
                    Dim sbaServItem As Microsoft.BusinessSolutions.SmallBusinessAccounting.IServiceItemAccount = Nothing
                    ' -1 means no SBA type has been chosen. The Catch block uses this value to
                    ' decide which new item to delete, so it is reset to -1 after every save.
                    Dim iSbaItemType As SBAIAPI.AccountType = -1
                    Dim sbaFinAcct As Microsoft.BusinessSolutions.SmallBusinessAccounting.IFinancialAccount = Nothing

                    Dim blnIsExistingSbaItem As Boolean
                    Dim strSql, strErpItemKey, strErpTypeKey As String
                    Dim strSqlResult As String

                    'Select all items from eRPs database
                    Dim strSbaTypeKey As String
                    Dim theFinAcctString As String


                    ' The filter leaves out the placeholder ProductID and products whose
                    ' Manufacturer is Comment or Phantom. Ordering by ProductID makes items, and
                    ' their saResult rows, come in a fixed order.
                    strSql = "SELECT ProductID, ProductName, ProductDescription, ItemType," _
             & " ReorderLevel, StandardUnitPrice, UnitPrice, CustUnitPrice," _
             & " Manufacturer, COGSAcct, AssetAcct, IncomeAcct, ExpenseAcct" _
             & " FROM Products" _
             & " WHERE ProductID <> '99999999999'" _
             & " AND Manufacturer <> 'Comment'" _
             & " AND Manufacturer <> 'Phantom'" _
             & " ORDER BY ProductID "

                    'open reader and loop all items
                    Try
                        Dim ocmd As New System.Data.OleDb.OleDbCommand(strSql, oleDBcnnProcedure)
                        ors = ocmd.ExecuteReader
                    Catch x As Exception
                        DisplayErrorMsgs(x, 0)
                    End Try

                    ' Covers both a failed ExecuteReader (ors left Nothing) and an empty result.
                    ' Nothing is exported in either case, but the logoff and cleanup below still
                    ' run.
                    If ors Is Nothing OrElse Not ors.HasRows Then
                        If Not ors Is Nothing AndAlso Not ors.IsClosed Then ors.Close()
                        ors = Nothing
                    Else
                        Do While ors.Read
                            'the sba items must be created/updated based upon the erp items

                            'basic query values
                            Try

                                'get the basic values
                                strErpItemKey = ors("ProductID").ToString

                                ' DBNull.ToString gives an empty string, so a null ItemType and an
                                ' empty one both end up as <NULL>. strSbaTypeKey is only written
                                ' to the Description column of saResult.
                                strErpTypeKey = ors("ItemType").ToString
                                If strErpTypeKey.Length = 0 Then
                                    strSbaTypeKey = "<NULL>"
                                Else
                                    strSbaTypeKey = strErpTypeKey
                                End If

                                'default values
                                sbaItem = GetItemByName(strErpItemKey)
                                ' GetItemByName returns Nothing when SBA has no item of that name.
                                ' That is the only test for create versus update.
                                If Not sbaItem Is Nothing Then
                                    blnIsExistingSbaItem = True
                                Else
                                    blnIsExistingSbaItem = False
                                End If

                                ' An inactive existing item is left alone, with no saResult row
                                ' and no qbIsImported update. A missing item or an active item
                                ' goes on.
                                If Not blnIsExistingSbaItem OrElse sbaItem.Active Then 'if not exists, create; if exists but is inactive, leave it as it is.

                                    If blnIsExistingSbaItem Then
                                        ' For an existing item the SBA type wins over the ERP
                                        ' ItemType. A product marked Service in the ERP that
                                        ' already exists in SBA as an inventory item is updated as
                                        ' an inventory item.
                                        iSbaItemType = sbaItem.AccountType
                                    Else
                                        strErpTypeKey = ors("ItemType").ToString
                                        ' Only these four ItemType texts map to a type. Any other
                                        ' text, including an empty one, gives -1 and ends in the
                                        ' Case Else throw.
                                        Select Case strErpTypeKey
                                            Case "Group"
                                                iSbaItemType = SBAIAPI.AccountType.acctKitItem
                                            Case "Inventory Item"
                                                iSbaItemType = SBAIAPI.AccountType.acctInventoryItem
                                            Case "Non-inventory Item"
                                                iSbaItemType = SBAIAPI.AccountType.acctNonInventoryItem
                                            Case "Service"
                                                iSbaItemType = SBAIAPI.AccountType.acctServiceItem
                                            Case Else
                                                iSbaItemType = -1
                                        End Select
                                    End If

                                    ' Clearing the typed references keeps the Catch block from
                                    ' acting on an item left over from an earlier row.
                                    sbaKitItem = Nothing
                                    sbaInvItem = Nothing
                                    sbaNonInvItem = Nothing
                                    sbaServItem = Nothing

                                    Select Case iSbaItemType
                                        Case SBAIAPI.AccountType.acctKitItem
                                            If blnIsExistingSbaItem Then
                                                sbaKitItem = sbaItem
                                            Else
                                                'BASED UPON TEST DATABASE, WE NEED TO CREATE/INIT THEN ASSIGN HERE.. 
                                                sbaKitItem = mSbaInstance.CreateKitItemAccount
                                                ' Defaults are applied before Name and the other
                                                ' properties, so that they do not overwrite the
                                                ' values set below.
                                                sbaKitItem.SetAllPropertiesToDefaultValues()
                                                sbaKitItem.Name = strErpItemKey
                                            End If
                                            sbaKitItem.SalesDescription = ors("ProductName").ToString
                                            ' The reader value is converted implicitly. A null or
                                            ' non-numeric price throws, and the row is then logged
                                            ' as failed in the Catch. Kit items get only a sales
                                            ' description and a sales price; no financial accounts
                                            ' are assigned.
                                            sbaKitItem.SalesPrice = ors("CustUnitPrice")
                                            sbaKitItem.Save()
                                            sbaKitItem = Nothing
                                            iSbaItemType = -1

                                        Case SBAIAPI.AccountType.acctInventoryItem
                                            If blnIsExistingSbaItem Then
                                                sbaInvItem = sbaItem
                                            Else
                                                'BASED UPON TEST DATABASE, WE NEED TO CREATE/INIT THEN ASSIGN HERE.. 
                                                sbaInvItem = mSbaInstance.CreateInventoryItemAccount
                                                sbaInvItem.SetAllPropertiesToDefaultValues()
                                                sbaInvItem.Name = strErpItemKey

                                                'for now, allow select
                                                theFinAcctString = ors("COGSAcct").ToString
                                                ' The financial accounts are looked up and set only
                                                ' when the item is created; an existing inventory
                                                ' item keeps the accounts it already has in SBA.
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                ' A missing account aborts this row before Save. The
                                                ' Catch then deletes the unsaved item because IsNew
                                                ' is still true, and logs the exception message.
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("COGS Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaInvItem.CogsFinancialAccount = sbaFinAcct

                                                'for now, allow select
                                                theFinAcctString = ors("AssetAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Asset Financial Account not found in SBA '" & theFinAcctString & "'")
                                                ' Despite its name, the AssetAcct column feeds
                                                ' PurchaseFinancialAccount.
                                                sbaInvItem.PurchaseFinancialAccount = sbaFinAcct

                                                theFinAcctString = ors("IncomeAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Income Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaInvItem.SalesFinancialAccount = sbaFinAcct
                                            End If
                                            sbaInvItem.SalesDescription = ors("ProductName").ToString
                                            sbaInvItem.PurchaseDescription = ors("ProductDescription").ToString
                                            ' The column name differs in case from the SELECT
                                            ' list; the OleDb reader falls back to a
                                            ' case-insensitive name match. The value is passed
                                            ' through SqlDecimal before it is assigned.
                                            sbaInvItem.ReorderPoint = System.Data.SqlTypes.SqlDecimal.op_Implicit(ors("Reorderlevel"))
                                            sbaInvItem.SalesStandardCost = ors("StandardUnitPrice")
                                            sbaInvItem.PurchasePrice = ors("UnitPrice")
                                            sbaInvItem.SalesPrice = ors("CustUnitPrice")
                                            ' Save runs only after every property is set, so an
                                            ' exception in the assignments above leaves a new item
                                            ' unsaved and still marked IsNew.
                                            sbaInvItem.Save()
                                            sbaInvItem = Nothing
                                            iSbaItemType = -1

                                        Case SBAIAPI.AccountType.acctNonInventoryItem
                                            If blnIsExistingSbaItem Then
                                                sbaNonInvItem = sbaItem
                                            Else
                                                'BASED UPON TEST DATABASE, WE NEED TO CREATE/INIT THEN ASSIGN HERE.. 
                                                sbaNonInvItem = mSbaInstance.CreateNonInventoryItemAccount
                                                ' For a new non-inventory item, IncomeAcct becomes
                                                ' the sales account and ExpenseAcct the purchase
                                                ' account. Service items below use the same pair.
                                                sbaNonInvItem.SetAllPropertiesToDefaultValues()
                                                sbaNonInvItem.Name = strErpItemKey

                                                'for now, allow select
                                                theFinAcctString = ors("IncomeAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Income Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaNonInvItem.SalesFinancialAccount = sbaFinAcct

                                                'for now, allow select
                                                theFinAcctString = ors("ExpenseAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Expense Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaNonInvItem.PurchaseFinancialAccount = sbaFinAcct
                                            End If
                                            ' Only the purchase description is copied here.
                                            ' ProductName is not used for non-inventory items.
                                            sbaNonInvItem.PurchaseDescription = ors("ProductDescription").ToString
                                            sbaNonInvItem.SalesStandardCost = ors("StandardUnitPrice")
                                            sbaNonInvItem.PurchasePrice = ors("UnitPrice")
                                            sbaNonInvItem.SalesPrice = ors("CustUnitPrice")
                                            sbaNonInvItem.Save()
                                            sbaNonInvItem = Nothing
                                            iSbaItemType = -1

                                        Case SBAIAPI.AccountType.acctServiceItem
                                            If blnIsExistingSbaItem Then
                                                sbaServItem = sbaItem
                                            Else
                                                'BASED UPON TEST DATABASE, WE NEED TO CREATE/INIT THEN ASSIGN HERE.. 
                                                sbaServItem = mSbaInstance.CreateServiceItemAccount
                                                ' Same creation steps as the non-inventory branch:
                                                ' defaults, name, then the income and expense
                                                ' accounts, each of which must exist in SBA.
                                                sbaServItem.SetAllPropertiesToDefaultValues()
                                                sbaServItem.Name = strErpItemKey

                                                'for now, allow select
                                                theFinAcctString = ors("IncomeAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Income Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaServItem.SalesFinancialAccount = sbaFinAcct

                                                'for now, allow select
                                                theFinAcctString = ors("ExpenseAcct").ToString
                                                sbaFinAcct = GetFinancialAccountByName(theFinAcctString)
                                                If sbaFinAcct Is Nothing Then Throw New ArgumentException("Expense Financial Account not found in SBA '" & theFinAcctString & "'")
                                                sbaServItem.PurchaseFinancialAccount = sbaFinAcct
                                            End If
                                            sbaServItem.PurchaseDescription = ors("ProductDescription").ToString
                                            sbaServItem.SalesStandardCost = ors("StandardUnitPrice")
                                            sbaServItem.PurchasePrice = ors("UnitPrice")
                                            sbaServItem.SalesPrice = ors("CustUnitPrice")
                                            sbaServItem.Save()
                                            sbaServItem = Nothing
                                            iSbaItemType = -1

                                        Case Else
                                            iSbaItemType = -1
                                            ' The second argument of ArgumentException is its
                                            ' parameter name, and .NET adds it to Message. The
                                            ' text stored in saResult therefore ends with that
                                            ' phrase.
                                            Throw New ArgumentException("An Item was found in Item list which was of unknown type:  " & strErpItemKey, "Item of Unknown Type Found")
                                    End Select

                                    ' The action depends only on whether the item existed before
                                    ' this row, not on which properties changed.
                                    If Not blnIsExistingSbaItem Then
                                        strSqlResult = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Added"")"
                                    Else
                                        strSqlResult = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Updated"")"
                                    End If

                                    'in SBA, we cannot assign a unique ID or Key, so instead we will update
                                    ' the eRP database qbIsImported to done.
                                    ' idea here is to do it after each row processed, so we know what's done.. in case of failure in mid-process
                                    Dim cmdERP As System.Data.OleDb.OleDbCommand
                                    ' The item is marked as imported right after its own save, so
                                    ' a run that stops halfway leaves exactly the saved rows
                                    ' marked. The SELECT above does not filter on qbIsImported, so
                                    ' a rerun processes every product again.
                                    strSql = "UPDATE Products SET qbIsImported = 1 WHERE ProductID = ?"
                                    cmdERP = New System.Data.OleDb.OleDbCommand(strSql, oleDBcnn)
                                    ' OleDb binds ? placeholders by position; the parameter names
                                    ' are ignored, so the order of AddWithValue calls must match
                                    ' the order of the placeholders.
                                    cmdERP.Parameters.AddWithValue("@ProductID", strErpItemKey)
                                    Try
                                        cmdERP.ExecuteNonQuery()
                                    Catch x As Exception
                                        ' A failure here only shows a message; the item is already
                                        ' saved in SBA, and the row is still logged as Added or
                                        ' Updated below.
                                        DisplayErrorMsgs(x, 0)
                                    End Try

                                    cmdERP = New System.Data.OleDb.OleDbCommand(strSqlResult, oleDBcnn)
                                    cmdERP.Parameters.AddWithValue("@Item", strErpItemKey)
                                    cmdERP.Parameters.AddWithValue("@Description", strSbaTypeKey)
                                    Try
                                        cmdERP.ExecuteNonQuery()
                                    Catch x As Exception
                                        DisplayErrorMsgs(x, 0)
                                    End Try

                                End If


                            Catch x As Exception

                                'determine which exact type it was that failed.
                                Select Case iSbaItemType
                                    ' Only an item that was never saved (IsNew) is deleted; an
                                    ' existing SBA item that fails during its update is kept as it
                                    ' stands.
                                    Case SBAIAPI.AccountType.acctKitItem
                                        'delete the KIT item if it was newly created
                                        If Not sbaKitItem Is Nothing Then
                                            If sbaKitItem.IsNew Then sbaKitItem.Delete()
                                        End If

                                    Case SBAIAPI.AccountType.acctInventoryItem
                                        'delete the Inventory item if it was newly created
                                        If Not sbaInvItem Is Nothing Then
                                            If sbaInvItem.IsNew Then sbaInvItem.Delete()
                                        End If

                                    Case SBAIAPI.AccountType.acctNonInventoryItem
                                        'delete the NonInventory item if it was newly created
                                        If Not sbaNonInvItem Is Nothing Then
                                            If sbaNonInvItem.IsNew Then sbaNonInvItem.Delete()
                                        End If

                                    Case SBAIAPI.AccountType.acctServiceItem
                                        'delete the service item if it was newly created
                                        If Not sbaServItem Is Nothing Then
                                            If sbaServItem.IsNew Then sbaServItem.Delete()
                                        End If
                                End Select

                                'default values
                                Const blnDisplayError As Boolean = False
                                ' blnDisplayError is a constant False, so the message is not
                                ' shown; it goes into the saResult row. That way one bad product
                                ' does not interrupt the run with a dialog.
                                Dim strErrMsg As String
                                If blnDisplayError Then
                                    DisplayErrorMsgs(x, 0)
                                Else
                                    strErrMsg = x.Message
                                End If

                                ' The action column holds "Failed - " followed by the exception
                                ' message. For example, a missing COGS account is logged as Failed
                                ' - COGS Financial Account not found in SBA with the account name.
                                strSqlResult = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ?)"
                                Dim cmdERP As System.Data.OleDb.OleDbCommand
                                cmdERP = New System.Data.OleDb.OleDbCommand(strSqlResult, oleDBcnn)
                                cmdERP.Parameters.AddWithValue("@Item", strErpItemKey)
                                cmdERP.Parameters.AddWithValue("@Description", strSbaTypeKey)
                                cmdERP.Parameters.AddWithValue("@Action", "Failed - " & strErrMsg)
                                Try
                                    cmdERP.ExecuteNonQuery()
                                Catch x2 As Exception
                                    ' If even the failure row cannot be written, the error is
                                    ' shown and the loop still continues with the next product.
                                    DisplayErrorMsgs(x2, 0)
                                End Try

                            End Try 'Export next item

                        Loop

                        ' The reader is closed as soon as the loop ends, before the logoff.
                        ors.Close()
                        ors = Nothing
                    End If

                    'close
                    Try
                        ' Both branches above have already closed the reader and set it to
                        ' Nothing, so this guarded close only runs if that did not happen.
                        If Not ors Is Nothing AndAlso Not ors.IsClosed Then ors.Close()
                    Catch x As Exception
                        DisplayErrorMsgs(x, 0)
                    End Try
                    ' Runs whether the loop finished, found no rows or had failed rows.
                    SbaLogOff()
                End If 'success logon or initialization
            End If 'cnnFromValid

            'cleanup
            Try
                ' Runs on every path after a valid license, including a failed Open; the State
                ' checks stop a close call on a connection that never opened.
                If Not oleDBcnn Is Nothing AndAlso oleDBcnn.State <> ConnectionState.Closed Then oleDBcnn.Close()
                If Not oleDBcnnProcedure Is Nothing AndAlso oleDBcnnProcedure.State <> ConnectionState.Closed Then

                    oleDBcnnProcedure.Close()
                End If
            Catch x As Exception
                DisplayErrorMsgs(x, 0)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Clears the old results and shows a message; nothing is exported.
    ''' </summary>
    Public Sub ExportInventoryCount()
        ClearTableData("saResult")
        DisplayErrorMsgsString("This function is under construction.", "Under Construction")
    End Sub

    ''' <summary>
    ''' Like the other stubs, it only clears the old results so that no stale rows show, then
    ''' displays a message.
    ''' </summary>
    Public Sub ExportCustomers()
        ClearTableData("saResult")
        DisplayErrorMsgsString("ExportCustomers to SBA is not functional yet.  Contact RenneZo for ETA.", "ERP - ExportCustomers() ")
    End Sub

    ''' <summary>
    ''' Same pattern: saResult is cleared and a message is shown, with no SBA logon or ERP query.
    ''' </summary>
    Public Sub ExportVendors()
        ClearTableData("saResult")
        DisplayErrorMsgsString("ExportVendors to SBA is not functional yet.  Contact RenneZo for ETA.", "ERP - ExportVendors() ")
    End Sub

End Class
