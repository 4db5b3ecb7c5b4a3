' RunMe's checks after the front-end path, the licence refusal and the company dialog, all
' through the OLE DB stand-in on a front end made from the schema.
Public Class FrontEndTests

    ''' <summary>
    ''' Each case drops one argument or names an unknown function. RunMain gives back the messages
    ''' shown, and the run shows nothing else.
    ''' </summary>
    <Theory>
    <InlineData("-f FE -s server -d Test -p ImportItems", "No frontend version provided.  -1")>
    <InlineData("-f FE -a 11 -d Test -p ImportItems", "No Sba Server Name provided.")>
    <InlineData("-f FE -a 11 -s server -p ImportItems", "No Sba Database Name provided.")>
    <InlineData("-f FE -a 11 -s server -d Test -p Nonsense", "Unknown function called.")>
    Public Sub EachCheckStopsTheRunWithItsMessage(ByVal args As String, ByVal expected As String)
        Assert.Equal(New String() {expected}, RunMain(NewFrontEnd(), args))
    End Sub

    <Fact>
    Public Sub WithoutALicenceAnImportClearsSaResultAndTouchesNothingElse()
        ' The old saResult row proves the log is emptied before the licence check stops the run.
        ' The company's Bolt item proves nothing reached Products.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO saResult VALUES ('old', 'row', 'Added');")
        Dim shown = RunMain(fe, "-f FE -a 11 -s " & NewCompany("<Item><Name>Bolt</Name><AccountType>ServiceItem</AccountType></Item>") & " -d Test -p ImportItems")
        Assert.Equal(New String() {"Functionality Not Enabled: Cannot complete required function because:" & Environment.NewLine & Environment.NewLine & "No licence for ERP.exe was found on this computer."}, shown)
        Assert.Empty(Results(fe))
        Assert.Equal(0, Query(fe, "SELECT * FROM Products").Rows.Count)
    End Sub

    ''' <summary>
    ''' Reads only the first row, the one holding the stored company names.
    ''' </summary>
    Private Shared Function CompanyNames(ByVal fe As String) As String
        Dim row As DataRow = Query(fe, "SELECT * FROM [My Company Information]").Rows(0)
        Return row("SBA Server Name").ToString & "|" & row("SBA Database Name").ToString
    End Function

    <Fact>
    Public Sub SelectCompanyShowsTheStoredNamesAndOKWritesWhatWasTyped()
        ' The stored database name holds double quotes and the typed one an apostrophe and quotes;
        ' both must pass through verbatim.
        Dim fe As String = NewFrontEnd(sql:="UPDATE [My Company Information] SET [SBA Server Name] = 'old server', [SBA Database Name] = 'Old ""Co""';")
        Dim before As String = ""
        Dialogs(Sub() RunMe.Main(New String() {"-f", fe, "-a", "11", "-p", "SelectCompany"}),
                Sub(dialog)
                    Dim company As FrmSelectCompany = CType(dialog, FrmSelectCompany)
                    before = company.txtServerName.Text & "|" & company.txtDatabaseName.Text
                    company.txtServerName.Text = "/srv/companies"
                    company.txtDatabaseName.Text = "O'Brien ""Ltd"""
                    company.btnOK.PerformClick()
                End Sub)
        Assert.Equal("old server|Old ""Co""", before)
        Assert.Equal("/srv/companies|O'Brien ""Ltd""", CompanyNames(fe))
    End Sub

    <Fact>
    Public Sub SelectCompanyWritesNothingOnCancel()
        Dim fe As String = NewFrontEnd(sql:="UPDATE [My Company Information] SET [SBA Server Name] = 's', [SBA Database Name] = 'd';")
        Dim cancel = Dialogs(Sub() RunMe.Main(New String() {"-f", fe, "-a", "11", "-p", "SelectCompany"}),
                             Sub(dialog)
                                 CType(dialog, FrmSelectCompany).txtServerName.Text = "changed"
                                 CType(dialog, FrmSelectCompany).btnCancel.PerformClick()
                             End Sub)
        ' Cancelling after an edit still leaves the stored names as they were, and the dialog is
        ' the only thing the run shows.
        Assert.Equal(New String() {"Select Company"}, cancel)
        Assert.Equal("s|d", CompanyNames(fe))
    End Sub

End Class
