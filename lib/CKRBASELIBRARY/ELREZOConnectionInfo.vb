''' <summary>
''' The connection strings of the accounting program's databases, set by the calling program before
''' it opens a dialog.
''' </summary>
Public Class ELREZOConnectionInfo

    Public Shared Property ConnectionStringKei As String
    Public Shared Property ConnectionStringKyu As String
    Public Shared Property ConnectionStringKnr As String
    Public Shared Property ConnectionStringCom As String
    Public Shared Property ConnectionStringJuk As String

    ''' <summary>
    ''' The database name (Initial Catalog) of ConnectionStringKei, for three-part names in SQL.
    ''' </summary>
    Public Shared ReadOnly Property InitialDatabaseKei As String
        Get
            Return New SqlConnectionStringBuilder(ConnectionStringKei).InitialCatalog
        End Get
    End Property

    ''' <summary>
    ''' The database name (Initial Catalog) of ConnectionStringCom.
    ''' </summary>
    Public Shared ReadOnly Property InitialDatabaseCom As String
        Get
            Return New SqlConnectionStringBuilder(ConnectionStringCom).InitialCatalog
        End Get
    End Property

End Class

Public Class CKRConnectionInfo
    Inherits ELREZOConnectionInfo
End Class
