' Copies the active item accounts from the accounting company into the Products table of the OLE
' DB database at feConnectionString, and writes one saResult row per item saying whether it was
' Added or Updated. ImportItems clears saResult, checks CrypkeyIsValid, opens the connection, and
' reads mSbaInstance.ItemAccounts only after SbaLogOn succeeds; SbaLogOff and the connection close
' run at the end. The ProductIDs already in the table are loaded into a hashtable once, so each
' item chooses INSERT or UPDATE without another query. In the Pro model a unit-of-measure cache
' and two DefaultValues are also loaded first, and three extra Products columns are written.
' ImportInventoryCount only clears saResult and shows a notice.
Option Strict Off
Option Explicit On

Imports Microsoft.BusinessSolutions.SmallBusinessAccounting
Imports System.Data.OleDb

Partial Public Class ClsSBA

    ''' <summary>
    ''' Runs through the sorted, filtered item view and builds one Products statement and one
    ''' saResult statement per item as SQL text. Failures of single statements are shown through
    ''' DisplayErrorMsgs and the loop moves on to the next item. Any other exception inside the loop
    ''' ends the import, and items already written stay in the database.
    ''' </summary>
    Public Sub ImportItems()

        ' saResult is emptied before the CrypkeyIsValid check, so it is empty even when the method
        ' returns early.
        ClearTableData("saResult")

        Dim OradoConn As System.Data.OleDb.OleDbConnection
        Dim oradoRS As System.Data.OleDb.OleDbDataReader
        Dim blnConnected As Boolean
        Dim myCommand As System.Data.OleDb.OleDbCommand
        Dim strSQL As String
        Dim dblOnHand, dblPurchase, dblCost, dblPrice, dblMin, dblLotQuantity As Double
        Dim ItemAccount As IItemAccount
        Dim myInvItem As IInventoryItemAccount
        Dim myKitItem As IKitItemAccount
        Dim myNonInvItem As INonInventoryItemAccount
        Dim myServItem As IServiceItemAccount
        ' A single As clause applies to every name in the list, so all three of these are Long.
        Dim lngConvID, lngSerialLotType, lngUofMID As Long
        Dim dblLeadTime As Double
        Dim strItemName As String
        Dim strItemID As String
        Dim strINSERT_App As String
        Dim strINSERT_Sta, strFilter, StrAssetAcct, strCOGSAcct As String
        Dim strUofM As String
        Dim dv As DataView
        Dim rowView As DataRowView
        Dim myItemAccView As IItemView
        Dim strPurchDesc As String
        Dim strSalesDesc As String
        Dim strProdDesc As String
        Dim strPurchase As String
        Dim strSale As String
        Dim strProdName As String
        Dim AccountType As AccountType
        Dim strUnitOfMeasure As String
        Dim strItemType As String
        Dim blnInactive As Boolean
        Dim strInactive As String
        ' hshUofM maps unit-of-measure text to the ConversionID of that unit's one-to-one
        ' conversion. hshProds holds every existing ProductID as a key, and its values are always
        ' 1.
        Dim hshUofM As Collections.Hashtable
        Dim hshProds As Collections.Hashtable

        ' Nothing is read or written unless this check passes. The user sees mCrypKeyMsg as the
        ' reason.
        If Not CrypkeyIsValid() Then
            DisplayErrorMsgsString("Cannot complete required function because:" & System.Environment.NewLine _
                 & System.Environment.NewLine & mCrypKeyMsg, _
                 "Functionality Not Enabled")
            Exit Sub
        End If

        ' blnConnected becomes True only if Open succeeds. When it fails, the error is shown and
        ' control falls through to the close block at the end.
        OradoConn = New System.Data.OleDb.OleDbConnection
        oradoRS = Nothing
        blnConnected = False

        '   Open the connection to the underlying data provider.
        OradoConn.ConnectionString = feConnectionString
        Try
            OradoConn.Open()
            blnConnected = True
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

        '   If we are connected to the data source then get the requested data:

        If blnConnected = True Then

            ' SbaLogOff further down is reached only when this logon returned True.
            If SbaLogOn() Then

                ' We are interested in items which are active.
                myItemAccView = mSbaInstance.ItemAccounts
                ' The filter and sort act on the view's DataView, so only active accounts are
                ' visited, in ascending name order. saResult rows are therefore added in that
                ' order too.
                dv = myItemAccView.DataView
                dv.RowFilter = "Active = TRUE"
                dv.Sort = "Name ASC"
                ItemAccount = Nothing
                myKitItem = Nothing
                myInvItem = Nothing
                myNonInvItem = Nothing
                myServItem = Nothing
                ' These start-up values keep the variables assigned before the loop. Each row
                ' resets them again below.
                AccountType = 0

                Try
                    hshUofM = New Collections.Hashtable
                    ' Only the Pro model uses unit-of-measure conversions and the item defaults.
                    ' Other models skip all three queries.
                    If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                        ' Selects only the rows where a unit converts to itself (UofMFromID =
                        ' UofMToID). This gives each unit name the ConversionID that
                        ' POConversionID needs.
                        strSQL = "SELECT UnitsOfMeasure.UnitOfMeasure AS UnitOfMeasure, UofMConversion.ConversionID AS ConversionID " & _
                            "FROM UofMConversion INNER JOIN UnitsOfMeasure ON UofMConversion.UofMToID = UnitsOfMeasure.UofMID " & _
                            "WHERE UofMConversion.UofMFromID = UofMConversion.UofMToID " & _
                            "AND UnitsOfMeasure.UnitOfMeasure IS NOT NULL " & _
                            "ORDER BY UnitsOfMeasure.UnitOfMeasure "
                        myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                        oradoRS = myCommand.ExecuteReader()
                        While oradoRS.Read()
                            ' Hashtable.Add throws on a duplicate key. The ContainsKey test keeps
                            ' the first ConversionID read for a name and skips later ones.
                            If Not hshUofM.ContainsKey(oradoRS.Item("UnitOfMeasure").ToString) Then hshUofM.Add(oradoRS.Item("UnitOfMeasure").ToString, oradoRS.Item("ConversionID"))
                        End While
                        oradoRS.Close()

                        ' lngSerialLotType holds the SerialLotTypeDefault value and is written to
                        ' that column on Pro inserts. It stays 0 when no default row exists.
                        lngSerialLotType = 0
                        ' SQL string literals here and below are delimited with double quotes. The
                        ' literal is doubled inside the VB string.
                        strSQL = "SELECT LongID FROM DefaultValues WHERE FormName=""ItemMaster"" AND ControlName=""SerialLotTypeDefault"" "
                        myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                        oradoRS = myCommand.ExecuteReader()
                        ' Only the first matching row is read, and its LongID is stored as is.
                        If oradoRS.Read() Then lngSerialLotType = oradoRS.Item("LongID")
                        oradoRS.Close()

                        ' dblLotQuantity holds LotQuantityDefault for Pro inserts and falls back to 1 when
                        ' no default row exists.
                        dblLotQuantity = 1
                        strSQL = "SELECT LongID FROM DefaultValues WHERE FormName=""ItemMaster"" AND ControlName=""LotQuantityDefault"" "
                        myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                        oradoRS = myCommand.ExecuteReader()
                        ' LongID is assigned to a Double here. Option Strict Off allows the
                        ' implicit conversion.
                        If oradoRS.Read() Then dblLotQuantity = oradoRS.Item("LongID")
                        oradoRS.Close()
                    End If

                    '	    Enumerate over the etire list of accounts in SBA
                    hshProds = New Collections.Hashtable
                    ' Every existing ProductID is loaded once, so the loop decides between INSERT
                    ' and UPDATE with a lookup. The Add has no ContainsKey guard, so a repeated
                    ' ProductID would throw and end the import at the outer Catch. Lookups are
                    ' case-sensitive with the default comparer.
                    strSQL = "SELECT ProductID FROM Products ORDER BY ProductID "
                    myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                    oradoRS = myCommand.ExecuteReader()
                    While oradoRS.Read()
                        hshProds.Add(oradoRS.Item("ProductID").ToString, 1)
                    End While
                    oradoRS.Close()

                    ' Each row of the filtered, sorted view becomes one Products write and one
                    ' saResult insert.
                    For Each rowView In dv
                        '	    We know that C# requires the cast (IItemAccount), but do we need it in VB.NET:
                        '        Is there value to using this cast instead of just letting the Option Strict set?
                        ItemAccount = CType(myItemAccView.GetByDataRow(rowView.Row), IItemAccount)
                        AccountType = ItemAccount.AccountType

                        ' strInactive is "V" for an inactive account and empty otherwise. It later
                        ' becomes the ItemFilter value.
                        blnInactive = Not (ItemAccount.Active)
                        ' IIf returns Object, and Option Strict Off converts it to String on
                        ' assignment.
                        strInactive = IIf(blnInactive, "V", "")

                        strItemName = ItemAccount.Name

                        strSalesDesc = ItemAccount.SalesDescription
                        ' strPurchDesc starts out as the sales description. The inventory,
                        ' non-inventory and service branches replace it with PurchaseDescription,
                        ' while kit items keep the sales text.
                        strPurchDesc = ItemAccount.SalesDescription

                        ' strUnitOfMeasure is reset to empty here and no branch below sets it.
                        ' Every item therefore takes the "each" path at the unit-of-measure step.
                        strUnitOfMeasure = ""
                        lngConvID = 0
                        lngUofMID = 0

                        ' Per-item resets stop values from the previous account carrying over. A
                        ' kit item, for example, keeps dblMin at 0 and all four account names
                        ' empty, so they are written as NULL.
                        dblMin = 0
                        dblCost = 0
                        dblPurchase = 0
                        dblPrice = 0
                        dblOnHand = 0
                        dblLeadTime = 0
                        strCOGSAcct = ""
                        StrAssetAcct = ""
                        strSale = ""
                        strPurchase = ""
                        myKitItem = Nothing
                        myInvItem = Nothing
                        myNonInvItem = Nothing
                        myServItem = Nothing
                        ' The account type decides which interface the account is cast to and
                        ' which prices and financial accounts are read.
                        Select Case AccountType
                            Case AccountType.KitItem
                                myKitItem = ItemAccount
                                ' strItemType already includes its SQL quotes. It goes into
                                ' ItemType and into saResult's Description.
                                strItemType = """Group"""
                                ' Kit items have no separate purchase price, so UnitPrice gets the
                                ' same value as StandardUnitPrice.
                                dblCost = myKitItem.Cost
                                dblPurchase = dblCost
                                dblPrice = myKitItem.SalesPrice
                            Case AccountType.InventoryItem
                                myInvItem = ItemAccount
                                strPurchDesc = myInvItem.PurchaseDescription
                                strItemType = """Inventory Item"""

                                ' A null reorder point leaves dblMin at 0, so ReorderLevel is
                                ' written as 0.
                                If Not myInvItem.ReorderPoint.IsNull Then
                                    dblMin = myInvItem.ReorderPoint.ToDouble
                                End If

                                dblCost = myInvItem.SalesStandardCost
                                dblPurchase = myInvItem.PurchasePrice
                                dblPrice = myInvItem.SalesPrice
                                ' The inventory branch fills the COGS, asset (taken from the
                                ' purchase account) and sales account names. strPurchase stays
                                ' empty, so ExpenseAcct is written as NULL.
                                strCOGSAcct = myInvItem.CogsFinancialAccount.Name
                                StrAssetAcct = myInvItem.PurchaseFinancialAccount.Name
                                strSale = myInvItem.SalesFinancialAccount.Name
                            Case AccountType.NonInventoryItem
                                myNonInvItem = ItemAccount
                                strPurchDesc = myNonInvItem.PurchaseDescription
                                strItemType = """Non-inventory Item"""
                                dblCost = myNonInvItem.SalesStandardCost
                                dblPurchase = myNonInvItem.PurchasePrice
                                dblPrice = myNonInvItem.SalesPrice
                                ' Non-inventory and service items supply only sales and purchase
                                ' accounts, each only when present. COGSAcct and AssetAcct stay
                                ' NULL.
                                If Not (myNonInvItem.SalesFinancialAccount Is Nothing) Then
                                    strSale = myNonInvItem.SalesFinancialAccount.Name
                                End If
                                If Not (myNonInvItem.PurchaseFinancialAccount Is Nothing) Then
                                    strPurchase = myNonInvItem.PurchaseFinancialAccount.Name
                                End If
                            Case AccountType.ServiceItem
                                myServItem = ItemAccount
                                strPurchDesc = myServItem.PurchaseDescription
                                strItemType = """Service"""
                                dblCost = myServItem.SalesStandardCost
                                dblPurchase = myServItem.PurchasePrice
                                dblPrice = myServItem.SalesPrice
                                If Not (myServItem.SalesFinancialAccount Is Nothing) Then
                                    strSale = myServItem.SalesFinancialAccount.Name
                                End If
                                If Not (myServItem.PurchaseFinancialAccount Is Nothing) Then
                                    strPurchase = myServItem.PurchaseFinancialAccount.Name
                                End If
                            ' After the message the loop does not skip the row. It goes on to
                            ' build and run the SQL below for this item.
                            Case Else
                                DisplayErrorMsgsString("An Item was found in Item list which was of unknown type:  " _
                                     & strItemName, "Item of Unknown Type Found")
                        End Select

                        ' The name is wrapped in double quotes and embedded quotes are doubled.
                        ' For example, 12" Pipe becomes "12"" Pipe". The same scheme is used for
                        ' every text value below.
                        strItemID = """" & Replace(strItemName, """", """""") & """"
                        ' An active item gets the SQL keyword NULL for ItemFilter, and an inactive
                        ' one gets the quoted "V".
                        If 0 = strInactive.Length Then
                            strFilter = "NULL"
                        Else
                            strFilter = """" & strInactive & """"
                        End If

                        ' An empty description becomes a one-space literal, so ProductName and
                        ' ProductDescription are never set to an empty string or NULL.
                        If 0 = strSalesDesc.Length Then
                            strProdName = """ """
                        Else
                            strProdName = """" & Replace(strSalesDesc, """", """""") & """"
                        End If

                        If 0 = strPurchDesc.Length Then
                            strProdDesc = """ """
                        Else
                            strProdDesc = """" & Replace(strPurchDesc, """", """""") & """"
                        End If

                        ' An empty unit falls back to "each". The plain text is kept for the cache
                        ' key and the quoted form for SQL.
                        If 0 = strUnitOfMeasure.Length Then
                            strUnitOfMeasure = "each"
                            strUofM = """each"""
                        Else
                            strUofM = """" & Replace(strUnitOfMeasure, """", """""") & """"
                        End If

                        ' This step gets POConversionID in the Pro model. A cached unit uses its
                        ' stored ConversionID. Otherwise the unit row is found or created, a
                        ' factor-1 self conversion is inserted, and its ConversionID is read back
                        ' and cached. For example, if "each" is missing, it is inserted and
                        ' re-selected (say UofMID 7), then UofMConversion gets (1, 7, 7). The new
                        ' ConversionID (say 12) is cached as "each" → 12, so later items skip all
                        ' of these queries.
                        If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                            If hshUofM.ContainsKey(strUnitOfMeasure) Then
                                lngConvID = CType(hshUofM(strUnitOfMeasure), Long)
                            Else
                                strSQL = "SELECT UofMID FROM UnitsOfMeasure WHERE UnitOfMeasure = " & strUofM & " "
                                myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                                oradoRS = myCommand.ExecuteReader()
                                ' HasRows is checked before Read so that a missing unit goes to
                                ' the insert path instead.
                                If oradoRS.HasRows Then
                                    oradoRS.Read()
                                    lngUofMID = oradoRS.Item("UofMID")
                                    oradoRS.Close()
                                Else
                                    oradoRS.Close()
                                    strINSERT_App = "INSERT INTO UnitsOfMeasure (UnitOfMeasure) VALUES (" & strUofM & ") "
                                    myCommand = New System.Data.OleDb.OleDbCommand(strINSERT_App, OradoConn)
                                    Try
                                        myCommand.ExecuteNonQuery()
                                        ' strSQL still holds the UofMID lookup, so running it
                                        ' again after the insert fetches the new row's ID.
                                        myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                                        oradoRS = myCommand.ExecuteReader()
                                        If oradoRS.Read() Then lngUofMID = oradoRS.Item("UofMID")
                                        oradoRS.Close()
                                    Catch ex As Exception
                                        DisplayErrorMsgs(ex, 0)
                                    End Try
                                End If

                                ' If neither lookup produced a UofMID, lngUofMID stays 0 and the
                                ' conversion row is inserted with 0 as both IDs.
                                strINSERT_App = "INSERT INTO UofMConversion (ConversionFactor,UofMFromID,UofMToID) VALUES (1, " & lngUofMID & ", " & lngUofMID & ") "
                                myCommand = New System.Data.OleDb.OleDbCommand(strINSERT_App, OradoConn)
                                Try
                                    myCommand.ExecuteNonQuery()
                                Catch ex As Exception
                                    DisplayErrorMsgs(ex, 0)
                                End Try

                                strSQL = "SELECT ConversionID FROM UofMConversion WHERE UofMConversion.UofMFromID = " & lngUofMID & " AND UofMConversion.UofMToID = " & lngUofMID & " "
                                myCommand = New System.Data.OleDb.OleDbCommand(strSQL, OradoConn)
                                oradoRS = myCommand.ExecuteReader()
                                If oradoRS.Read() Then
                                    If Not hshUofM.ContainsKey(strUnitOfMeasure) Then lngConvID = oradoRS.Item("ConversionID")
                                End If
                                oradoRS.Close()
                                ' The result is cached even when no ConversionID row was found. In
                                ' that case 0 is stored and then written as POConversionID.
                                hshUofM.Add(strUnitOfMeasure, lngConvID)
                            End If
                        End If

                        ' Empty account names become the SQL keyword NULL, and non-empty ones
                        ' become quoted literals with embedded quotes doubled.
                        If strCOGSAcct = "" Then
                            strCOGSAcct = "NULL"
                        Else
                            strCOGSAcct = """" & Replace(strCOGSAcct, """", """""") & """"
                        End If
                        If StrAssetAcct = "" Then
                            StrAssetAcct = "NULL"
                        Else
                            StrAssetAcct = """" & Replace(StrAssetAcct, """", """""") & """"
                        End If
                        If strSale = "" Then
                            strSale = "NULL"
                        Else
                            strSale = """" & Replace(strSale, """", """""") & """"
                        End If
                        If strPurchase = "" Then
                            strPurchase = "NULL"
                        Else
                            strPurchase = """" & Replace(strPurchase, """", """""") & """"
                        End If

                        ' Doubles go in through Str, which always writes a period as the decimal
                        ' separator, so the statement parses whatever the regional settings.
                        If Not hshProds.ContainsKey(strItemName) Then
                            ' New item in the Pro model. ProductID and qbFullName both receive the
                            ' item name, CustUnitPrice gets the sales price, StandardUnitPrice the
                            ' cost and UnitPrice the purchase price. The remaining columns get the
                            ' fixed literals in column order, with qbIsImported 1 and Acct NULL.
                            ' The three Pro-only columns take lngConvID and the two DefaultValues
                            ' read before the loop.
                            If mERPliteModel = ModGeneralUtilities.ERPliteModel.Pro Then
                                strINSERT_App = "INSERT INTO Products (ProductID, qbFullName, ProductName, ProductDescription, ReorderLevel, CustUnitPrice, " & _
                                   "StandardUnitPrice, UnitPrice, ItemType, UnitsOfMeasure, ItemFilter, Manufacturer, LeadTime, " & _
                                   "OverheadCost, Margin, TaxRate, TaxRatePurch, ControlCharacters, " & _
                                   "Released, PhysicalCount, DynamicCount, " & _
                                   "AvgUnitPrice, qbIsImported, " & _
                                   "Acct, COGSAcct, AssetAcct, IncomeAcct, ExpenseAcct, POConversionID, SerialLotTypeDefault, LotQuantityDefault " & _
                                   ") VALUES (" _
                                   & strItemID & ", " & strItemID & ", " & strProdName & ", " & strProdDesc & ", " & Str(dblMin) & ", " & Str(dblPrice) & ", " & Str(dblCost) _
                                   & ", " & Str(dblPurchase) & ", " & strItemType & ", " & strUofM & ", " & strFilter _
                                   & ", 'Purchased', 0, 0, 0, 0, 0, 'T', 'Released', 0, 0, 0, 1, NULL, " & strCOGSAcct & ", " _
                                   & StrAssetAcct & ", " & strSale & ", " & strPurchase & ", " & lngConvID & ", " & lngSerialLotType & ", " & Str(dblLotQuantity) & " ) "
                            Else
                                ' Non-Pro models use the same column list and values without
                                ' POConversionID, SerialLotTypeDefault and LotQuantityDefault.
                                strINSERT_App = "INSERT INTO Products (ProductID, qbFullName, ProductName, ProductDescription, ReorderLevel, CustUnitPrice, " & _
                                   "StandardUnitPrice, UnitPrice, ItemType, UnitsOfMeasure, ItemFilter, Manufacturer, LeadTime, " & _
                                   "OverheadCost, Margin, TaxRate, TaxRatePurch, ControlCharacters, " & _
                                   "Released, PhysicalCount, DynamicCount, " & _
                                   "AvgUnitPrice, qbIsImported, " & _
                                   "Acct, COGSAcct, AssetAcct, IncomeAcct, ExpenseAcct) VALUES (" _
                                   & strItemID & ", " & strItemID & ", " & strProdName & ", " & strProdDesc & ", " & Str(dblMin) & ", " & Str(dblPrice) & ", " & Str(dblCost) _
                                   & ", " & Str(dblPurchase) & ", " & strItemType & ", " & strUofM & ", " & strFilter _
                                   & ", 'Purchased', 0, 0, 0, 0, 0, 'T', 'Released', 0, 0, 0, 1, NULL, " & strCOGSAcct & ", " _
                                   & StrAssetAcct & ", " & strSale & ", " & strPurchase & ") "
                            End If
                            ' The item type literal, quotes included, doubles as the saResult
                            ' Description.
                            strINSERT_Sta = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & strItemID & ", " & strItemType & ", ""Added"")"
                        Else
                            ' An existing product is updated only in its descriptions, prices,
                            ' ItemType, account columns and qbIsImported. UnitsOfMeasure,
                            ' ItemFilter, the fixed insert-time columns and the Pro-only columns
                            ' keep their current values.
                            Select Case AccountType
                                Case AccountType.KitItem
                                    strINSERT_App = "UPDATE Products SET ProductName = " & strProdName & ", ProductDescription = " & strProdDesc _
                                               & ", CustUnitPrice = " & Str(dblPrice) & ", UnitPrice = " & Str(dblPurchase) & ", StandardUnitPrice = " & Str(dblCost) & ", ItemType = " & strItemType _
                                               & ", Acct = NULL, COGSAcct = " & strCOGSAcct & ", AssetAcct = " & StrAssetAcct _
                                               & ", IncomeAcct = " & strSale & ", ExpenseAcct = " & strPurchase _
                                               & ", qbIsImported = 1 WHERE ProductID = " & strItemID & " "
                                ' Only the inventory case also overwrites ReorderLevel. The kit,
                                ' non-inventory and service updates leave it untouched.
                                Case AccountType.InventoryItem
                                    strINSERT_App = "UPDATE Products SET ProductName = " & strProdName & ", ProductDescription = " & strProdDesc _
                                               & ", ReorderLevel = " & Str(dblMin) _
                                               & ", CustUnitPrice = " & Str(dblPrice) & ", UnitPrice = " & Str(dblPurchase) & ", StandardUnitPrice = " & Str(dblCost) & ", ItemType = " & strItemType _
                                               & ", Acct = NULL, COGSAcct = " & strCOGSAcct & ", AssetAcct = " & StrAssetAcct _
                                               & ", IncomeAcct = " & strSale & ", ExpenseAcct = " & strPurchase _
                                               & ", qbIsImported = 1 WHERE ProductID = " & strItemID & " "
                                Case AccountType.NonInventoryItem
                                    strINSERT_App = "UPDATE Products SET ProductName = " & strProdName & ", ProductDescription = " & strProdDesc _
                                               & ", CustUnitPrice = " & Str(dblPrice) & ", UnitPrice = " & Str(dblPurchase) & ", StandardUnitPrice = " & Str(dblCost) & ", ItemType = " & strItemType _
                                               & ", Acct = NULL, COGSAcct = " & strCOGSAcct & ", AssetAcct = " & StrAssetAcct _
                                               & ", IncomeAcct = " & strSale & ", ExpenseAcct = " & strPurchase _
                                               & ", qbIsImported = 1 WHERE ProductID = " & strItemID & " "
                                Case AccountType.ServiceItem
                                    strINSERT_App = "UPDATE Products SET ProductName = " & strProdName & ", ProductDescription = " & strProdDesc _
                                               & ", CustUnitPrice = " & Str(dblPrice) & ", UnitPrice = " & Str(dblPurchase) & ", StandardUnitPrice = " & Str(dblCost) & ", ItemType = " & strItemType _
                                               & ", Acct = NULL, COGSAcct = " & strCOGSAcct & ", AssetAcct = " & StrAssetAcct _
                                               & ", IncomeAcct = " & strSale & ", ExpenseAcct = " & strPurchase _
                                               & ", qbIsImported = 1 WHERE ProductID = " & strItemID & " "
                                Case Else
                                    DisplayErrorMsgsString("An Item was found in Item list which was of unknown type:  " _
                                         & strItemName, "Item of Unknown Type Found")
                            End Select
                            strINSERT_Sta = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & strItemID & ", " & strItemType & ", ""Updated"")"
                        End If
                        ' The Products statement and the saResult statement each run in their own
                        ' Try. A failure in one is shown, and the other and the remaining items
                        ' still run.
                        myCommand = New System.Data.OleDb.OleDbCommand(strINSERT_App, OradoConn)
                        Try
                            myCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)
                        End Try
                        myCommand = New System.Data.OleDb.OleDbCommand(strINSERT_Sta, OradoConn)
                        Try
                            myCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)
                        End Try
                    Next rowView
                Catch ex As Exception
                    ' Reached when an error happens outside the per-statement Try blocks, such as
                    ' a failed reader query or a property read. The rest of the items are then
                    ' skipped, but SbaLogOff below still runs.
                    DisplayErrorMsgs(ex, 0)
                End Try

                ' Ends the session opened by SbaLogOn. This runs only when the logon succeeded.
                SbaLogOff()

            End If

        End If

        ' The connection is closed only if it is not already closed. After a failed Open the state
        ' is Closed, so Close is skipped.
        Try
            If Not (OradoConn Is Nothing) Then
                If Not OradoConn.State = ConnectionState.Closed Then OradoConn.Close()
            End If
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Clears saResult and shows an under-construction message. No data is read or written.
    ''' </summary>
    Public Sub ImportInventoryCount()
        ClearTableData("saResult")
        DisplayErrorMsgsString("This function is under construction.", "Under Construction")
    End Sub

End Class
