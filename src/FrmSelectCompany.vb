''' <summary>
''' Shows and edits the accounting server and database names kept in the front end's [My Company
''' Information] table. Load fills the two text boxes from the first row. OK writes both back and
''' closes only if the write succeeds, and Cancel closes without writing. Both handlers open their
''' own Jet connection from fepath through OpenFrontend, so fepath must be set before the form
''' loads.
''' </summary>
Public Class FrmSelectCompany

    Private mFePathName As String = ""

    ''' <summary>
    ''' The front end whose [My Company Information] keeps the accounting server and company
    ''' database names.
    ''' </summary>
    Public Property fepath() As String
        Get
            Return mFePathName
        End Get
        Set(ByVal Value As String)
            mFePathName = Value
        End Set
    End Property

    Private Function OpenFrontend() As System.Data.OleDb.OleDbConnection
        Dim conn As New System.Data.OleDb.OleDbConnection
        conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=""" & mFePathName & """"
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Shows the names that the front end keeps.
    ''' </summary>
    Private Sub FrmSelectCompany_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim conn As System.Data.OleDb.OleDbConnection = OpenFrontend()
            Dim cmd As New System.Data.OleDb.OleDbCommand("SELECT [SBA Server Name], [SBA Database Name] FROM [My Company Information]", conn)
            Dim rs As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            ' Only the first row is read; on an empty table both boxes keep whatever they held.
            If rs.Read() Then
                txtServerName.Text = rs("SBA Server Name").ToString
                txtDatabaseName.Text = rs("SBA Database Name").ToString
            End If
            rs.Close()
            conn.Close()
        Catch ex As Exception
            MsgBox("The company names could not be read from the front end: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes both names back to the front end and closes.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Dim conn As System.Data.OleDb.OleDbConnection = OpenFrontend()
            ' With no WHERE clause every row gets the same two names. OleDb binds ? markers by
            ' position, so the server name must be added before the database name; the parameter
            ' names are ignored.
            Dim cmd As New System.Data.OleDb.OleDbCommand("UPDATE [My Company Information] SET [SBA Server Name] = ?, [SBA Database Name] = ?", conn)
            cmd.Parameters.AddWithValue("@ServerName", txtServerName.Text)
            cmd.Parameters.AddWithValue("@DatabaseName", txtDatabaseName.Text)
            cmd.ExecuteNonQuery()
            conn.Close()
        Catch ex As Exception
            MsgBox("The company names could not be written to the front end: " & ex.Message)
            ' Leaves the form open with the entries, so the user can retry or cancel.
            Exit Sub
        End Try
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
