''' <summary>
''' Runs RunMe.Main with chosen switches, then checks the dialogs it shows and what it leaves in
''' saResult.
''' </summary>
Public Class RunMeTests

    <Fact>
    Public Sub UnknownSwitchIsReportedAndSkippedAndAMissingFrontEndStopsTheRun()
        Dim missing As String = Path.Combine(NewFolder(), "none.mdb")
        ' Each unknown switch and its stray value give one dialog apiece, and parsing goes on. The
        ' missing front end ends the run with no further dialog.
        Dim shown = Dialogs(Sub() RunMe.Main(New String() {"-x", "1", "-f", missing, "-a", "11"}))
        Assert.Equal(New String() {"Unknown parameter passed: -x", "Unknown parameter passed: 1", "Invalid frontend path provided.  " & missing}, shown)
    End Sub

    <Theory>
    <InlineData("ImportInventoryCount", "Under Construction: This function is under construction.")>
    <InlineData("ExportInventoryCount", "Under Construction: This function is under construction.")>
    <InlineData("ExportCustomers", "ERP - ExportCustomers() : ExportCustomers to SBA is not functional yet.")>
    <InlineData("ExportVendors", "ERP - ExportVendors() : ExportVendors to SBA is not functional yet.")>
    Public Sub TheUnfinishedProcessesEmptySaResultAndShowTheirNotice(ByVal process As String, ByVal notice As String)
        ' A leftover row is seeded so the test shows saResult being emptied even by processes that
        ' do nothing else.
        Dim fe As String = NewFrontEnd(sql:="INSERT INTO saResult VALUES ('old', 'row', 'Added');")
        Assert.StartsWith(notice, Assert.Single(RunMain(fe, "-f FE -a 11 -s server -d Test -p " & process)))
        Assert.Empty(Results(fe))
    End Sub

End Class
