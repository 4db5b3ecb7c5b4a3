' Each import run as RunMe joins it, behind the licence, logging on to the company through the
' registry key and SBAAPI.DLL; the rules it rests on are checked on the rows it leaves.
Public Class ImportTests

    ''' <summary>
    ''' Rows(0) throws when the query returns nothing, so a missing row fails the test at once.
    ''' </summary>
    Private Shared Function Row(ByVal fe As String, ByVal sql As String) As DataRow
        Return Query(fe, sql).Rows(0)
    End Function

    <Fact>
    Public Sub ImportItemsAddsEachActiveItemThenUpdatesItOnTheNextRun()
        Dim fe As String = NewFrontEnd()
        Dim server As String = NewCompany()
        ' The default company holds one item of each kind, and the empty front end makes all four
        ' Added.
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ImportItems()))
        Assert.Equal(New String() {"12"" Pipe|Inventory Item|Added", "Fitting|Service|Added", "Gloves|Non-inventory Item|Added", "Kit|Group|Added"}, Results(fe))
        Dim pipe As DataRow = Row(fe, "SELECT * FROM Products WHERE ProductID = '12"" Pipe'")
        ' Sales description goes to ProductName with quotes kept, purchase description to
        ' ProductDescription, ReorderPoint to ReorderLevel, SalesPrice to CustUnitPrice,
        ' SalesStandardCost to StandardUnitPrice and PurchasePrice to UnitPrice. The three
        ' accounts go to COGSAcct, AssetAcct and IncomeAcct. The inventory item gets no
        ' ExpenseAcct and is marked imported.
        Assert.Equal(New Object() {"Pipe ""steel""", "Pipe, 12 in.", 20L, 12.75, 8.0, 7.5, "each", "COGS", "Stock", "Sales", DBNull.Value, 1L},
                     {pipe("ProductName"), pipe("ProductDescription"), pipe("ReorderLevel"), pipe("CustUnitPrice"), pipe("StandardUnitPrice"), pipe("UnitPrice"), pipe("UnitsOfMeasure"), pipe("COGSAcct"), pipe("AssetAcct"), pipe("IncomeAcct"), pipe("ExpenseAcct"), pipe("qbIsImported")})
        Dim kit As DataRow = Row(fe, "SELECT * FROM Products WHERE ProductID = 'Kit'")
        ' The kit gets one figure, 30, in both cost columns and 50 as its customer price.
        Assert.Equal(New Object() {"A kit", 30.0, 30.0, 50.0}, {kit("ProductDescription"), kit("StandardUnitPrice"), kit("UnitPrice"), kit("CustUnitPrice")})
        ' With no sales description, ProductName becomes a single space, not an empty string or
        ' NULL.
        Assert.Equal(" ", Row(fe, "SELECT ProductName FROM Products WHERE ProductID = 'Fitting'")(0))

        ' The update runs where the decimal separator is a comma.
        Exec(fe, "UPDATE Products SET CustUnitPrice = 0")
        Assert.Empty(Dialogs(Sub() InCulture("de-DE", Sub() NewSba(fe, server).ImportItems())))
        ' The second run updates rather than adds.
        Assert.Equal(New String() {"12"" Pipe|Inventory Item|Updated", "Fitting|Service|Updated", "Gloves|Non-inventory Item|Updated", "Kit|Group|Updated"}, Results(fe))
        ' The zeroed price comes back as 12.75 and is not misread through the comma separator.
        Assert.Equal(12.75, Row(fe, "SELECT CustUnitPrice FROM Products WHERE ProductID = '12"" Pipe'")(0))
        Assert.Equal(4L, Row(fe, "SELECT count(*) FROM Products")(0))
    End Sub

    <Fact>
    Public Sub ImportItemsOnAProFrontEndMakesTheUnitAndItsConversionOnceAndUsesTheDefaults()
        Dim fe As String = NewFrontEnd(pro:=True, sql:="INSERT INTO DefaultValues VALUES ('ItemMaster', 'SerialLotTypeDefault', 3), ('ItemMaster', 'LotQuantityDefault', 5);")
        Dim server As String = NewCompany()
        ' The first run is where the decimal separator is a comma.
        Assert.Empty(Dialogs(Sub() InCulture("de-DE", Sub() NewSba(fe, server).ImportItems())))
        ' The second run must reuse the unit and conversion made by the first, not add copies.
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ImportItems()))
        ' group_concat would list any duplicate unit, so a bare "each" proves there is one row.
        Assert.Equal("each", Row(fe, "SELECT group_concat(UnitOfMeasure) FROM UnitsOfMeasure")(0))
        ' The conversion maps the unit to itself with factor 1; SQL comparisons give 1 for true.
        Dim conversion As DataRow = Row(fe, "SELECT count(*), ConversionID, ConversionFactor, UofMFromID = UofMToID, UofMToID = (SELECT UofMID FROM UnitsOfMeasure) FROM UofMConversion")
        Assert.Equal(New Object() {1L, 1.0, 1L, 1L}, {conversion(0), conversion(2), conversion(3), conversion(4)})
        Dim defaults As DataTable = Query(fe, "SELECT DISTINCT POConversionID, SerialLotTypeDefault, LotQuantityDefault FROM Products")
        ' Every product shares that conversion as POConversionID and takes the lot defaults 3 and
        ' 5 from DefaultValues.
        Assert.Equal(New Object() {conversion(1), 3L, 5.0}, Assert.Single(defaults.Rows.Cast(Of DataRow)).ItemArray)
    End Sub

    <Fact>
    Public Sub ImportCustomersAddsNewCustomersWithTheirDefaultShipToAndUpdatesKnownOnes()
        ' The base currency becomes Euro. Customer 7 already exists with a city, its own currency,
        ' a default ship-to and a non-default one.
        Dim fe As String = NewFrontEnd(sql:="UPDATE [My Company Information] SET [Base Currency] = 'Euro';" &
            "INSERT INTO Customers (CustomerID, CustomerName, City, CurrencyUnit) VALUES (7, 'Bay', 'Old town', 'Yen');" &
            "INSERT INTO CustomersExtraShipTo (CustomerID, City, [Default]) VALUES (7, 'Old town', -1), (7, 'Depot', 0);")
        Assert.Empty(Dialogs(Sub() NewSba(fe, NewCompany()).ImportCustomers()))
        ' The middle field is the contact, empty where the company has none.
        Assert.Equal(New String() {"Acme ""Best""|Ann O'Neil|Added", "Bay||Updated"}, Results(fe))
        Dim street As String = "1 Main St" & vbCrLf & "Suite 2"
        Dim acme As DataRow = Row(fe, "SELECT * FROM Customers WHERE CustomerName = 'Acme ""Best""'")
        ' The company's two address lines join with CRLF. The bill-to block and the main contact,
        ' address and phone all take the company values. A new customer gets the base currency.
        Assert.Equal(New Object() {"Ann O'Neil", street, "Springfield", "IL", "United States", "62701", "555-0100", "555-0101", "orders@acme.example", "Ann O'Neil", street, "555-0100", "Euro", 1L},
                     {acme("ContactName(billto)"), acme("Address(billto)"), acme("City(billto)"), acme("StateOrProvince(billto)"), acme("Country(billto)"), acme("PostalCode(billto)"), acme("PhoneNumber(billto)"), acme("FaxNumber(billto)"), acme("Email(billto)"), acme("ContactName"), acme("Address"), acme("PhoneNumber"), acme("CurrencyUnit"), acme("qbIsImported")})
        ' The new customer gets one default ship-to ([Default] -1) copying its address and city.
        Assert.Equal(New Object() {acme("CustomerID"), street, "Springfield", -1L}, Row(fe, "SELECT CustomerID, Address, City, [Default] FROM CustomersExtraShipTo WHERE CustomerID <> 7").ItemArray)
        ' The update leaves City NULL where it was 'Old town' but keeps the customer's own
        ' currency.
        Assert.Equal(New Object() {DBNull.Value, "Yen", 1L}, Row(fe, "SELECT City, CurrencyUnit, qbIsImported FROM Customers WHERE CustomerID = 7").ItemArray)
        ' Only the default ship-to is rewritten, with its city cleared; the non-default Depot row
        ' stays.
        Assert.Equal("-1:|0:Depot", Row(fe, "SELECT group_concat([Default] || ':' || ifnull(City, ''), '|') FROM (SELECT * FROM CustomersExtraShipTo WHERE CustomerID = 7 ORDER BY [Default])")(0))
        Assert.Equal(2L, Row(fe, "SELECT count(*) FROM Customers")(0))
    End Sub

    <Fact>
    Public Sub ImportVendorsAddsNewSuppliersAndUpdatesKnownOnesByName()
        ' Mill already exists with a phone and a currency. The company's supplier of that name
        ' must update it, not add a second row.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO Suppliers (SupplierName, PhoneNumber, CurrencyUnit) VALUES ('Mill', '000', 'Yen');")
        Assert.Empty(Dialogs(Sub() NewSba(fe, NewCompany()).ImportVendors()))
        Assert.Equal(New String() {"Mill||Updated", "Pipe ""Works""|Raj|Added"}, Results(fe))
        ' Address lines join as for customers. The new supplier's Country stays NULL and its
        ' currency is set to 'United States of America Dollar'.
        Assert.Equal(New Object() {"Raj", "40 Mill Lane" & vbCrLf & "Unit 4", "Gary", "IN", DBNull.Value, "46401", "555-0111", "555-0112", "sales@pipes.example", "United States of America Dollar", 1L},
                     Row(fe, "SELECT ContactName, Address, City, StateOrProvince, Country, PostalCode, PhoneNumber, FaxNumber, Email, CurrencyUnit, qbIsImported FROM Suppliers WHERE SupplierName = 'Pipe ""Works""'").ItemArray)
        ' Mill's only phone is a business phone, and vendors keep their work phone.
        Assert.Equal(New Object() {DBNull.Value, "Yen", 1L}, Row(fe, "SELECT PhoneNumber, CurrencyUnit, qbIsImported FROM Suppliers WHERE SupplierName = 'Mill'").ItemArray)
        Assert.Equal(2L, Row(fe, "SELECT count(*) FROM Suppliers")(0))
    End Sub

    <Fact>
    Public Sub ImportTaxesBringsGroupsCodesAtTodaysRateAndCombinedGroupsRoundedToFourPlaces()
        ' Taxable already exists as an item tax code and County with an old rate, so both update.
        ' The company also holds an inactive group and an inactive code, and gives State an older
        ' and a current rate.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO SalesTaxCodes VALUES ('Taxable', 'false');" &
                                            "INSERT INTO SalesTaxRates VALUES ('County', 'old', 9);")
        Dim server As String = NewCompany(
            "<ItemTaxGroup><Name>Taxable</Name><Active>true</Active><AutoIncludeAllTaxCodes>true</AutoIncludeAllTaxCodes></ItemTaxGroup>" &
            "<ItemTaxGroup><Name>Exempt ""food""</Name><Active>true</Active><AutoIncludeAllTaxCodes>false</AutoIncludeAllTaxCodes></ItemTaxGroup>" &
            "<ItemTaxGroup><Name>Retired</Name><Active>false</Active></ItemTaxGroup>" &
            "<TaxCode><Name>State</Name><Active>true</Active><Description>State ""sales"" tax</Description></TaxCode>" &
            "<TaxCode><Name>County</Name><Active>true</Active></TaxCode>" &
            "<TaxCode><Name>Levy</Name><Active>false</Active></TaxCode>" &
            "<TaxRate><TaxCode>State</TaxCode><EffectiveDate>2000-01-01T00:00:00</EffectiveDate><Percentage>5</Percentage></TaxRate>" &
            "<TaxRate><TaxCode>State</TaxCode><EffectiveDate>2020-01-01T00:00:00</EffectiveDate><Percentage>6.33333</Percentage></TaxRate>" &
            "<TaxRate><TaxCode>County</TaxCode><EffectiveDate>2000-01-01T00:00:00</EffectiveDate><Percentage>1.11111</Percentage></TaxRate>" &
            "<SalesTaxGroup><Name>Both</Name><Active>true</Active></SalesTaxGroup>" &
            "<SalesTaxGroupDetail><SalesTaxGroup>Both</SalesTaxGroup><TaxCode>State</TaxCode></SalesTaxGroupDetail>" &
            "<SalesTaxGroupDetail><SalesTaxGroup>Both</SalesTaxGroup><TaxCode>County</TaxCode></SalesTaxGroupDetail>")
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ImportTaxes()))
        ' Item tax groups log Taxable or Non-Taxable from AutoIncludeAllTaxCodes. Codes log
        ' today's rate, so State shows 6.33333, not 5. Both sums 6.33333 + 1.11111 = 7.44444,
        ' rounded to four places as 7.4444. Retired and Levy, being inactive, leave no line.
        Assert.Equal(New String() {"Exempt ""food""|Non-Taxable|Added", "Taxable|Taxable|Updated", "County|1.11111 %|Updated", "State|6.33333 %|Added", "Both|7.4444 %|Added"}, Results(fe))
        ' Members stores the AutoIncludeAllTaxCodes flag as true or false.
        Assert.Equal("Exempt ""food"":false|Taxable:true", Row(fe, "SELECT group_concat(TaxItemName || ':' || Members, '|') FROM (SELECT * FROM SalesTaxCodes ORDER BY TaxItemName)")(0))
        ' A combined group's description lists its codes, each followed by ^. A code's description
        ' is the company's, empty when absent.
        Assert.Equal("Both:State^County^:7.4444|County::1.11111|State:State ""sales"" tax:6.33333", Row(fe, "SELECT group_concat(TaxItemName || ':' || ifnull(TaxItemDesc, '') || ':' || TaxItemRate, '|') FROM (SELECT * FROM SalesTaxRates ORDER BY TaxItemName)")(0))
        ' The update runs where the decimal separator is a comma.
        Exec(fe, "UPDATE SalesTaxRates SET TaxItemRate = 0")
        Assert.Empty(Dialogs(Sub() InCulture("de-DE", Sub() NewSba(fe, server).ImportTaxes())))
        ' All three rates come back unchanged under a comma separator.
        Assert.Equal("7.4444|1.11111|6.33333", Row(fe, "SELECT group_concat(TaxItemRate, '|') FROM (SELECT * FROM SalesTaxRates ORDER BY TaxItemName)")(0))
    End Sub

    <Fact>
    Public Sub ImportFinancialAccountsKeysEachByNumberAndNameAndLogsAFailedWrite()
        ' The trigger makes the front end refuse the COGS row, so one write fails while the rest
        ' go on. 4000 - Sales already exists with an old type.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO ChartOfAccounts (AccID, AccType, qbIsImported) VALUES ('4000 - Sales', 'Old', 0);" &
            "CREATE TRIGGER Refuse BEFORE INSERT ON ChartOfAccounts WHEN NEW.AccName = 'COGS' BEGIN SELECT RAISE(ABORT, 'refused'); END;")
        Assert.Empty(Dialogs(Sub() NewSba(fe, NewCompany()).ImportFinancialAccounts()))
        Dim logged As List(Of String) = Results(fe)
        ' The failed write is logged with the database's error text in its message.
        Assert.StartsWith("5000 - COGS|CostOfGoodsSold|Failed - ", logged(0))
        Assert.Contains("refused", logged(0))
        ' Each key is the number, " - ", then the name; the middle field is the
        ' FinancialAccountType name.
        Assert.Equal(New String() {"4000 - Sales|Income|Updated", "1300 - Stock|OtherCurrentAsset|Added", "6100 - Supplies|Expense|Added", "2200 - Tax Payable|OtherCurrentLiability|Added"}, logged.Skip(1))
        ' AccName and AccFullName both take the name, AccNmbr the number, and AccDesc the
        ' account's comments with quotes kept.
        Assert.Equal(New Object() {"Sales", "Sales", "Income", "4000", "Goods ""and"" services", 1L}, Row(fe, "SELECT AccName, AccFullName, AccType, AccNmbr, AccDesc, qbIsImported FROM ChartOfAccounts WHERE AccID = '4000 - Sales'").ItemArray)
        ' An account with no comments gets a NULL description.
        Assert.Equal(DBNull.Value, Row(fe, "SELECT AccDesc FROM ChartOfAccounts WHERE AccID = '1300 - Stock'")(0))
        ' Four rows: the refused COGS adds none and Sales isn't duplicated.
        Assert.Equal(4L, Row(fe, "SELECT count(*) FROM ChartOfAccounts")(0))
    End Sub

    <Fact>
    Public Sub ImportPaymentTermsAddsNewTermsAndLogsKnownOnesWhateverTheirCaseAsExisting()
        ' The front end holds the term in lower case.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO [Shipping Terms] (ShippingTerm) VALUES ('net 30');")
        ' A term that says nothing of Active is active.
        Dim server As String = NewCompany("<PaymentTerm><Name>Net 30</Name></PaymentTerm>" &
                                          "<PaymentTerm><Name>Due on ""receipt""</Name><Active>true</Active></PaymentTerm>" &
                                          "<PaymentTerm><Name>Net 90</Name><Active>false</Active></PaymentTerm>")
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ImportPaymentTerms()))
        ' Net 30 matches 'net 30' whatever the case, so it is logged as Exists and not inserted.
        ' Net 90, being inactive, is skipped without a line. Terms log an empty middle field.
        Assert.Equal(New String() {"Due on ""receipt""||Added", "Net 30||Exists"}, Results(fe))
        ' The stored term keeps the front end's casing.
        Assert.Equal("Due on ""receipt""|net 30", Row(fe, "SELECT group_concat(ShippingTerm, '|') FROM (SELECT * FROM [Shipping Terms] ORDER BY ShippingTerm)")(0))
    End Sub

End Class
