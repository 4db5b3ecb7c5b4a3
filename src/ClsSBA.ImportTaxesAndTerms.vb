' Copies active tax and payment-term records from the Small Business Accounting instance into
' tables reached through an OLE DB connection, and writes one row per processed item into
' saResult. Both routines follow the same sequence: clear saResult, check the license, open the
' connection, log on to SBA, walk a filtered and name-sorted DataView of SBA objects, then log off
' and close. For each object, a SELECT on its name decides between INSERT and UPDATE. SQL text is
' built by concatenation, with names wrapped in double quotes and embedded quotes doubled.
Option Strict Off
Option Explicit On

Imports Microsoft.BusinessSolutions.SmallBusinessAccounting
Imports System.Data.OleDb

Partial Public Class ClsSBA


    ''' <summary>
    ''' Runs three passes in a fixed order: item tax groups into SalesTaxCodes, single tax codes
    ''' into SalesTaxRates, then sales tax groups into SalesTaxRates with their combined rate.
    ''' </summary>
    Public Sub ImportTaxes()
        ' Called before the license check, so it runs even when the import stops there.
        ClearTableData("saResult")

        ' A failed check exits before any connection object exists, so there is nothing to close.
        If Not CrypkeyIsValid() Then
            DisplayErrorMsgsString("Cannot complete required function because:" & Environment.NewLine & Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
            Exit Sub
        End If

        '
        'create the new ERP connection
        '
        Dim oSBAcn As OleDb.OleDbConnection
        oSBAcn = New OleDbConnection
        ' bOk becomes True only if Open did not throw; AndAlso then skips SbaLogOn entirely on a
        ' failed connection, yet the cleanup at the end still runs.
        Dim bOk As Boolean
        bOk = False
        oSBAcn.ConnectionString = feConnectionString
        Try
            oSBAcn.Open()
            bOk = True
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

        '
        'logon to SBA system
        '
        If bOk AndAlso SbaLogOn() Then

        Dim dvBase As DataView
        Dim rdBase As DataRowView
        Dim cbBase As OleDbCommand
        Dim bExists As Boolean
        Dim bTaxable As Boolean
        Dim rdBase1 As OleDbDataReader
        Dim cmd As String
        Dim cmd1 As String
        Dim strv As String
        Dim strNm As String
        Dim strDesc As String
        Dim strTbl As String
        Dim strTblRow As String

        '
        'import the item tax groups
        '
        Dim oTaxGrp As IItemTaxGroup
        Dim oTaxGVD As IItemTaxGroupView
        oTaxGVD = mSbaInstance.ItemTaxGroups
        dvBase = oTaxGVD.DataView
        ' Only active records are imported, in name order; AllowEdit is False so the view cannot
        ' be changed through it.
        dvBase.RowFilter = "Active = TRUE"
        dvBase.Sort = "Name ASC"
        dvBase.AllowEdit = False
        Try
            strTbl = "SalesTaxCodes"
            For Each rdBase In dvBase
                oTaxGrp = CType(oTaxGVD.GetByDataRow(rdBase.Row), IItemTaxGroup)
                strNm = oTaxGrp.Name
                ' Doubles embedded quotes inside a double-quoted literal, e.g. the name 6" Pipe
                ' becomes "6"" Pipe".
                strTblRow = """" & Replace(strNm, """", """""") & """"
                ' AutoIncludeAllTaxCodes is stored in Members as the text literal "true" or
                ' "false", and it picks Taxable or Non-Taxable for the log row.
                bTaxable = oTaxGrp.AutoIncludeAllTaxCodes
                If bTaxable Then
                    strv = """true"""
                Else
                    strv = """false"""
                End If
                cmd1 = "SELECT TaxItemName FROM " & strTbl & " WHERE TaxItemName = " & strTblRow
                cbBase = New OleDbCommand(cmd1, oSBAcn)
                ' The reader is closed right after HasRows is read so the same connection can run
                ' the following INSERT or UPDATE.
                rdBase1 = cbBase.ExecuteReader
                bExists = rdBase1.HasRows
                rdBase1.Close()
                If Not bExists Then
                    cmd = "INSERT INTO " & strTbl & " ( TaxItemName, Members ) VALUES (" & _
                        strTblRow & ", " & strv & ")"
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", " & _
                        IIf(bTaxable, """Taxable""", """Non-Taxable""") & ", ""Added"")"
                Else
                    cmd = "UPDATE " & strTbl & " SET Members = " & _
                        strv & " WHERE TaxItemName = " & strTblRow
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", " & _
                        IIf(bTaxable, """Taxable""", """Non-Taxable""") & ", ""Updated"")"
                End If
                cbBase = New OleDbCommand(cmd, oSBAcn)
                ' Each statement has its own Try, so a failing row shows an error and the loop
                ' goes on; the saResult row is still written even if the main statement failed.
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
                cbBase = New OleDbCommand(strDesc, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
            Next
        Catch ex As Exception
            'push errors to screen
            DisplayErrorMsgs(ex, 0)
        End Try

        '
        'import the tax rates
        '
        Dim oTaxC As ITaxCode
        Dim oTCVD As ITaxCodeView
        Dim decVal As Decimal
        oTCVD = mSbaInstance.TaxCodes
        dvBase = oTCVD.DataView
        dvBase.RowFilter = "Active = TRUE"
        dvBase.Sort = "Name ASC"
        dvBase.AllowEdit = False
        Try
            For Each rdBase In dvBase
                oTaxC = CType(oTCVD.GetByDataRow(rdBase.Row), ITaxCode)
                strNm = oTaxC.Name
                strDesc = oTaxC.Description
                ' The description is cut to 255 characters, and an empty one is stored as NULL
                ' rather than an empty string.
                If 255 < strDesc.Length Then strDesc = Left$(strDesc, 255)
                If 0 < strDesc.Length Then
                    strv = """" & Replace(strDesc, """", """""") & """"
                Else
                    strv = "NULL"
                End If
                strTblRow = """" & Replace(strNm, """", """""") & """"
                ' Takes the rate in effect at the current moment. Str always uses a period as the
                ' decimal separator and adds a leading space for positives, e.g. 7.25 gives "
                ' 7.25" in the SQL, while the log text uses normal string conversion, which
                ' follows the current culture.
                decVal = oTaxC.TaxRateValueForDate(Now).Percentage
                cmd1 = "SELECT TaxItemName FROM SalesTaxRates WHERE TaxItemName = " & strTblRow
                cbBase = New OleDbCommand(cmd1, oSBAcn)
                rdBase1 = cbBase.ExecuteReader
                bExists = rdBase1.HasRows
                rdBase1.Close()
                If Not bExists Then
                    cmd = "INSERT INTO SalesTaxRates ( TaxItemName, TaxItemDesc, TaxItemRate ) VALUES (" & _
                        strTblRow & ", " & strv & ", " & Str(decVal) & ")"
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", """ & decVal & " %"", ""Added"")"
                Else
                    cmd = "UPDATE SalesTaxRates SET TaxItemDesc = " & strv & ", TaxItemRate = " & Str(decVal) & _
                        " WHERE TaxItemName = " & strTblRow
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", """ & decVal & " %"", ""Updated"")"
                End If
                cbBase = New OleDbCommand(cmd, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
                cbBase = New OleDbCommand(strDesc, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
            Next
        Catch ex As Exception
            'push errors to screen
            DisplayErrorMsgs(ex, 0)
        End Try

        '
        'import the tax codes
        '
        Dim oTaxGrpC As ISalesTaxGroupDetail
        Dim oTax As ISalesTaxGroup
        Dim oTaxGVD1 As ISalesTaxGroupView
        ' Writes to the same SalesTaxRates table and key as the tax-rate pass, so a group whose
        ' name matches a tax code overwrites that row because this pass runs later.
        oTaxGVD1 = mSbaInstance.SalesTaxGroups
        dvBase = oTaxGVD1.DataView
        dvBase.RowFilter = "Active = TRUE"
        dvBase.Sort = "Name ASC"
        dvBase.AllowEdit = False
        Try
            For Each rdBase In dvBase
                oTax = CType(oTaxGVD1.GetByDataRow(rdBase.Row), ISalesTaxGroup)
                strNm = oTax.Name
                strTblRow = """" & Replace(strNm, """", """""") & """"
                Dim loColl1 As System.Collections.ArrayList
                loColl1 = oTax.SalesTaxGroupDetails.ChildList
                ' strv and decVal are reset for each group so values do not carry over from the
                ' previous group.
                strv = ""
                decVal = 0
                ' Builds a caret-separated list of member code names with a trailing caret and
                ' sums their current rates, e.g. members State at 6 and City at 1.5 give
                ' "State^City^" and 7.5. A group with no members gives an empty list and a rate of
                ' 0.
                For Each oTaxGrpC In loColl1
                    strv = strv & oTaxGrpC.TaxCode.Name & "^"
                    decVal = decVal + oTaxGrpC.TaxCode.TaxRateValueForDate(Now).Percentage
                Next
                ' Truncation happens after the list is fully built, so a long list can end partway
                ' through a name.
                If 255 < strv.Length Then strv = Left$(strv, 255)
                strDesc = """" & Replace(strv, """", """""") & """"
                ' The sum is rounded to four decimal places before it is used in both the SQL and
                ' the log text.
                decVal = Math.Round(decVal, 4)
                cmd1 = "SELECT TaxItemName FROM SalesTaxRates WHERE TaxItemName = " & strTblRow
                cbBase = New OleDbCommand(cmd1, oSBAcn)
                rdBase1 = cbBase.ExecuteReader
                bExists = rdBase1.HasRows
                rdBase1.Close()
                If Not bExists Then
                    cmd = "INSERT INTO SalesTaxRates ( TaxItemName, TaxItemDesc, TaxItemRate ) VALUES (" & _
                        strTblRow & ", " & strDesc & ", " & Str(decVal) & ")"
                    ' strNm is reused for the log statement here because the quoted name is
                    ' already held in strTblRow.
                    strNm = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", """ & decVal & " %"", ""Added"")"
                Else
                    cmd = "UPDATE SalesTaxRates SET TaxItemDesc = " & strDesc & _
                        ", TaxItemRate = " & Str(decVal) & _
                        " WHERE TaxItemName = " & strTblRow
                    strNm = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", """ & decVal & " %"", ""Updated"")"
                End If
                cbBase = New OleDbCommand(cmd, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
                cbBase = New OleDbCommand(strNm, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
            Next
        Catch ex As Exception
            'push errors to screen
            DisplayErrorMsgs(ex, 0)
        End Try
        '
        'logoff
        '
        SbaLogOff()

        End If

        ' Sits outside the logon block, so it also closes a connection that opened when SbaLogOn
        ' failed; the state check skips Close when Open never succeeded.
        Try
            If Not (oSBAcn Is Nothing) Then
                If Not oSBAcn.State = ConnectionState.Closed Then
                    oSBAcn.Close()
                End If
            End If
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the names of active SBA payment terms into the ShippingTerm column of [Shipping
    ''' Terms]. It only inserts, and existing names are logged as Exists without being changed.
    ''' </summary>
    Public Sub ImportPaymentTerms()

        ClearTableData("saResult")

        If Not CrypkeyIsValid() Then
            DisplayErrorMsgsString("Cannot complete required function because:" & Environment.NewLine & Environment.NewLine & mCrypKeyMsg, "Functionality Not Enabled")
            Exit Sub
        End If
        '
        'create the new ERP connection
        '
        Dim oSBAcn As OleDb.OleDbConnection
        oSBAcn = New OleDbConnection
        Dim bOk As Boolean
        bOk = False
        oSBAcn.ConnectionString = feConnectionString
        Try
            oSBAcn.Open()
            bOk = True
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

        ' SbaLogOn is attempted only after the connection has opened; all work below is skipped
        ' otherwise.
        If bOk AndAlso SbaLogOn() Then
        '
        'import the payment terms
        '
        Dim dvBase As DataView
        Dim rdBase As DataRowView
        Dim cbBase As OleDbCommand
        Dim bExists As Boolean
        Dim rdBase1 As OleDbDataReader
        Dim cmd As String
        Dim cmd1 As String
        Dim strNm As String
        Dim strDesc As String
        Dim strTblRow As String
        Dim oTerm As IPaymentTerm
        Dim oPTVD As IPaymentTermView
        oPTVD = mSbaInstance.PaymentTerms
        dvBase = oPTVD.DataView
        dvBase.RowFilter = "Active = TRUE"
        dvBase.Sort = "Name ASC"
        dvBase.AllowEdit = False
        Try
            For Each rdBase In dvBase
                oTerm = CType(oPTVD.GetByDataRow(rdBase.Row), IPaymentTerm)
                strNm = oTerm.Name
                strTblRow = """" & Replace(strNm, """", """""") & """"
                ' The bracketed table name is needed because it contains a space.
                cmd1 = "SELECT ShippingTerm FROM [Shipping Terms] WHERE ShippingTerm = " & strTblRow
                cbBase = New OleDbCommand(cmd1, oSBAcn)
                rdBase1 = cbBase.ExecuteReader
                bExists = rdBase1.HasRows
                rdBase1.Close()
                If Not bExists Then
                    cmd = "INSERT INTO [Shipping Terms] ( " & _
                        "ShippingTerm ) VALUES (" & _
                        strTblRow & ")"
                    ' Payment terms carry no description here, so the log row's Description is
                    ' NULL.
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", " & _
                        "NULL, ""Added"")"
                Else
                    ' An empty command marks that nothing needs writing; the length test below
                    ' then skips execution, while the Exists log row is still recorded.
                    cmd = ""
                    strDesc = "INSERT INTO saResult (Item, Description, [Action]) VALUES (" & _
                        strTblRow & ", " & _
                        "NULL, ""Exists"")"
                End If
                If 0 < cmd.Length Then
                    cbBase = New OleDbCommand(cmd, oSBAcn)
                    Try
                        cbBase.ExecuteNonQuery()
                    Catch ex As Exception
                        DisplayErrorMsgs(ex, 0)
                    End Try
                End If
                ' The log insert runs for every term, whether it was added or already present.
                cbBase = New OleDbCommand(strDesc, oSBAcn)
                Try
                    cbBase.ExecuteNonQuery()
                Catch ex As Exception
                    DisplayErrorMsgs(ex, 0)
                End Try
            Next
        Catch ex As Exception
            'push errors to screen
            DisplayErrorMsgs(ex, 0)
        End Try
        '
        'logoff
        '
        SbaLogOff()

        End If

        ' Runs whether or not logon succeeded; Close is called only when the connection is not
        ' already closed.
        Try
            If Not (oSBAcn Is Nothing) Then
                If Not oSBAcn.State = ConnectionState.Closed Then
                    oSBAcn.Close()
                End If
            End If
        Catch ex As Exception
            DisplayErrorMsgs(ex, 0)
        End Try

    End Sub

End Class
