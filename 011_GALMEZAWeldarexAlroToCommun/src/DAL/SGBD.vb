' Database engines the data layer can target: Oracle or SQL Server.
Namespace DAL
    Public Enum SGBD
        Oracle = 1
        SQLServer = 2
    End Enum
End Namespace
