' What the tests share: front ends made from the schema, company files for the accounting host's
' stand-in, ClsSBA set up as RunMe sets it, and a watcher that reads and closes dialogs.
Imports System.Reflection
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestSupport

    Public ReadOnly Root As String = FindRoot()

    ' The checkout's top folder. The registry key of the built SBAAPI.DLL is pointed at here,
    ' before anything reads the registry.
    Private Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "src", "FrontEnd.sql"))
            dir = Path.GetDirectoryName(dir)
        End While
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(dir, "stubs", "SBAAPI", "bin", "Debug", "net48", "registry"))
        Return dir
    End Function

    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "erp-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' A front end made from the schema, Pro where asked, with the test's own rows.
    Public Function NewFrontEnd(Optional ByVal pro As Boolean = False, Optional ByVal sql As String = "") As String
        Dim fe As String = Path.Combine(NewFolder(), "fe.mdb")
        Exec(fe, File.ReadAllText(Path.Combine(Root, "src", "FrontEnd.sql")))
        If pro Then Exec(fe, File.ReadAllText(Path.Combine(Root, "src", "FrontEndPro.sql")))
        If sql.Length > 0 Then Exec(fe, sql)
        Return fe
    End Function

    Public Sub Exec(ByVal fe As String, ByVal sql As String)
        Using conn As New SqliteConnection("Data Source=" & fe)
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Query(ByVal fe As String, ByVal sql As String) As DataTable
        Dim table As New DataTable
        Using conn As New SqliteConnection("Data Source=" & fe)
            Using adapter As New SqliteDataAdapter(sql, conn)
                adapter.Fill(table)
            End Using
        End Using
        Return table
    End Function

    ' The rows of saResult, each as "Item|Description|Action".
    Public Function Results(ByVal fe As String) As List(Of String)
        Return (From row In Query(fe, "SELECT * FROM saResult").Rows.Cast(Of DataRow)() _
                Select String.Join("|", row.ItemArray.Select(Function(v) v.ToString))).ToList()
    End Function

    ' A server folder holding the company "Test": tests/Company.xml where no records are given.
    Public Function NewCompany(Optional ByVal records As String = Nothing) As String
        Dim server As String = NewFolder()
        If records Is Nothing Then records = File.ReadAllText(Path.Combine(Root, "tests", "Company.xml"))
        If Not records.StartsWith("<Company>") Then records = "<Company>" & records & "</Company>"
        File.WriteAllText(Path.Combine(server, "Test.xml"), records)
        Return server
    End Function

    Public Function Company(ByVal server As String) As DataSet
        Dim data As New DataSet
        data.ReadXml(Path.Combine(server, "Test.xml"))
        Return data
    End Function

    ' ClsSBA as RunMe sets it up, with the licence check answered from the test itself.
    Public Function NewSba(ByVal fe As String, ByVal server As String, Optional ByVal database As String = "Test") As ClsSBA
        Dim sba As New ClsSBA()
        sba.fepath = fe
        sba.AccessVersion = 11
        sba.SbaServerName = server
        sba.SbaDatabaseName = database
        For Each field As String In New String() {"mCrypKeyIsChecked", "mCrypKeyIsValid"}
            GetType(ClsSBA).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(sba, True)
        Next
        Return sba
    End Function

    ' Runs the job and gives back each dialog it showed, as "title: text" ("text" alone for a
    ' message box). Each dialog is closed, or handed to answer where one is given.
    Public Function Dialogs(ByVal job As Action, Optional ByVal answer As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New List(Of Form)
        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 50
        AddHandler timer.Tick, Sub()
                                   For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If handled.Contains(dialog) OrElse Not dialog.Visible Then Continue For
                                       handled.Add(dialog)
                                       Dim message As FieldInfo = dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If message IsNot Nothing Then
                                           seen.Add(CStr(message.GetValue(dialog)))
                                       ElseIf TypeOf dialog Is FrmErrorMessage Then
                                           seen.Add(dialog.Text & ": " & CType(dialog, FrmErrorMessage).rtbErrorMessage.Text)
                                       Else
                                           seen.Add(dialog.Text)
                                       End If
                                       ' The answer runs once this tick is over, so that the timer can close what it opens.
                                       If answer IsNot Nothing AndAlso message Is Nothing Then
                                           dialog.BeginInvoke(New MethodInvoker(Sub() answer(dialog)))
                                       Else
                                           dialog.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            job()
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

    ' Runs the job with the regional settings of the named culture, as on a machine set up so.
    Public Sub InCulture(ByVal name As String, ByVal job As Action)
        Dim before As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
        Try
            job()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    ' RunMe run with these switches, FE standing for the front end; gives back the dialogs shown.
    Public Function RunMain(ByVal fe As String, ByVal args As String) As List(Of String)
        Return Dialogs(Sub() RunMe.Main(args.Split(" "c).Select(Function(a) If(a = "FE", fe, a)).ToArray()))
    End Function

End Module
