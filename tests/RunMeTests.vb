Public Class RunMeTests

    <Fact>
    Public Sub UnknownSwitchIsReportedAndSkippedAndAMissingFrontEndStopsTheRun()
        Dim missing As String = Path.Combine(NewFolder(), "none.mdb")
        Dim shown = Dialogs(Sub() RunMe.Main(New String() {"-x", "1", "-f", missing, "-a", "11"}))
        Assert.Equal(New String() {"Unknown parameter passed: -x", "Unknown parameter passed: 1", "Invalid frontend path provided.  " & missing}, shown)
    End Sub

End Class
