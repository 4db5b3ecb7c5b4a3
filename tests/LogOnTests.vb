' Logging on to the accounting host's stand-in as ClsSBA does: the registry key, SBAAPI.DLL and
' the company file.
Public Class LogOnTests

    <Fact>
    Public Sub AnImportLogsOnThroughTheInstalledHostAndBringsTheCompanysRecords()
        Dim fe As String = NewFrontEnd()
        Dim server As String = NewCompany("<PaymentTerm><Name>Net 30</Name><Active>true</Active></PaymentTerm>")
        Assert.Empty(Dialogs(Sub() NewSba(fe, server).ImportPaymentTerms()))
        Assert.Equal(New String() {"Net 30||Added"}, Results(fe))
        Assert.Equal("Net 30", Query(fe, "SELECT ShippingTerm FROM [Shipping Terms]").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AnUnknownCompanyFailsAtStepSevenAndWritesNothing()
        Dim fe As String = NewFrontEnd()
        Dim server As String = NewCompany("<PaymentTerm><Name>Net 30</Name><Active>true</Active></PaymentTerm>")
        Dim shown = Dialogs(Sub() NewSba(fe, server, "Nobody").ImportPaymentTerms())
        Assert.StartsWith("Exception in ERPlite to SBA link (ERP.ClsSBA): SbaLogOn() failed at 7" & Environment.NewLine & "Tried assembly:   " & Path.Combine(Root, "stubs", "SBAAPI", "bin", "Debug", "net48", "SBAAPI.DLL"), shown(0))
        Assert.Contains("No company database ""Nobody""", shown(1))
        Assert.Empty(Results(fe))
        Assert.Empty(Query(fe, "SELECT * FROM [Shipping Terms]").Rows)
    End Sub

End Class
