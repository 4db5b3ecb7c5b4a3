Module ModGeneralUtilities

    ' Local is every front end that is not Pro.
    Public Enum ERPliteModel
        Unknown
        Local
        Pro
    End Enum

    ' What an error handler does with an error: log it and show it.
    Public Enum eLOGIT
        DoBoth
    End Enum

    ''' <summary>
    ''' Pro where the front end at strPath holds the tables that only the Pro model has, Local where
    ''' it opens without them, Unknown where it can't be opened.
    ''' </summary>
    Public Function GetFrontendERPliteModel(ByVal strPath As String) As ERPliteModel
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As System.Data.OleDb.OleDbCommand

        GetFrontendERPliteModel = ERPliteModel.Unknown
        conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=""" & strPath & """"
        Try
            conn.Open()
        Catch ex As Exception
            Exit Function
        End Try
        GetFrontendERPliteModel = ERPliteModel.Pro
        For Each strTable As String In New String() {"UnitsOfMeasure", "UofMConversion", "DefaultValues", "Classes", "Employees"}
            cmd = New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & strTable & "] WHERE 1 = 0", conn)
            Try
                cmd.ExecuteReader().Close()
            Catch ex As Exception
                GetFrontendERPliteModel = ERPliteModel.Local
            End Try
        Next
        conn.Close()
    End Function

End Module
