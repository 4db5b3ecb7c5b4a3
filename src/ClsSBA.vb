' Links the file named by fepath and a parent process to a Small Business Accounting instance, as
' one part of a partial class. Setting fepath derives a model value and an error log path, and
' feConnectionString builds a Jet OLE DB connection from that same path, which ClearTableData and
' SelectCompany depend on. Setting ParentProcessID captures the parent process, and TimerFired
' polls it so the program ends once the parent exits or EndNow is set. GetInstallPath finds the
' accounting API library through the registry and falls back to a fixed folder.
Imports Microsoft.BusinessSolutions.SmallBusinessAccounting

Partial Public Class ClsSBA

#Region " Members "

    Private mSbaInstance As ISmallBusinessInstance
    Private mParentProcess As Process
    Private mAccessVersion As Integer

    Private Const PROMPTALLERRORS As Boolean = False

#End Region

#Region " Properties "

#Region " Public Properties "

    Public Property EndNow() As Boolean
        Get
            Return mDoEndNow
        End Get
        Set(ByVal Value As Boolean)
            mDoEndNow = Value
        End Set
    End Property
    Public Property ParentProcessID() As Long
        Get
            Return mParentProcessID
        End Get
        Set(ByVal Value As Long)
            mParentProcessID = Value
            ' If the lookup fails, including an OverflowException from an ID too large for
            ' Integer, only a message is shown and mParentProcess keeps its previous value.
            Try
                ' Get reference to Parent Process (e.g., MS-Access):
                mParentProcess = System.Diagnostics.Process.GetProcessById(CType(mParentProcessID, Integer))
            Catch ex As Exception
                MsgBox("Failed to get Parent Process (e.g., MS-Access) for ProcessID = " & mParentProcessID)
            End Try
        End Set
    End Property
    Public Property fepath() As String
        Get
            Return mFePathName
        End Get
        Set(ByVal Value As String)
            mFePathName = Value
            ' mFePathName is stored even for a missing file, but the model and log path change
            ' only when the file exists, so they may still describe an earlier path.
            If System.IO.File.Exists(mFePathName) Then
                mERPliteModel = ModGeneralUtilities.GetFrontendERPliteModel(mFePathName)
                ' For example, C:\data\app.mdb gives C:\data\app.mdb.SBA_Errors.log.
                mErrorLogPathname = mFePathName & ".SBA_Errors.log"
            End If
        End Set
    End Property
    Public Property AccessVersion() As Integer
        Get
            Return mAccessVersion
        End Get
        Set(ByVal Value As Integer)
            mAccessVersion = Value
        End Set
    End Property
    Public ReadOnly Property feConnectionString() As String
        Get
            ' The path is quoted so that folders containing spaces still parse.
            Return "Provider=Microsoft.Jet.OLEDB.4.0;data source=""" & mFePathName & """"
        End Get
    End Property
    Public Property SbaServerName() As String
        Get
            Return mServerName
        End Get
        Set(ByVal Value As String)
            mServerName = Value
        End Set
    End Property
    Public Property SbaDatabaseName() As String
        Get
            Return mDatabaseName
        End Get
        Set(ByVal Value As String)
            mDatabaseName = Value
        End Set
    End Property

#End Region

#End Region

#Region " Methods "

    Private Sub TimerFired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' A negative ParentProcessID skips every check, including EndNow, so the timer never ends
        ' the program.
        If mParentProcessID > -1 Then
            ' End stops the process at once, without normal form closing.
            If mDoEndNow Then
                End
            Else
                Dim bHasExited As Boolean = False
                ' Without a captured process reference, the parent is never treated as exited.
                If Not (mParentProcess Is Nothing) Then
                    bHasExited = mParentProcess.HasExited
                End If
                ' The timer is disabled before the modal dialog opens, so later ticks cannot show
                ' further dialogs while this one waits.
                If bHasExited Then
                    ' Turn this timer OFF:
                    mAppTimer.Enabled = False
                    ' Close down the ERPlite Application:
                    mDoEndNow = True

                    Dim msg As New FrmErrorMessage
                    msg.Text = "Parent App Closed"
                    msg.rtbErrorMessage.Text = "The ERPlite component ""ERP.exe"" found that its Parent process ""MSACCESS.exe"" (" & mParentProcessID & ") ended, so it will now kill its self."
                    msg.rtbErrorMessage.ReadOnly = True
                    msg.ShowDialog()
                    msg = Nothing

                    End
                End If
            End If
        End If
    End Sub

    Private Function GetInstallPath() As String
        Dim sb As New System.Text.StringBuilder
        Dim tmpval As Object
        Dim key As Microsoft.Win32.RegistryKey
        ' SBA 2006:
        key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft Small Business")
        ' The newer registry key wins, and its InstallPath is used as-is, so it must already end
        ' with a backslash for the DLL name to join correctly.
        If Not key Is Nothing Then
            sb.Append(key.GetValue("InstallPath", "").ToString)
        Else
            ' SBA 1.0 version:
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Business Solutions eCRM")
            If Not key Is Nothing Then
                tmpval = key.GetValue("InstallPath")
                If Not tmpval Is Nothing Then
                    sb.Append(tmpval.ToString)
                    ' The older key holds a parent folder, so the product subfolder is appended.
                    sb.Append("Small Business Accounting\")
                End If
            End If
        End If
        ' Only one key stays open at a time, because the second is opened only when the first was
        ' Nothing.
        If Not key Is Nothing Then
            key.Close()
        End If
        ' if we didn't find a key, we just assume that they are in the default folder
        If sb.Length = 0 Then
            ' If neither key gave a value, this fixed default folder is used.
            sb.Append("C:\Program Files\Microsoft Small Business\Small Business Accounting\")
        End If
        ' The result is, for example, C:\Program Files\Microsoft Small Business\Small Business
        ' Accounting\SBAAPI.DLL.
        sb.Append("SBAAPI.DLL")
        Return sb.ToString
    End Function
    Private Sub ClearTableData(ByVal strTable As String)
        Dim strSql As String
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection

        conn.ConnectionString = feConnectionString
        Try
            conn.Open()
            ' A failed DELETE is caught here, so conn.Close still runs, while failures to open are
            ' caught by the outer handler.
            Try
                ' This removes every row of the table, and the brackets allow table names that
                ' contain spaces.
                strSql = "DELETE FROM [" & strTable & "]"
                cmd = New System.Data.OleDb.OleDbCommand(strSql, conn)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                DisplayErrorMsgs(ex, ModGeneralUtilities.eLOGIT.DoBoth)
            End Try
            conn.Close()
        Catch ex As Exception
            DisplayErrorMsgs(ex, ModGeneralUtilities.eLOGIT.DoBoth)
        End Try
    End Sub

    Public Sub SelectCompany()
        Dim company As New FrmSelectCompany

        ' The form receives the current fepath, so that path should be set before this call.
        company.fepath = fepath
        company.ShowDialog()

        company = Nothing
    End Sub

#End Region

End Class
