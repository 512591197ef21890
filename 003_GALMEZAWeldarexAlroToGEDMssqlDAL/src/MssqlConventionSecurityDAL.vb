' Reads and writes convention access rows in CONVENTIONSECURITY; each row ties a convention to
' either a user name or a group, with a grant value and an admin flag. Reads join CONVENTION to
' add the convention code and map each row through CreateConventionSecurityFromDataReader. Writes
' are single INSERT or DELETE statements. No method opens, commits or rolls back a transaction:
' each command is only bound to whatever transaction the session already holds. Failures are
' logged and rethrown as DALException wrapping the original.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlConventionSecurityDAL
    Inherits BaseDAL

    Implements Ged.DAL.IConventionSecurityDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The trailing space lets a WHERE clause be appended directly. Column order must match the
    ''' reader ordinals 0 to 5 in CreateConventionSecurityFromDataReader.
    ''' </summary>
    Private Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDCONVENTION, S.GRANT_, S.IDGROUP, C.CODE, S.GRANTADMIN FROM CONVENTIONSECURITY S INNER JOIN CONVENTION C ON C.OBJETID = S.IDCONVENTION "
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

#Region "Méthodes publiques"


    '**********************************************************************
    ' Procedure	:	GetAllConventionSecurity
    ' Description	:	retourne la liste des accès aux conventions auquel un utilisateur a droit
    '**********************************************************************
    Public Function GetAllConventionSecurity(ByVal userName As String, ByVal idGroup As Int64) As Commun.SortableBindingList(Of ConventionSecurity) Implements Ged.DAL.IConventionSecurityDAL.GetAllConventionSecurity
        Dim res As New Commun.SortableBindingList(Of ConventionSecurity)
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = CreateMssqlTextCommand(SQLFETCHSECURITY, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            ' idGroup 0 selects by user name; any other value selects by group alone and ignores
            ' userName. For example, (name, 0) appends "WHERE username=@userName", while
            ' (anything, 7) appends "WHERE idgroup=7".
            If idGroup = 0 Then
                objCommand.CommandText &= " WHERE username=@userName"
                ' A Nothing userName is sent as an empty string, which matches only rows with an
                ' empty name, never rows whose username is NULL.
                AddParamToCommand(objCommand, "userName", SqlDbType.VarChar, If(userName, String.Empty))
            Else
                ' The group ID goes into the SQL as text rather than as a parameter.
                objCommand.CommandText &= " WHERE idgroup=" & idGroup.ToString
            End If

            objReader = objCommand.ExecuteReader

            While objReader.Read
                res.Add(CreateConventionSecurityFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllConventionSecurity'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllConventionSecurity") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If

        End Try

        Return res
    End Function


    '**********************************************************************
    ' Procedure	:	SaveConventionSecurity
    ' Description	:	sauvegarde
    '**********************************************************************
    Public Function SaveConventionSecurity(ByVal newObject As ConventionSecurity) As Ged.ConventionSecurity Implements Ged.DAL.IConventionSecurityDAL.SaveConventionSecurity
        Dim objCommand As SqlCommand = Nothing
        Dim Commande As String = "INSERT INTO CONVENTIONSECURITY (USERNAME, IDCONVENTION, GRANT_, IDGROUP, GRANTADMIN) VALUES (@username, @idconvention, @grant_, @idgroup, @grantadmin)"

        Try
            With newObject
                objCommand = CreateMssqlTextCommand(Commande, DataSourceConnection)
                Session.BindToTransaction(objCommand)
                ' A null or empty user name is stored as NULL, which is how group rows are
                ' written; the reader leaves UserName unset for NULL.
                If String.IsNullOrEmpty(.UserName) Then AddParamToCommand(objCommand, "username", SqlDbType.VarChar, System.DBNull.Value) Else AddParamToCommand(objCommand, "username", SqlDbType.VarChar, .UserName)
                AddParamToCommand(objCommand, "idconvention", SqlDbType.BigInt, .Idconvention)
                AddParamToCommand(objCommand, "grant_", SqlDbType.VarChar, .Grant_)

                ' IdGroup 0 is stored as NULL, so a user row carries no group; reading it back
                ' skips the NULL and leaves IdGroup at its default.
                If .IdGroup = 0 Then AddParamToCommand(objCommand, "idgroup", SqlDbType.BigInt, System.DBNull.Value) Else AddParamToCommand(objCommand, "idgroup", SqlDbType.BigInt, .IdGroup)
                AddParamToCommand(objCommand, "grantadmin", SqlDbType.VarChar, .GrantAdmin)
                objCommand.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveConventionSecurity'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveConventionSecurity") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        ' Returns the same instance that was passed in.
        Return newObject
    End Function

    '**********************************************************************
    ' Procedure	:	DeleteAllConventionSecurity
    ' Description	:	supprime les accès aux conventions d'un utilisateur
    '**********************************************************************
    Public Sub DeleteAllConventionSecurity(ByVal userName As String) Implements Ged.DAL.IConventionSecurityDAL.DeleteAllConventionSecurity

        Dim objCommand As SqlCommand = Nothing
        ' Removes every row for the user. Group rows with a NULL username never match "=", and
        ' deleting zero rows is not an error.
        Dim Commande As String = "DELETE FROM CONVENTIONSECURITY WHERE username = @userName"

        Try
            objCommand = CreateMssqlTextCommand(Commande, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "userName", SqlDbType.VarChar, userName)
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllConventionSecurity'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllConventionSecurity") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    '**********************************************************************
    ' Procedure	:	DeleteAllConventionSecurity
    ' Description	:	supprime les accès aux conventions d'un groupe
    '**********************************************************************
    Public Sub DeleteAllConventionSecurity(ByVal idGroup As Int64) Implements Ged.DAL.IConventionSecurityDAL.DeleteAllConventionSecurity

        Dim objCommand As SqlCommand = Nothing
        Dim Commande As String = "DELETE FROM CONVENTIONSECURITY WHERE idGroup = @idGroup"

        Try
            objCommand = CreateMssqlTextCommand(Commande, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "idGroup", SqlDbType.BigInt, idGroup)
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllConventionSecurity'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllConventionSecurity") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    '**********************************************************************
    ' Procedure	:	GetConventionSecurityAdmin
    ' Description	:	retourne le nombre d'accès administrateur de l'utilisateur sur la convention
    '**********************************************************************
    Public Function GetConventionSecurityAdmin(ByVal idConvention As Int64, ByVal username As String) As Integer Implements Ged.DAL.IConventionSecurityDAL.GetConventionSecurityAdmin
        Dim nb As Integer
        Dim objCommand As SqlCommand = Nothing

        Try
            ' Counts only rows granted to this user name with GRANTADMIN 'O'. Rows granted through
            ' a group are not counted, so 0 means no direct admin right.
            objCommand = CreateMssqlTextCommand("SELECT COUNT(*) FROM CONVENTIONSECURITY WHERE IDCONVENTION=@idconvention AND USERNAME=@username AND GRANTADMIN='O'", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "idconvention", SqlDbType.BigInt, idConvention)
            AddParamToCommand(objCommand, "username", SqlDbType.VarChar, username)
            ' COUNT(*) comes back boxed as a SQL int; CLng then CInt turns it into the Integer
            ' result.
            nb = CInt(CLng(objCommand.ExecuteScalar))
        Catch ex As Exception
            ' The log entry and the exception text name 'GetConventionSecurity', not this method's
            ' name.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionSecurity'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetConventionSecurity") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return nb
    End Function

#End Region

#Region "Méthodes privées"

    '**********************************************************************
    ' Procedure	:	CreateConventionSecurityFromDataReader
    ' Description	:	créé un objet d'accès à une convention depuis un SqlDataReader
    '**********************************************************************
    Private Shared Function CreateConventionSecurityFromDataReader(ByRef objReader As SqlDataReader) As ConventionSecurity
        ' UserName, IdGroup and CodeConvention tolerate NULL and keep their defaults.
        ' IDCONVENTION, GRANT_ and GRANTADMIN are read without a null check, so a NULL there makes
        ' the read throw.
        Dim objDesignDirectory As New ConventionSecurity

        With objReader
            If Not .IsDBNull(0) Then objDesignDirectory.UserName = BaseDAL.EncodeString(.GetString(0))
            objDesignDirectory.Idconvention = .GetInt64(1)
            objDesignDirectory.Grant_ = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objDesignDirectory.IdGroup = .GetInt64(3)
            If Not .IsDBNull(4) Then objDesignDirectory.CodeConvention = BaseDAL.EncodeString(.GetString(4))
            objDesignDirectory.GrantAdmin = BaseDAL.EncodeString(.GetString(5))
        End With
        Return objDesignDirectory
    End Function

#End Region

End Class
