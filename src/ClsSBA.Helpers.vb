' Supports the accounting link with a cached licence check, name lookups against the live
' accounting data, error dialogs and an error log file. Each lookup filters a master view's
' DataView by exact name, takes the most recently modified match and converts that row to its
' typed account object. The error display methods call each other recursively to walk inner and
' loader exceptions, and each level is written to the log through ErrorLogAdd before its dialog is
' shown. The constructor starts a two-second timer whose handler runs on its own schedule from
' then on.
Partial Public Class ClsSBA
#Region "Class-wide Variables (declarations)--No Code Here"

    Private mSbaLogOnTried As Boolean = False
    Private mSbaLogOnSucceeded As Boolean = False

    ''' <summary>
    ''' System.Timers.Timer interval in milliseconds; with the default AutoReset its Elapsed event
    ''' repeats every 2 seconds on a thread-pool thread, not the UI thread.
    ''' </summary>
    Dim mAppTimer As New System.Timers.Timer(2000)

    Dim mParentProcessID As Long = -1

    Dim mDoEndNow As Boolean = False

    Private mFePathName As String = ""
    Private mERPliteModel As ModGeneralUtilities.ERPliteModel = ModGeneralUtilities.ERPliteModel.Unknown
    Private mErrorLogPathname As String = ""
    Private mServerName As String = ""
    Private mDatabaseName As String = ""

    ''' <summary>
    ''' While this is True, ErrorLogAdd writes the log-on section header once, before the next
    ''' message.
    ''' </summary>
    Private mInSbaLogOn As Boolean = False
    Private mStartedSbaLogOnErrorLog As Boolean = False
    ''' <summary>
    ''' False until the first ErrorLogAdd call, which truncates the file and writes the start
    ''' header; later calls append.
    ''' </summary>
    Private mStartedErrorLog As Boolean = False
    ''' <summary>
    ''' Cache pair for CrypkeyIsValid: the checked flag guards the stored result and message.
    ''' </summary>
    Private mCrypKeyIsChecked As Boolean = False
    Private mCrypKeyIsValid As Boolean = False
    Private mCrypKeyMsg As String = ""

#End Region

    ''' <summary>
    ''' Asks the licence library once; the answer and its reason are kept for every later call.
    ''' </summary>
    Private Function CrypkeyIsValid() As Boolean
        If Not mCrypKeyIsChecked Then
            mCrypKeyIsValid = CrypKey.IsLicensed(mCrypKeyMsg)
            ' Set only after the call returns, so if the licence call throws, the next call asks
            ' again.
            mCrypKeyIsChecked = True
        End If
        Return mCrypKeyIsValid
    End Function

#Region "Helpers that get objects from the Live SBA Database (NOT ImportData)"

    ''' <summary>
    ''' Returns Nothing when the vendor view is missing or no row matches. Single quotes are doubled
    ''' for the filter expression, so O'Brien becomes Name='O''Brien'. The match is exact, not a
    ''' prefix search.
    ''' </summary>
    Private Function GetVendorByName(ByVal strName As String) As Microsoft.BusinessSolutions.SmallBusinessAccounting.IVendorAccount
        GetVendorByName = Nothing
        Dim sbaVendorView As Microsoft.BusinessSolutions.SmallBusinessAccounting.IBaseMasterView
        sbaVendorView = mSbaInstance.VendorAccounts

        Dim dataRow As System.Data.DataRow = Nothing
        If sbaVendorView IsNot Nothing Then
            Dim dView As System.Data.DataView = sbaVendorView.DataView
            dView.RowFilter = "Name='" & Replace(strName, "'", "''") & "'"
            ' When several vendors share a name, the descending sort puts the newest
            ' ModifiedDateTime at index 0, so that one is returned.
            dView.Sort = "ModifiedDateTime DESC"
            If dView.Count > 0 Then
                dataRow = dView.Item(0).Row
            End If
        End If

        If dataRow IsNot Nothing Then
            GetVendorByName = CType(sbaVendorView.GetByDataRow(dataRow), Microsoft.BusinessSolutions.SmallBusinessAccounting.IVendorAccount)
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetVendorByName, applied to item accounts, with the same quoting,
    ''' newest-first rule and Nothing result.
    ''' </summary>
    Private Function GetItemByName(ByVal strName As String) As Microsoft.BusinessSolutions.SmallBusinessAccounting.IItemAccount
        GetItemByName = Nothing

        Dim sbaItemView As Microsoft.BusinessSolutions.SmallBusinessAccounting.IBaseMasterView
        sbaItemView = mSbaInstance.ItemAccounts

        Dim dataRow As System.Data.DataRow = Nothing
        If sbaItemView IsNot Nothing Then
            Dim dView As System.Data.DataView = sbaItemView.DataView
            dView.RowFilter = "Name='" & Replace(strName, "'", "''") & "'"
            dView.Sort = "ModifiedDateTime DESC"
            If dView.Count > 0 Then
                dataRow = dView.Item(0).Row
            End If
        End If

        If dataRow IsNot Nothing Then
            GetItemByName = CType(sbaItemView.GetByDataRow(dataRow), Microsoft.BusinessSolutions.SmallBusinessAccounting.IItemAccount)
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetVendorByName, applied to financial accounts; with duplicate names the most
    ''' recently modified account wins.
    ''' </summary>
    Private Function GetFinancialAccountByName(ByVal strName As String) As Microsoft.BusinessSolutions.SmallBusinessAccounting.IFinancialAccount
        GetFinancialAccountByName = Nothing
        Dim sbaFinancialAccountView As Microsoft.BusinessSolutions.SmallBusinessAccounting.IBaseMasterView
        sbaFinancialAccountView = mSbaInstance.FinancialAccounts

        Dim dataRow As System.Data.DataRow = Nothing
        If sbaFinancialAccountView IsNot Nothing Then
            Dim dView As System.Data.DataView = sbaFinancialAccountView.DataView
            dView.RowFilter = "Name='" & Replace(strName, "'", "''") & "'"
            dView.Sort = "ModifiedDateTime DESC"
            If dView.Count > 0 Then
                dataRow = dView.Item(0).Row
            End If
        End If

        If dataRow IsNot Nothing Then
            GetFinancialAccountByName = CType(sbaFinancialAccountView.GetByDataRow(dataRow), Microsoft.BusinessSolutions.SmallBusinessAccounting.IFinancialAccount)
        End If
    End Function

#End Region

#Region "Displaying Error Messages and Logging Error Messages"

    'Logs and displays the Full Error Message for the thrown exception E1 up through their nested 'Inner Exceptions'
    Private Sub DisplayErrorMsgs(ByRef e1 As System.Exception, Optional ByVal ErrorDepth As Integer = 0)
        Dim RetVal As String, RetVal2 As String
        Dim FrmErrorMessage1 As FrmErrorMessage

        ' The comparison is against the exact runtime type, so only a ReflectionTypeLoadException
        ' itself takes the detailed path. Any other exception type goes to the general branch
        ' below.
        If e1.GetType Is Type.GetType("System.Reflection.ReflectionTypeLoadException") Then
            DisplayErrorReflectionTypeLoadException(e1, ErrorDepth)
        Else
            RetVal = System.Environment.NewLine & "E Depth:    " & ErrorDepth.ToString & System.Environment.NewLine & _
                "Message:    " & e1.Message & System.Environment.NewLine & "GetType:    " & e1.GetType().ToString & _
                System.Environment.NewLine & "Source:     " & e1.Source & System.Environment.NewLine & _
                "StackTrace: " & e1.StackTrace & System.Environment.NewLine & "TargetSite: " & e1.TargetSite.Name
            ' The log receives the full detail in RetVal, but the dialog shows only the message
            ' text.
            RetVal2 = "Exception message: " & e1.Message
            ErrorLogAdd(RetVal)
            FrmErrorMessage1 = New FrmErrorMessage
            FrmErrorMessage1.Text = "Exception in ERPlite to SBA link (ERP.ClsSBA) - ReflectionTypeLoadException"
            FrmErrorMessage1.rtbErrorMessage.Text = RetVal2
            FrmErrorMessage1.rtbErrorMessage.ReadOnly = True
            ' ShowDialog blocks until the user closes it, so a chain of three nested exceptions
            ' produces three dialogs, one after another, with depths 0, 1 and 2.
            FrmErrorMessage1.ShowDialog()
            FrmErrorMessage1 = Nothing

            ' Recursion follows the InnerException chain one level per call and stops at the first
            ' exception without an inner one.
            If Not e1.InnerException Is Nothing Then
                'Handle Exception Message
                If e1.InnerException.GetType Is Type.GetType("System.Reflection.ReflectionTypeLoadException") Then
                    DisplayErrorReflectionTypeLoadException(e1.InnerException, ErrorDepth + 1)
                Else
                    DisplayErrorMsgs(e1.InnerException, ErrorDepth + 1)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows a read-only modal dialog with the given text and title. It writes nothing to the log,
    ''' which lets ErrorLogAdd report its own failures here without calling itself again.
    ''' </summary>
    Private Sub DisplayErrorMsgsString(ByVal strMsg As String, ByVal strTitle As String)
        Dim FrmErrorMessage1 As FrmErrorMessage
        FrmErrorMessage1 = New FrmErrorMessage
        FrmErrorMessage1.Text = strTitle
        FrmErrorMessage1.rtbErrorMessage.Text = strMsg
        FrmErrorMessage1.rtbErrorMessage.ReadOnly = True
        FrmErrorMessage1.ShowDialog()
        FrmErrorMessage1 = Nothing
    End Sub

    'Logs and displays the Full Error Message for the thrown exception E1 up through its loader exceptions and nested 'Inner Exceptions'
    Private Sub DisplayErrorReflectionTypeLoadException(ByRef e1 As System.Reflection.ReflectionTypeLoadException, Optional ByVal ErrorDepth As Integer = 0)
        Dim RetVal As String, RetVal2 As String
        Dim FrmErrorMessage1 As FrmErrorMessage

        RetVal = System.Environment.NewLine & "E Depth:    " & ErrorDepth.ToString & System.Environment.NewLine & _
            "Message:    " & e1.Message & System.Environment.NewLine & "GetType:    " & e1.GetType().ToString & _
            System.Environment.NewLine & "Source:     " & e1.Source & System.Environment.NewLine & _
            "StackTrace: " & e1.StackTrace & System.Environment.NewLine & "TargetSite: " & e1.TargetSite.Name
        ' Unlike DisplayErrorMsgs, this dialog shows the same full detail as the log entry.
        RetVal2 = RetVal
        ErrorLogAdd(RetVal)
        FrmErrorMessage1 = New FrmErrorMessage
        FrmErrorMessage1.Text = "Exception in ERPlite to SBA link (ERP.ClsSBA) - ReflectionTypeLoadException"
        FrmErrorMessage1.rtbErrorMessage.Text = RetVal2
        FrmErrorMessage1.rtbErrorMessage.ReadOnly = True
        FrmErrorMessage1.ShowDialog()
        FrmErrorMessage1 = Nothing

        ' Each loader exception is reported at depth + 1 before the inner exception, so all of
        ' them come ahead of the inner chain in both the log and the dialogs.
        If 0 < e1.LoaderExceptions.Length() Then
            Dim jException As System.Exception
            For Each jException In e1.LoaderExceptions()
                If jException.GetType Is Type.GetType("System.Reflection.ReflectionTypeLoadException") Then
                    DisplayErrorReflectionTypeLoadException(DirectCast(jException, System.Reflection.ReflectionTypeLoadException), ErrorDepth + 1)
                Else
                    DisplayErrorMsgs(jException, ErrorDepth + 1)
                End If
            Next jException
        End If

        If Not e1.InnerException Is Nothing Then
            'Handle Exception Message
            If e1.InnerException.GetType Is Type.GetType("System.Reflection.ReflectionTypeLoadException") Then
                DisplayErrorReflectionTypeLoadException(e1.InnerException, ErrorDepth + 1)
            Else
                DisplayErrorMsgs(e1.InnerException, ErrorDepth + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens, writes and closes the file on every call, so no handle stays open between messages.
    ''' The first call in an object's lifetime replaces any earlier log at mErrorLogPathname.
    ''' </summary>
    Private Sub ErrorLogAdd(ByVal strMsg As String)
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter
        Dim strPath As String = mErrorLogPathname

        Try
            If Not mStartedErrorLog Then
                FS = New System.IO.FileStream(strPath, IO.FileMode.Create, IO.FileAccess.Write)
            Else
                FS = New System.IO.FileStream(strPath, IO.FileMode.Append, IO.FileAccess.Write)
            End If
            SW = New System.IO.StreamWriter(FS)
            ' The start header is written only when this call created the file, so it appears once
            ' at the top.
            If mStartedErrorLog = False Then
                SW.WriteLine("ERROR LOG --START--")
                mStartedErrorLog = True
            End If
            ' Both flags must hold: the header is written while log-on is in progress and only if
            ' it has not been written yet.
            If mInSbaLogOn And (mStartedSbaLogOnErrorLog = False) Then
                SW.WriteLine("ERP's SbaLogOn() function --START--")
                mStartedSbaLogOnErrorLog = True
            End If
            SW.WriteLine(strMsg)
            SW.Close()
            FS.Close()
        Catch ex As Exception
            ' A failure to open or write the log is shown in the error dialog instead of being
            ' thrown, and not logged again.
            DisplayErrorMsgsString("Exception message: " & ex.Message, "Exception in ERPlite to SBA link (ERP.ClsSBA)")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The handler is attached before the timer is enabled, so the first Elapsed event, about 2
    ''' seconds after construction, already reaches TimerFired.
    ''' </summary>
    Sub New()
        AddHandler mAppTimer.Elapsed, AddressOf TimerFired
        mAppTimer.Enabled = True
    End Sub
End Class
