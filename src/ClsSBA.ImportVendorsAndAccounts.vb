Option Strict Off
Option Explicit On

Imports SBATLB = Microsoft.BusinessSolutions.SmallBusinessAccounting

Partial Public Class ClsSBA

    'variables for manipulating the SBA dataset and controling the connection to the SBATLB
    '

    'binds positional values to an OLE DB command, sending Nothing as a database NULL
    Private Shared Sub AddDbParameters(ByVal command As System.Data.OleDb.OleDbCommand, ByVal values As Object())
        For Each value As Object In values
            If value Is Nothing Then
                ' ADO.NET sends NULL only for DBNull.Value; a parameter left as Nothing has no
                ' value to send.
                command.Parameters.AddWithValue("?", DBNull.Value)
            Else
                command.Parameters.AddWithValue("?", value)
            End If
        Next
    End Sub


#Region "IMPORT SECTION"

#Region "vendors"

    ''' <summary>
    ''' saResult is emptied before the key check, so it is cleared even when the key is invalid and
    ''' nothing is imported; afterwards it only holds rows from this run.
    ''' </summary>
    Public Sub ImportVendors()

        ' Clear previous results - fix for issue #3220
        ClearTableData("saResult")

        'database variables
        Dim bConnectionIsOpen As Boolean
        Dim dbConnection As System.Data.OleDb.OleDbConnection
        Dim dbRecSet As System.Data.OleDb.OleDbDataReader
        'SQL command
        Dim strSql As String
        'SELECT Statement
        Dim strSqlCmd As String
        'checks for previously-imported vendors
        Dim strSqlCmdChkVen As String
        Dim bVenExists As Boolean

        'SQL variables for the Suppliers table
        Dim strVenSupName As String
        Dim strVenContactName As String
        Dim strVenAddress As String
        Dim strVenAddress1 As String
        Dim strVenAddress2 As String
        Dim strVenCity As String
        Dim strVenState As String
        Dim strVenCountry As String
        Dim strVenZipcode As String
        Dim strVenPhone1 As String
        Dim strVenFax As String
        Dim strVenEmail As String
        Dim bVenInactive As Boolean
        Dim strVenCurr As String

        Dim oVendorView As SBATLB.IVendorAccountView
        Dim oVendorDataView As System.Data.DataView
        Dim oVendorDataRowView As System.Data.DataRowView

        Dim oVendor As SBATLB.IVendorTaxVendorAccount
        Dim oMainAddress As SBATLB.ICustomerVendorAddress

        'check CRE key validity
        If Not CrypkeyIsValid() Then
            Call DisplayErrorMsgsString("Cannot complete required function because:" & System.Environment.NewLine & _
                                        System.Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
        Else
            'establish a connection to the database
            dbConnection = New System.Data.OleDb.OleDbConnection
            dbRecSet = Nothing
            bConnectionIsOpen = False
            dbConnection.ConnectionString = feConnectionString
            Try
                dbConnection.Open()
                bConnectionIsOpen = True
            Catch ex As Exception
                Call DisplayErrorMsgs(ex, 0)
            End Try

            ' Without an open connection nothing is read from SBA and no logon is attempted.
            If bConnectionIsOpen Then 'Connection Block
                'log in to the CRE
                If SbaLogOn() Then

                    'instantiate the vendor dataview
                    oVendorView = mSbaInstance.VendorAccounts
                    oVendorDataView = oVendorView.DataView

                    'filter out inactive vendors
                    With oVendorDataView
                        'de-activated vendors are unusable in SBA, so only filter by active
                        .RowFilter = "Active = TRUE"
                        ' Vendors are processed in name order.
                        .Sort = "Name ASC"
                    End With

                    ' The currency lookup has its own Try so a failure here does not stop the
                    ' vendor import; strVenCurr is then still Nothing and new suppliers get a NULL
                    ' CurrencyUnit.
                    Try
                        'get the string representation of the default currency
                        strSqlCmd = "SELECT [Base Currency] FROM [My Company Information]"

                        'execute the query
                        Dim dbcmd As New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                        dbRecSet = dbcmd.ExecuteReader

                        ' AndAlso stops at the first false test, so an empty result set, a failed
                        ' Read or a blank value all fall through to the default name instead of
                        ' throwing.
                        If dbRecSet.HasRows AndAlso dbRecSet.Read AndAlso 0 < dbRecSet("Base Currency").ToString.Length Then
                            'get the base currency
                            strVenCurr = dbRecSet("Base Currency").ToString
                        Else
                            ' CurrencyUnit is written only on insert; the update branch leaves an
                            ' existing supplier's currency as it was.
                            strVenCurr = "United States of America Dollar"
                        End If
                        dbRecSet.Close()

                    Catch ex As Exception
                        Call DisplayErrorMsgs(ex, 0)
                    End Try

                    ' One Try wraps the whole loop, so an exception thrown while reading a
                    ' vendor's fields ends the loop; later vendors are skipped, but SbaLogOff and
                    ' the connection close still run.
                    Try
                        'enumerate the vendor records in the smallbiz instance, importing each to the QB db
                        For Each oVendorDataRowView In oVendorDataView

                            'get match the instance of the oVendor object to the record within the current DataRowView
                            oVendor = CType(CType(oVendorView, SBATLB.IBaseMasterView).GetByDataRow(oVendorDataRowView.Row), SBATLB.IVendorTaxVendorAccount)

                            '*****GET VENDOR INFO*****
                            'in this order: Name, Contact Name, Address1, Address2, City, State, Country, Zipcode, Phone, Fax, Email, Currency, Active

                            'get the Vendor's name
                            strVenSupName = oVendor.Name

                            'get the Vendor's main address
                            oMainAddress = CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorAddresses.GetByType(SBATLB.CustomerVendorAddressType.Main)

                            'initialize values for null address records
                            strVenContactName = Nothing
                            ' These resets run for every vendor because the variables live outside
                            ' the loop; without them a vendor with an empty field would carry the
                            ' previous vendor's value into its row.
                            strVenAddress1 = Nothing
                            strVenAddress2 = Nothing
                            strVenCity = Nothing
                            strVenState = Nothing
                            strVenCountry = Nothing
                            strVenZipcode = Nothing
                            strVenPhone1 = Nothing
                            strVenFax = Nothing
                            strVenEmail = Nothing

                            'get the Vendor's primary contact name
                            If Not IsNothing(CType(oVendor, SBATLB.ICustomerVendorAccount).GetPrimaryContact()) Then
                                If 0 < CType(oVendor, SBATLB.ICustomerVendorAccount).GetPrimaryContact().Name.Length Then
                                    strVenContactName = CType(oVendor, SBATLB.ICustomerVendorAccount).GetPrimaryContact().Name
                                End If
                            End If

                            ' Each of these checks leaves the field Nothing when SBA returns an
                            ' empty string, so blank values reach the database as NULL.
                            If 0 < oMainAddress.Address1.Length Then
                                'get the vendor's main address1
                                strVenAddress1 = oMainAddress.Address1
                            End If

                            If 0 < oMainAddress.Address2.Length Then
                                'get the vendor's main address2
                                strVenAddress2 = oMainAddress.Address2
                            End If

                            strVenAddress = strVenAddress1
                            ' A second address line goes into the same field, on a line of its own.
                            If strVenAddress2 IsNot Nothing Then strVenAddress = oMainAddress.Address1 & vbCrLf & strVenAddress2

                            If 0 < oMainAddress.City.Length Then
                                'get the vendor's main city
                                strVenCity = oMainAddress.City
                            End If

                            If 0 < oMainAddress.State.Length Then
                                'get the vendor's main state
                                strVenState = oMainAddress.State
                            End If

                            ' Country is an object that can be Nothing, so it is checked before
                            ' its Name is read.
                            If Not IsNothing(oMainAddress.Country) Then
                                If 0 < oMainAddress.Country.Name.Length Then
                                    'get the vendor's main country
                                    strVenCountry = oMainAddress.Country.Name
                                End If
                            End If

                            If 0 < oMainAddress.ZipCode.Length Then
                                'get the vendor's main Zipcode
                                strVenZipcode = oMainAddress.ZipCode
                            End If

                            If 0 < CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorPhones().GetByType(SBATLB.CustomerVendorPhoneType.Work).PhoneNumber.Length Then
                                'get the Vendor's Phone 1
                                strVenPhone1 = CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorPhones().GetByType(SBATLB.CustomerVendorPhoneType.Work).PhoneNumber
                            End If

                            If 0 < CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorFaxes().GetByType(SBATLB.CustomerVendorFaxType.Work).FaxNumber.Length Then
                                'get the Vendor's Fax
                                strVenFax = CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorFaxes().GetByType(SBATLB.CustomerVendorFaxType.Work).FaxNumber
                            End If

                            If 0 < CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorEmails().GetByType(SBATLB.CustomerVendorEmailType.Work).EmailAddress.Length Then
                                'get the Vendor's Email
                                strVenEmail = CType(oVendor, SBATLB.ICustomerVendorAccount).CustomerVendorEmails().GetByType(SBATLB.CustomerVendorEmailType.Work).EmailAddress
                            End If

                            'Inverting the Active field for the QB system
                            bVenInactive = Not oVendor.Active

                            'look for previously-imported vendors, and update instead of re-importing w/NULL
                            strSqlCmdChkVen = "SELECT SupplierID FROM Suppliers WHERE SupplierName = ?"
                            ' Suppliers are matched on SupplierName only, so a vendor renamed in
                            ' SBA is inserted as a new supplier, and the update changes every row
                            ' that shares the name.
                            Dim dbcmd As New System.Data.OleDb.OleDbCommand(strSqlCmdChkVen, dbConnection)
                            AddDbParameters(dbcmd, New Object() {strVenSupName})
                            dbRecSet = dbcmd.ExecuteReader

                            bVenExists = dbRecSet.HasRows
                            ' The reader is closed before the next command because the connection
                            ' cannot run another command while a reader on it is open.
                            dbRecSet.Close()

                            Dim oSqlParams As Object()
                            Dim oLogParams As Object()

                            If Not bVenExists Then
                                'set the command text and parameters for insert
                                strSql = "INSERT INTO Suppliers " & _
                                         "(SupplierName, ContactName, Address, City, StateOrProvince, Country, PostalCode, PhoneNumber, FaxNumber, Email, CurrencyUnit, qbIsImported) " & _
                                         "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 1)"
                                ' Eleven values for the eleven markers, in column-list order;
                                ' qbIsImported is the literal 1.
                                oSqlParams = New Object() {strVenSupName, strVenContactName, strVenAddress, strVenCity, strVenState, strVenCountry, strVenZipcode, strVenPhone1, strVenFax, strVenEmail, strVenCurr}

                                'set the result description
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Added"")"
                                ' Description holds the contact name, which is NULL when the
                                ' vendor has no primary contact.
                                oLogParams = New Object() {strVenSupName, strVenContactName}

                            Else
                                'set the command text and parameters for update
                                strSql = "UPDATE Suppliers SET ContactName = ?, Address = ?, City = ?, StateOrProvince = ?, Country = ?, " & _
                                         "PostalCode = ?, PhoneNumber = ?, FaxNumber = ?, Email = ?, qbIsImported = 1 WHERE Suppliers.SupplierName = ?"
                                ' Nine SET values first and SupplierName last for the WHERE
                                ' marker; CurrencyUnit is not in the SET list.
                                oSqlParams = New Object() {strVenContactName, strVenAddress, strVenCity, strVenState, strVenCountry, strVenZipcode, strVenPhone1, strVenFax, strVenEmail, strVenSupName}

                                'set the result description
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Updated"")"
                                oLogParams = New Object() {strVenSupName, strVenContactName}
                            End If

                            Dim dbCommand As New System.Data.OleDb.OleDbCommand(strSql, dbConnection)
                            AddDbParameters(dbCommand, oSqlParams)
                            Try
                                'insert or update the vendor record
                                dbCommand.ExecuteNonQuery()
                            Catch ex As Exception
                                Call DisplayErrorMsgs(ex, 0)
                                ' The result row then logs the failure, not Added or Updated.
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ?)"
                                oLogParams = New Object() {strVenSupName, strVenContactName, "Failed - " & ex.Message}
                            End Try

                            'Log the record as imported, updated or failed
                            dbCommand = New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                            AddDbParameters(dbCommand, oLogParams)
                            Try
                                dbCommand.ExecuteNonQuery()
                            Catch ex As Exception
                                Call DisplayErrorMsgs(ex, 0)
                            End Try

                        Next 'oVendor

                    Catch ex As Exception
                        Call DisplayErrorMsgs(ex, 0)
                    End Try

                    'log off the CRE
                    SbaLogOff()
                End If 'SbaLogOn()
            End If 'Connection Block

            'And release the database connection
            Try
                ' The state check covers the case where Open failed and the connection never
                ' opened.
                If Not dbConnection Is Nothing AndAlso dbConnection.State <> System.Data.ConnectionState.Closed Then
                    dbConnection.Close()
                End If
            Catch ex As Exception
                Call DisplayErrorMsgs(ex, 0)
            End Try

        End If 'CrypkeyIsValid()

    End Sub 'ImportVendors()


#End Region 'vendors

#Region "accounts"

    ''' <summary>
    ''' Same order as ImportVendors: results cleared, key checked, connection opened, then SBA
    ''' logon. The flag reset and the final delete run only when both the connection and the logon
    ''' succeeded.
    ''' </summary>
    Public Sub ImportFinancialAccounts()

        ' Clear previous results - fix for issue #3220 
        ClearTableData("saResult")

        'database variables
        Dim bConnectionIsOpen As Boolean
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbRecSet As OleDb.OleDbDataReader

        'SQL command
        Dim strSql As String
        'SELECT Statement
        Dim strSqlCmd As String
        'checks for previously-imported accounts
        Dim acctExistsSql As String
        Dim bAcctExists As Boolean

        'SQL variables for the ChartofAccounts table
        Dim strFinAccID As String
        Dim strFinAccName As String
        Dim strFinAccFullName As String
        Dim strFinAccNum As String
        Dim strFinAccDesc As String
        Dim strFinAccType As String

        'SbA dataset variables
        Dim oAccountsView As SBATLB.IFinancialAccountView
        Dim oAccountsDataView As System.Data.DataView
        Dim oAccountsDataRowView As System.Data.DataRowView
        Dim oAccount As SBATLB.IFinancialAccount

        'check CRE key validity
        If Not CrypkeyIsValid() Then
            Call DisplayErrorMsgsString("Cannot complete required function because:" & System.Environment.NewLine & _
                                        System.Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
        Else
            'establish a connection to the database
            dbConnection = New System.Data.OleDb.OleDbConnection
            bConnectionIsOpen = False
            dbConnection.ConnectionString = feConnectionString
            Try
                dbConnection.Open()
                bConnectionIsOpen = True
            Catch ex As Exception
                Call DisplayErrorMsgs(ex, 0)
            End Try

            If bConnectionIsOpen Then 'Connection Block
                'log in to the CRE
                If SbaLogOn() Then

                    'reset the import flag on all accounts
                    Try
                        ' Every account is set back to 0 here and each one written in this run is
                        ' set to 1, so after the loop a 0 marks a row this run did not insert or
                        ' update. If this reset fails the import still runs and flags from earlier
                        ' runs stay in place.
                        strSqlCmd = "UPDATE ChartOfAccounts SET qbIsImported = 0"

                        Dim dbcmd As New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                        dbcmd.ExecuteNonQuery()

                    Catch ex As Exception
                        Call DisplayErrorMsgs(ex, 0)
                    End Try

                    'instantiate the account object
                    oAccountsView = mSbaInstance.FinancialAccounts
                    oAccountsDataView = oAccountsView.DataView

                    'sort the accounts by name
                    With oAccountsDataView
                        .Sort = "Name ASC"
                        ' The view is only read while it is enumerated; AllowEdit False stops
                        ' edits through the DataRowView.
                        .AllowEdit = False
                    End With

                    ' One Try wraps the whole loop, so an exception while reading an account's
                    ' fields ends it; later accounts are skipped, but SbaLogOff and the delete
                    ' below still run.
                    Try
                        'enumerate the account objects in the smallbiz instance, importing each to the QB db
                        For Each oAccountsDataRowView In oAccountsDataView

                            'get match the instance of the oAccount object to the record within the current DataRowView
                            oAccount = CType(CType(oAccountsView, SBATLB.IBaseMasterView).GetByDataRow(oAccountsDataRowView.Row), SBATLB.IFinancialAccount)

                            '*****GET ACCOUNT INFO*****

                            'store a local copy of the account record's name so we don't tromp the orig name
                            Dim sAccountName As String = CType(oAccount, SBATLB.IAccount).Name()

                            'assign the local account name as the base account name
                            strFinAccName = sAccountName

                            'the full name is the plain account name
                            strFinAccFullName = strFinAccName

                            'get the account type name
                            strFinAccType = oAccount.FinancialAccountType.ToString

                            'get the account number
                            Dim sAccountNumber As String = CType(oAccount, SBATLB.IAccount).DisplayNumber
                            strFinAccNum = sAccountNumber

                            'get the description, if any
                            strFinAccDesc = oAccount.Comments()

                            'truncate fields > max size allowed for AccDesc
                            If strFinAccDesc.Length > 255 Then
                                strFinAccDesc = Left(strFinAccDesc, 255)
                            End If

                            'populate the description field
                            If Not 0 < strFinAccDesc.Length Then
                                strFinAccDesc = Nothing
                            End If

                            'concatenating the number to the name for import to QB, making the name searchable by number and name in QB
                            ' AccID is the match key, built from number and name; e.g. number
                            ' "1000" and name "Cash" give "1000 - Cash". Renumbering or renaming
                            ' an account in SBA therefore inserts a new row instead of updating
                            ' the old one, and an account with no number gets " - Cash".
                            strFinAccID = sAccountNumber & " - " & sAccountName

                            'look for previously-imported accounts, and update instead of re-importing w/NULL
                            acctExistsSql = "SELECT AccID FROM ChartOfAccounts WHERE AccID = ?"
                            Dim dbcmd As New System.Data.OleDb.OleDbCommand(acctExistsSql, dbConnection)
                            AddDbParameters(dbcmd, New Object() {strFinAccID})
                            dbRecSet = dbcmd.ExecuteReader()

                            bAcctExists = dbRecSet.HasRows
                            dbRecSet.Close()

                            Dim oSqlParams As Object()

                            If Not bAcctExists Then
                                'set the command text and parameters for insert
                                strSql = "INSERT INTO ChartOfAccounts " & _
                                         "(AccID, AccName, AccFullName, AccType, AccNmbr, AccDesc, qbIsImported) " & _
                                         "VALUES (?, ?, ?, ?, ?, ?, 1)"
                                oSqlParams = New Object() {strFinAccID, strFinAccName, strFinAccFullName, strFinAccType, strFinAccNum, strFinAccDesc}

                                'set the result description
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Added"")"
                            Else
                                'set the command text and parameters for update
                                strSql = "UPDATE ChartOfAccounts SET AccName = ?, AccFullName = ?" & _
                                         ", AccType = ?, AccNmbr = ?, AccDesc = ?, qbIsImported = 1" & _
                                         " WHERE AccID = ?"
                                oSqlParams = New Object() {strFinAccName, strFinAccFullName, strFinAccType, strFinAccNum, strFinAccDesc, strFinAccID}

                                'set the result description
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ""Updated"")"
                            End If

                            Dim dbCommand As New System.Data.OleDb.OleDbCommand(strSql, dbConnection) 'execute the command
                            AddDbParameters(dbCommand, oSqlParams)
                            ' The result row is written only after the account write succeeds; if
                            ' the write throws, a "Failed - " row carrying the error text is
                            ' logged instead and the loop moves on to the next account.
                            Try
                                'insert or update the account record
                                dbCommand.ExecuteNonQuery()
                                ' For accounts the result Description is the account type, not the
                                ' name.
                                dbCommand = New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                                AddDbParameters(dbCommand, New Object() {strFinAccID, strFinAccType})
                                Try
                                    'log the record w/a result
                                    dbCommand.ExecuteNonQuery()
                                Catch ex As Exception
                                    Call DisplayErrorMsgs(ex, 0)
                                End Try

                            Catch ex As Exception
                                'set an error result message
                                strSqlCmd = "INSERT INTO saResult (Item, Description, [Action]) VALUES (?, ?, ?)"

                                'and log the error result
                                dbCommand = New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                                ' Action is a marker here, unlike the fixed "Added" and "Updated"
                                ' literals, so the error text can go into it.
                                AddDbParameters(dbCommand, New Object() {strFinAccID, strFinAccType, "Failed - " & ex.Message & " "})
                                Try
                                    'log the error w/a result
                                    dbCommand.ExecuteNonQuery()
                                Catch e As Exception
                                    Call DisplayErrorMsgs(e, 0)
                                End Try

                                'And continue in the routine
                            End Try

                        Next 'oAccount

                    Catch ex As Exception
                        Call DisplayErrorMsgs(ex, 0)
                    End Try

                    'log off the CRE
                    SbaLogOff()

                    'remove all flawed records at import level
                    Try
                        ' Runs after SbaLogOff, on the connection that is still open; DELETE * is
                        ' Jet/Access SQL syntax.
                        strSqlCmd = "DELETE * FROM ChartOfAccounts WHERE qbIsImported = 2"

                        Dim dbcmd As New System.Data.OleDb.OleDbCommand(strSqlCmd, dbConnection)
                        dbcmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Call DisplayErrorMsgs(ex, 0)
                    End Try

                End If 'SbaLogOn()
            End If 'Connection Block

            'And release the database connection
            Try
                If Not dbConnection Is Nothing AndAlso dbConnection.State <> System.Data.ConnectionState.Closed Then
                    dbConnection.Close()
                End If
            Catch ex As Exception
                Call DisplayErrorMsgs(ex, 0)
            End Try

        End If 'CrypkeyIsValid()

    End Sub 'ImportFinancialAccounts()

#End Region 'accounts

#End Region 'IMPORT SECTION


End Class
