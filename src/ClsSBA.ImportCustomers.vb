Option Strict Off
Option Explicit On

Imports Microsoft.BusinessSolutions.SmallBusinessAccounting


Partial Public Class ClsSBA

    ''' <summary>
    ''' Clears the result table, checks the licence, then copies every active customer from the live
    ''' SBA data into the front-end database. For each customer it either inserts or updates a
    ''' Customers row, adds one saResult row, and inserts or updates the default ship-to row. Most
    ''' failures are shown in a dialog and logged rather than thrown, so the import carries on where
    ''' it can.
    ''' </summary>
    Public Sub ImportCustomers()

        ' This runs before the licence check, so it happens even when the import is then refused.
        Call ClearTableData("saResult")

        ' CrypkeyIsValid asks the licence library only once per instance, and mCrypKeyMsg keeps
        ' the reason that is shown here.
        If (CrypkeyIsValid() = False) Then
            DisplayErrorMsgsString("Cannot complete required function because:" & System.Environment.NewLine & System.Environment.NewLine & _
                  mCrypKeyMsg, "Functionality Not Enabled")
            Exit Sub
        End If

        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oReader As System.Data.OleDb.OleDbDataReader = Nothing
        ' Set only after Open succeeds. A failed connection is reported, and all later work except
        ' the final close is skipped.
        Dim lOpen As Boolean = False
        Dim sQuery As String
        Dim Customer_Query As String
        Dim ShipTo_Query As String
        Dim SBAResult_Query As String
        ' Each value string is a ready SQL literal: either the bare word NULL or text in double
        ' quotes with any inner quotes doubled, so it can be joined straight into the SQL. For
        ' example, He said "hi" becomes "He said ""hi""".
        Dim sCurrencyUnit As String = "NULL"


        oConnection.ConnectionString = feConnectionString

        Try
            oConnection.Open()
            lOpen = True

        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)

        End Try

        If lOpen = True Then
            ' SbaLogOff below is reached only inside this branch, so logoff happens only after a
            ' successful logon. The loop's own Try keeps its exceptions from skipping it.
            If SbaLogOn() = True Then

                Dim dvCustomers As DataView
                Dim oCustomerAccountView As ICustomerAccountView
                oCustomerAccountView = mSbaInstance.CustomerAccounts
                dvCustomers = oCustomerAccountView.DataView
                ' Only active customers are read, in ascending name order, so saResult rows are
                ' added in that order.
                dvCustomers.RowFilter = "Active = TRUE"
                dvCustomers.Sort = "Name ASC"

                ' If this query throws, sCurrencyUnit keeps NULL from its declaration, and new
                ' customers are inserted with no currency.
                Try
                    sQuery = "SELECT [Base Currency] FROM [My Company Information]"

                    Dim oCommand As New System.Data.OleDb.OleDbCommand(sQuery, oConnection)
                    oReader = oCommand.ExecuteReader

                    ' AndAlso stops at the first False, so Read is called only when rows exist,
                    ' and the value is used only if it is non-empty. Otherwise the fixed default
                    ' name is used.
                    If oReader.HasRows = True AndAlso oReader.Read() AndAlso oReader.Item("Base Currency").ToString.Length > 0 Then
                        sCurrencyUnit = """" & Replace(oReader.Item("Base Currency").ToString, """", """""") & """"
                    Else
                        sCurrencyUnit = """United States of America Dollar"""
                    End If
                    oReader.Close()


                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)

                End Try

                Try

                    Dim oRowView As DataRowView
                    Dim oCustomerVendorAddress As ICustomerVendorAddress
                    Dim oCustomerAccount As ICustomerAccount
                    ' The three statements for a customer each have their own handler. An
                    ' exception while reading the SBA fields is caught by the outer handler
                    ' instead, which ends the whole loop.
                    For Each oRowView In dvCustomers
                        oCustomerAccount = oCustomerAccountView.GetByDataRow(oRowView.Row)
                        Dim sAccountName As String = """" & Replace(oCustomerAccount.Name, """", """""") & """"
                        ' The Business address supplies both the bill-to columns and the ship-to
                        ' row.
                        oCustomerVendorAddress = oCustomerAccount.CustomerVendorAddresses.GetByType(CustomerVendorAddressType.Business)
                        Dim sPrimaryContactName As String = "NULL"
                        Dim sBillToAddress1 As String = "NULL"
                        Dim sBillToAddress2 As String = "NULL"
                        Dim sBillToCity As String = "NULL"
                        Dim sBillToState As String = "NULL"
                        Dim sBillToCountry As String = "NULL"
                        Dim sBillToPostalCode As String = "NULL"
                        Dim sBillToPhone As String = "NULL"
                        Dim sBillToFax As String = "NULL"
                        Dim sBillToEmail As String = "NULL"
                        Dim sBillToAddress As String

                        ' The primary contact is tested for Nothing before its name is read. The
                        ' same name fills both contact columns and the saResult description.
                        If Not IsNothing(oCustomerAccount.GetPrimaryContact()) Then
                            If oCustomerAccount.GetPrimaryContact().Name.Length > 0 Then
                                sPrimaryContactName = """" & Replace(oCustomerAccount.GetPrimaryContact().Name, """", """""") & """"
                            End If
                        End If

                        If oCustomerVendorAddress.Address1.Length > 0 Then
                            sBillToAddress1 = """" & Replace(oCustomerVendorAddress.Address1, """", """""") & """"

                        End If

                        If oCustomerVendorAddress.Address2.Length > 0 Then
                            sBillToAddress2 = """" & Replace(oCustomerVendorAddress.Address2, """", """""") & """"

                        End If
                        ' With Address1 "1 Main St" and Address2 "Suite 2", the result is "1 Main
                        ' St", a CrLf, then "Suite 2", all in one quoted literal. If Address1 is
                        ' empty but Address2 is not, the text starts with the CrLf.
                        sBillToAddress = sBillToAddress1
                        ' A second address line goes into the same field, on a line of its own.
                        If sBillToAddress2 <> "NULL" Then sBillToAddress = """" & Replace(oCustomerVendorAddress.Address1 & vbCrLf & oCustomerVendorAddress.Address2, """", """""") & """"

                        If oCustomerVendorAddress.City.Length > 0 Then
                            sBillToCity = """" & Replace(oCustomerVendorAddress.City, """", """""") & """"

                        End If

                        If oCustomerVendorAddress.State.Length > 0 Then
                            sBillToState = """" & Replace(oCustomerVendorAddress.State, """", """""") & """"

                        End If

                        ' Country is an object that can be Nothing, unlike the text fields, which
                        ' are judged only by their length.
                        If Not IsNothing(oCustomerVendorAddress.Country) Then
                            If oCustomerVendorAddress.Country.Name.Length > 0 Then
                                sBillToCountry = """" & Replace(oCustomerVendorAddress.Country.Name, """", """""") & """"
                            End If
                        End If

                        If oCustomerVendorAddress.ZipCode.Length > 0 Then
                            sBillToPostalCode = """" & Replace(oCustomerVendorAddress.ZipCode, """", """""") & """"

                        End If

                        ' The phone, fax and e-mail are each fetched twice by GetByType, once to
                        ' test the length and once to build the literal.
                        If oCustomerAccount.CustomerVendorPhones.GetByType(CustomerVendorPhoneType.Business).PhoneNumber.Length > 0 Then
                            sBillToPhone = """" & Replace(oCustomerAccount.CustomerVendorPhones.GetByType(CustomerVendorPhoneType.Business).PhoneNumber, """", """""") & """"
                        End If

                        If oCustomerAccount.CustomerVendorFaxes.GetByType(CustomerVendorFaxType.Business).FaxNumber.Length > 0 Then
                            sBillToFax = """" & Replace(oCustomerAccount.CustomerVendorFaxes.GetByType(CustomerVendorFaxType.Business).FaxNumber, """", """""") & """"

                        End If

                        If oCustomerAccount.CustomerVendorEmails.GetByType(CustomerVendorEmailType.Primary).EmailAddress.Length > 0 Then

                            sBillToEmail = """" & Replace(oCustomerAccount.CustomerVendorEmails.GetByType(CustomerVendorEmailType.Primary).EmailAddress, """", """""") & """"

                        End If

                        ' Rows are matched on the exact customer name, quoted the same way as in
                        ' the INSERT. Any matching row sends this customer down the UPDATE branch.
                        sQuery = "SELECT CustomerID " & _
                                 " FROM Customers " & _
                                 "Where Customers.CustomerName = " & sAccountName & ""

                        Dim oCommand As New System.Data.OleDb.OleDbCommand(sQuery, oConnection)

                        Dim isAcctExisting As Boolean
                        ' The reader is closed before the next command runs on the same
                        ' connection.
                        oReader = oCommand.ExecuteReader
                        isAcctExisting = oReader.HasRows

                        oReader.Close()

                        If isAcctExisting = False Then
                            ' Both the bill-to columns and the plain columns get the same values.
                            ' CurrencyUnit is set only here, so an update leaves a customer's
                            ' currency as it was.
                            Customer_Query = "INSERT INTO Customers " & _
                                    "(CustomerName, " & _
                                    "[ContactName(billto)], " & _
                                    "[Address(billto)], " & _
                                    "[City(billto)], " & _
                                    "[StateOrProvince(billto)], " & _
                                    "[Country(billto)], " & _
                                    "[PostalCode(billto)], " & _
                                    "[PhoneNumber(billto)], " & _
                                    "[FaxNumber(billto)], " & _
                                    "[Email(billto)], " & _
                                    "ContactName, " & _
                                    "Address, " & _
                                    "City, " & _
                                    "StateOrProvince, " & _
                                    "Country, " & _
                                    "PostalCode, " & _
                                    "PhoneNumber, " & _
                                    "FaxNumber, " & _
                                    "Email, " & _
                                    "CurrencyUnit, qbIsImported) " & _
                                    "VALUES (" & sAccountName & ", " & sPrimaryContactName & ", " & sBillToAddress _
                                    & ", " & sBillToCity & ", " & sBillToState & ", " & sBillToCountry _
                                    & ", " & sBillToPostalCode & ", " & sBillToPhone & ", " & sBillToFax & _
                                    ", " & sBillToEmail & ", " & sPrimaryContactName & ", " & sBillToAddress & ", " & sBillToCity & ", " & sBillToState & _
                                    ", " & sBillToCountry & ", " & sBillToPostalCode & ", " & sBillToPhone & ", " & sBillToFax & _
                                    ", " & sBillToEmail & ", " & sCurrencyUnit & ", 1 )"

                            ' INSERT ... SELECT gets the new CustomerID by looking up the name in
                            ' Customers, so this only adds a row after Customer_Query has inserted
                            ' the customer. If several customers share the name, one ship-to row
                            ' is added for each. The -1 marks the row that the UPDATE branch
                            ' targets.
                            ShipTo_Query = "INSERT INTO CustomersExtraShipTo " & _
                                        "(ContactName, " & _
                                        "Address, " & _
                                        "City, " & _
                                        "StateOrProvince, " & _
                                        "Country, " & _
                                        "PostalCode, " & _
                                        "PhoneNumber, " & _
                                        "FaxNumber, " & _
                                        "Email, " & _
                                        "[Default], " & _
                                        "CustomerID) " & _
                                        "SELECT " & _
                                        sPrimaryContactName & ", " & _
                                        sBillToAddress & ", " & _
                                        sBillToCity & ", " & _
                                        sBillToState & ", " & _
                                        sBillToCountry & ", " & _
                                        sBillToPostalCode & ", " & _
                                        sBillToPhone & ", " & _
                                        sBillToFax & ", " & _
                                        sBillToEmail & ", " & _
                                        "-1, " & _
                                        "Customers.CustomerID " & _
                                        "FROM Customers WHERE (Customers.CustomerName = " & sAccountName & ")"

                            ' This records the name, the contact and whether the customer was
                            ' added or updated. An empty contact gives a NULL description.
                            SBAResult_Query = "INSERT INTO saResult" & _
                            " (Item, Description, [Action])" & _
                            " VALUES (" & sAccountName & ", " & sPrimaryContactName & ", ""Added"")"

                        Else

                            ' Every address column is overwritten, so an SBA field that is now
                            ' empty writes NULL over whatever was stored.
                            Customer_Query = "UPDATE Customers SET " & _
                            "[ContactName(billto)] = " & sPrimaryContactName & ", " & _
                            "[Address(billto)] = " & sBillToAddress & ", " & _
                            "[City(billto)] = " & sBillToCity & ", " & _
                            "[StateOrProvince(billto)] = " & sBillToState & ", " & _
                            "[Country(billto)] = " & sBillToCountry & ", " & _
                            "[PostalCode(billto)] = " & sBillToPostalCode & ", " & _
                            "[PhoneNumber(billto)] = " & sBillToPhone & ", " & _
                            "[FaxNumber(billto)] = " & sBillToFax & ", " & _
                            "[Email(billto)] = " & sBillToEmail & ", " & _
                            "ContactName = " & sPrimaryContactName & ", " & _
                            "Address = " & sBillToAddress & ", " & _
                            "City = " & sBillToCity & ", " & _
                            "StateOrProvince = " & sBillToState & ", " & _
                            "Country = " & sBillToCountry & ", " & _
                            "PostalCode = " & sBillToPostalCode & ", " & _
                            "PhoneNumber = " & sBillToPhone & ", " & _
                            "FaxNumber = " & sBillToFax & ", " & _
                            "Email = " & sBillToEmail & ", " & _
                            "qbIsImported = 1 " & _
                            "WHERE Customers.CustomerName = " & sAccountName & ""

                            ' Only the ship-to row with [Default] = -1 is changed; other ship-to
                            ' rows are left alone. If no row has that flag, this changes nothing.
                            ShipTo_Query = "UPDATE CustomersExtraShipTo " & _
                            "INNER JOIN Customers ON CustomersExtraShipTo.CustomerID = Customers.CustomerID " & _
                            "SET CustomersExtraShipTo.ContactName = " & sPrimaryContactName & ", " & _
                            "CustomersExtraShipTo.Address = " & sBillToAddress & ", " & _
                            "CustomersExtraShipTo.City = " & sBillToCity & ", " & _
                            "CustomersExtraShipTo.StateOrProvince = " & sBillToState & ", " & _
                            "CustomersExtraShipTo.Country = " & sBillToCountry & ", " & _
                            "CustomersExtraShipTo.PostalCode = " & sBillToPostalCode & ", " & _
                            "CustomersExtraShipTo.PhoneNumber = " & sBillToPhone & ", " & _
                            "CustomersExtraShipTo.FaxNumber = " & sBillToFax & ", " & _
                            "CustomersExtraShipTo.Email = " & sBillToEmail & " " & _
                            "WHERE Customers.CustomerName = " & sAccountName & _
                            " AND CustomersExtraShipTo.[Default] = -1"

                            SBAResult_Query = "INSERT INTO saResult" & _
                            " (Item, Description, [Action])" & _
                            " VALUES (" & sAccountName & ", " & sPrimaryContactName & ", ""Updated"")"

                        End If


                        ' The order matters: the customer row is written first, so a new
                        ' customer's ship-to SELECT can find its ID. The saResult row is still
                        ' added if this statement fails.
                        oCommand = New System.Data.OleDb.OleDbCommand(Customer_Query, oConnection)
                        Try
                            oCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)

                        End Try


                        ' Each statement is tried on its own, so a failure shows a dialog and the
                        ' next statement still runs.
                        oCommand = New System.Data.OleDb.OleDbCommand(SBAResult_Query, oConnection)
                        Try
                            oCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)

                        End Try

                        ' For a new customer whose insert failed, the SELECT finds no row and no
                        ' ship-to row is added.
                        oCommand = New System.Data.OleDb.OleDbCommand(ShipTo_Query, oConnection)
                        Try
                            oCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            DisplayErrorMsgs(ex, 0)

                        End Try
                    Next

                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)

                End Try

                ' This is the pair of SbaLogOn above and runs only after a successful logon.
                SbaLogOff()

            End If
        End If

        ' This runs whether or not the connection opened or the logon succeeded. The early licence
        ' exit returns before the connection is opened.
        Try
            If (oConnection IsNot Nothing) Then
                If Not oConnection.State = ConnectionState.Closed Then
                    oConnection.Close()
                End If
            End If
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)

        End Try


    End Sub


End Class
