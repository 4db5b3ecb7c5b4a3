' Logging on to the accounting host's stand-in as ClsSBA does: the registry key, SBAAPI.DLL and
' the company file.
Public Class LogOnTests

    ''' <summary>
    ''' Naming a company with no file in the server folder makes the log-on fail at step 7. The
    ''' first dialog names SBAAPI.DLL under the checkout's stubs folder, and no rows reach saResult
    ''' or Shipping Terms.
    ''' </summary>
    <Fact>
    Public Sub AnUnknownCompanyFailsAtStepSevenAndWritesNothing()
        Dim fe As String = NewFrontEnd()
        Dim server As String = NewCompany("<PaymentTerm><Name>Net 30</Name><Active>true</Active></PaymentTerm>")
        Dim shown = Dialogs(Sub() NewSba(fe, server, "Nobody").ImportPaymentTerms())
        Assert.StartsWith("Exception in ERPlite to SBA link (ERP.ClsSBA): SbaLogOn() failed at 7" & Environment.NewLine & "Tried assembly:   " & Path.Combine(Root, "stubs", "SBAAPI", "bin", "Debug", "net48", "SBAAPI.DLL"), shown(0))
        Assert.Contains("No company database ""Nobody""", shown(1))
        Assert.Empty(Results(fe))
        Assert.Empty(Query(fe, "SELECT * FROM [Shipping Terms]").Rows)
        ' The error log sits beside the front end at its path plus ".SBA_Errors.log", wrapped in
        ' START and END markers.
        Dim log As String = File.ReadAllText(fe & ".SBA_Errors.log")
        Assert.StartsWith("ERROR LOG --START--" & Environment.NewLine & "ERP's SbaLogOn() function --START--", log)
        Assert.Contains("Message:    No company database ""Nobody""", log)
        Assert.EndsWith("ERP's SbaLogOn() function --END--" & Environment.NewLine, log)
    End Sub

    <Fact>
    Public Sub ALogThatCannotBeWrittenIsReportedAndTheErrorStillShown()
        Dim fe As String = NewFrontEnd()
        ' A folder at the log's path makes the log write fail, so a dialog naming that path comes
        ' between the first dialog and the error text.
        Directory.CreateDirectory(fe & ".SBA_Errors.log")
        Dim shown = Dialogs(Sub() NewSba(fe, NewFolder(), "Nobody").ImportPaymentTerms())
        Assert.Equal(3, shown.Count)
        Assert.Contains(fe & ".SBA_Errors.log", shown(1))
        Assert.Contains("No company database ""Nobody""", shown(2))
    End Sub

End Class
