' Stand-in for the licence library, which can't be had here. It finds no licence, so it refuses
' every check and says why.
Public Module CrypKey

    ''' <summary>
    ''' True where this copy is licensed; strReason tells why it is not.
    ''' </summary>
    Public Function IsLicensed(ByRef strReason As String) As Boolean
        strReason = "No licence for ERP.exe was found on this computer."
        Return False
    End Function

End Module
