''' <summary>
''' Reads command-line switches into local settings, checks them, copies them onto one ClsSBA
''' instance, and then runs the single import, export or company-selection operation named by the -p
''' switch. All settings are assigned before the chosen method is called. Each check stops at its
''' first failure with a message box and returns without running any operation. The instance lives
''' in a module field and is set to Nothing after the operation, or when the operation name is
''' unknown.
''' </summary>
Module RunMe
    Private mSBA As ClsSBA

    Public Sub Main(ByVal args() As String)
        mSBA = New ClsSBA()

        REM Defaults
        Dim sbaServerName As String = ""
        Dim sbaDatabaseName As String = ""
        ' -1 marks a numeric setting as not given, and the checks below compare against it, so a
        ' value of -1 passed in is treated as absent.
        Dim processID As Long = -1
        Dim accessVersion As Integer = -1
        Dim frontEndPath As String = ""
        Dim sbaProcess As String = ""
        Dim i As Integer = 0

        ' Each known switch reads the next argument as its value, so the index moves by two. An
        ' unknown switch, or a last one with no value after it, is reported and skipped alone.
        Do While (i <= UBound(args))
            Select Case If(i < UBound(args), args(i), "")
                Case "-c" ' Parent Process ID. 
                    ' CLng and CInt raise a conversion error when the value after the switch is
                    ' not numeric.
                    processID = CLng(args(i + 1))
                    i = i + 2
                Case "-a"
                    accessVersion = CInt(args(i + 1))
                    i = i + 2
                Case "-f"
                    frontEndPath = args(i + 1)
                    i = i + 2
                Case "-p"
                    sbaProcess = args(i + 1)
                    i = i + 2
                Case "-s" 'SBA Server Name
                    sbaServerName = args(i + 1)
                    i = i + 2
                Case "-d" 'SBA Database Name
                    sbaDatabaseName = args(i + 1)
                    i = i + 2
                Case Else
                    MsgBox("Unknown parameter passed: " & args(i))
                    i = i + 1
            End Select
        Loop

        ' The parent process ID is optional, and the property is left unassigned when -c is
        ' absent.
        If processID <> -1 Then
            mSBA.ParentProcessID = processID
        End If

        ' Dir returns an empty string when nothing matches the path, so a path to a missing file
        ' ends the run here.
        If (Len(Dir(frontEndPath)) = 0) Then
            MsgBox("Invalid frontend path provided.  " & frontEndPath)
            Exit Sub
        End If
        mSBA.fepath = frontEndPath

        If (accessVersion = -1) Then
            MsgBox("No frontend version provided.  " & accessVersion)
            Exit Sub
        End If
        mSBA.AccessVersion = accessVersion

        ' SelectCompany is the only process that may run without a server or database name, and
        ' the empty values are still assigned.
        If Len(sbaServerName) = 0 And sbaProcess <> "SelectCompany" Then
            MsgBox("No Sba Server Name provided.")
            Exit Sub
        End If
        mSBA.SbaServerName = sbaServerName

        If Len(sbaDatabaseName) = 0 And sbaProcess <> "SelectCompany" Then
            MsgBox("No Sba Database Name provided.")
            Exit Sub
        End If
        mSBA.SbaDatabaseName = sbaDatabaseName

        ' An empty or unrecognized -p value falls to Case Else, which reports it and releases the
        ' instance without calling any operation.
        Select Case sbaProcess
            Case "SelectCompany"
                mSBA.SelectCompany()
            Case "ImportItems"
                mSBA.ImportItems()
            Case "ImportCustomers"
                mSBA.ImportCustomers()
            Case "ImportVendors"
                mSBA.ImportVendors()
            Case "ImportTaxes"
                mSBA.ImportTaxes()
            Case "ImportFinancialAccounts"
                mSBA.ImportFinancialAccounts()
            Case "ImportPaymentTerms"
                mSBA.ImportPaymentTerms()
            Case "ImportInventoryCount"
                mSBA.ImportInventoryCount()
            Case "ExportItems"
                mSBA.ExportItems()
            Case "ExportCustomers"
                mSBA.ExportCustomers()
            Case "ExportVendors"
                mSBA.ExportVendors()
            Case "ExportBills"
                mSBA.ExportBills()
            Case "ExportInvoices"
                mSBA.ExportInvoices()
            Case "ExportInventoryCount"
                mSBA.ExportInventoryCount()
            Case Else
                MsgBox("Unknown function called.")
                mSBA = Nothing
                Exit Sub
        End Select
        mSBA = Nothing
    End Sub
End Module
