' Reads and writes CSP_ASSEMBLY_TYPE rows as CouncilSession_AssemblyType objects on SQL Server,
' using the connection and transaction held by the inherited Session. Delete and Save start a
' transaction only when the session has none, and in that case they also commit it or roll it
' back; otherwise they run inside the caller's transaction and leave its outcome to the caller.
' Get and GetAll bind their commands to whatever transaction is open and build each object through
' CreateCouncilSessionAssemblyTypeFromDataReader. Unexpected errors are logged and rethrown as
' DALException, and the overloads taking loadAllChild ignore that flag.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient


Namespace Council

Public Class MssqlCouncilSessionAssemblyTypeDAL : Inherits BaseDAL : Implements ICouncilSessionAssemblyTypeDAL

#Region " Constantes "

    ''' <summary>
    ''' {0} receives the command name and the original exception message is appended after it, e.g.
    ''' "Delete" gives "...execute the 'Delete' command on the Mssql data source: " followed by
    ''' ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const SQL_DELETE As String = "DELETE FROM CSP_ASSEMBLY_TYPE WHERE Id = @Id"

    Private Const SQL_INSERT As String = "INSERT INTO CSP_ASSEMBLY_TYPE (TITLE, CREELE, " _
    & "CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION, TITLE_2) VALUES (@title, @creele, @creepar, @modifiele, @modifiepar, @idconvention, @title_2) SET  @Id = SCOPE_IDENTITY()"

    ''' <summary>
    ''' CREELE and CREEPAR are deliberately absent, so an update keeps the original creation audit
    ''' values.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_ASSEMBLY_TYPE SET TITLE=@title, " _
    & "MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, IDCONVENTION=@idconvention, TITLE_2=@title_2 WHERE Id=@id "

    ''' <summary>
    ''' Has no WHERE clause because GetAll appends its own filter; the column names must stay in
    ''' line with the names looked up in CreateCouncilSessionAssemblyTypeFromDataReader.
    ''' </summary>
    Private Const SQL_SELECT As String = "select CSP_ASSEMBLY_TYPE.ID, CSP_ASSEMBLY_TYPE.TITLE, " _
    & "CSP_ASSEMBLY_TYPE.CREELE, CSP_ASSEMBLY_TYPE.CREEPAR, CSP_ASSEMBLY_TYPE.MODIFIELE, " _
    & "CSP_ASSEMBLY_TYPE.MODIFIEPAR,  CSP_ASSEMBLY_TYPE.IDCONVENTION, CSP_ASSEMBLY_TYPE.TITLE_2 " _
    & " FROM CSP_ASSEMBLY_TYPE"



#End Region

    ' Add a logger

    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' The cast requires the session's connection to be a SqlConnection; any other connection type
    ''' raises InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns True whenever the statement runs without error, whether or not a row with that id
    ''' existed, because the affected-row count is not checked.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionAssemblyTypeDAL.Delete
        Dim MustCommitTransaction As Boolean
        Dim cmd As SqlCommand = Nothing

        ' MustCommitTransaction records that this call owns the transaction, so only the owner
        ' commits or rolls back below.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            MustCommitTransaction = True
            Session.BeginTransaction()
        End If

        Try

            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
            ' Enlists the command in the session's transaction, whether it was started just above
            ' or by the caller.
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)

            cmd.ExecuteNonQuery()

            If MustCommitTransaction Then
                Session.CommitTransaction()
            End If

            Return True

        Catch ex As Exception
            ' A transaction started by the caller is not rolled back here; the caller receives the
            ' DALException and decides.
            If MustCommitTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching row or throws RecordInexistantException when none exists; other
    ''' failures surface as DALException.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.Get
        Dim obj As New CouncilSession_AssemblyType
        Dim sql As String = "select CSP_ASSEMBLY_TYPE.ID, CSP_ASSEMBLY_TYPE.TITLE, " _
            & "CSP_ASSEMBLY_TYPE.CREELE, CSP_ASSEMBLY_TYPE.CREEPAR, CSP_ASSEMBLY_TYPE.MODIFIELE, " _
            & "CSP_ASSEMBLY_TYPE.MODIFIEPAR,  CSP_ASSEMBLY_TYPE.IDCONVENTION, CSP_ASSEMBLY_TYPE.TITLE_2 " _
            & " FROM CSP_ASSEMBLY_TYPE" _
            & " WHERE CSP_ASSEMBLY_TYPE.Id = @id"
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

            dr = cmd.ExecuteReader()

            If dr.Read() Then
                obj = CreateCouncilSessionAssemblyTypeFromDataReader(dr)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to assembly type ID #" & id)
            End If

        Catch ex As RecordInexistantException
            ' Rethrown without logging or wrapping, so callers can catch the missing-record case
            ' by its own type.
            Throw
        Catch ex As DALException
            ' Already a DALException, so it is logged and rethrown unchanged rather than wrapped a
            ' second time.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed; a reader that is already closed
            ' is left as is.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try

        Return obj

    End Function

    ''' <summary>
    ''' loadAllChild has no effect; this is the same as Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' No text filter; returns every row for the given convention.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Always filters on idConvention; textSearch narrows by title only when typeSearch is "title"
    ''' in any letter case. When textSearch is non-empty, typeSearch must not be Nothing, or ToLower
    ''' fails and the error comes back as a DALException.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll

        Dim objList As New SortableBindingList(Of CouncilSession_AssemblyType)
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim params As New StringBuilder

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' Rows whose IDCONVENTION is NULL, which Save writes for ConventionId 0, never satisfy
            ' this equality and so are not returned.
            params.Append(" where CSP_ASSEMBLY_TYPE.idconvention = @idconvention ")

            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)

            If Not String.IsNullOrEmpty(textSearch) Then

                If typeSearch.ToLower = "title" Then
                    params.Append(" and ")
                    ' lower() combined with the French_CI_AI collation makes the match insensitive
                    ' to case and accents, so "eleve" matches "Élève".
                    params.Append(" lower(CSP_ASSEMBLY_TYPE.TITLE) like @textSearch COLLATE French_CI_AI ")
                End If
                ' Turns the search into a prefix match: "Ass" becomes "Ass%", while "Ass%" is left
                ' unchanged; the parameter is added even when typeSearch is not "title", in which
                ' case the query does not use it.
                If textSearch(textSearch.Length - 1) <> "%" Then textSearch &= "%"

                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If

            ' params always holds the WHERE clause at this point, so the filter is always appended
            ' to SQL_SELECT.
            If params.Length > 0 Then cmd.CommandText &= params.ToString()

            dr = cmd.ExecuteReader()
            ' An empty result leaves objList empty rather than returning Nothing.
            If dr.HasRows Then
                While dr.Read()
                    objList.Add(CreateCouncilSessionAssemblyTypeFromDataReader(dr))
                End While
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try
        Return objList
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll

        Return GetAll(typeSearch, textSearch, idConvention)

    End Function

    ''' <summary>
    ''' Id 0 means a new record and leads to an insert; any other Id updates the existing row.
    ''' Returns the same argument it received, with Id filled in after an insert.
    ''' </summary>
    Public Function Save(ByVal AssemblyType As CouncilSession_AssemblyType) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.Save

        Dim MustCommitTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        ' Same ownership rule as Delete: commit and rollback happen only when this call began the
        ' transaction.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            MustCommitTransaction = True
            Session.BeginTransaction()
        End If
        Try
            ' Do an insert if its a new record
            Dim obj As CouncilSession_AssemblyType = AssemblyType
            If obj.Id = 0 Then
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "title", SqlDbType.VarChar, obj.Title)
                ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are copied into
                ' parameters, so any values it assigns are the ones stored.
                obj.ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, obj.CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, obj.CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, obj.ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, obj.ModifiePar)

                ' ConventionId 0 stands for no convention and is stored as NULL.
                If obj.ConventionId = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, obj.ConventionId)
                End If

                ' Both Nothing and an empty Title2 are stored as NULL, so an empty title reads
                ' back as unset.
                If String.IsNullOrEmpty(obj.Title2) Then
                    MssqlCommun.AddParamToCommand(cmd, "title_2", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "title_2", SqlDbType.VarChar, obj.Title2)
                End If


                ' Receives the SCOPE_IDENTITY value set at the end of SQL_INSERT; it is only
                ' populated after ExecuteNonQuery returns.
                Dim p As New SqlParameter("@Id", SqlDbType.BigInt)
                p.Direction = ParameterDirection.Output
                cmd.Parameters.Add(p)

                cmd.ExecuteNonQuery()

                obj.Id = CLng(p.Value)

            Else ' do an update
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "title", SqlDbType.VarChar, obj.Title)
                ' Only the modification audit fields are refreshed; the creation fields are
                ' neither sent nor changed.
                obj.ModifyDateModifUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, obj.ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, obj.ModifiePar)

                If obj.ConventionId = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, obj.ConventionId)
                End If

                If String.IsNullOrEmpty(obj.Title2) Then
                    MssqlCommun.AddParamToCommand(cmd, "title_2", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "title_2", SqlDbType.VarChar, obj.Title2)
                End If

                ' Parameters are matched by name, so binding id last does not affect which row the
                ' WHERE clause targets.
                MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, obj.Id)

                cmd.ExecuteNonQuery()

            End If

            ' Clearing obj only drops the local variable; the method still returns AssemblyType.
            obj = Nothing

            If MustCommitTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If MustCommitTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try
        Return AssemblyType
    End Function

    ''' <summary>
    ''' Reads the reader's current row by column name, so the caller must have already called Read
    ''' successfully. Id must be a non-null bigint; any other column holding NULL leaves the
    ''' matching property at its default. Text columns pass through BaseDAL.EncodeString before they
    ''' are assigned.
    ''' </summary>
    Private Function CreateCouncilSessionAssemblyTypeFromDataReader(ByRef objReader As SqlDataReader) As CouncilSession_AssemblyType
        Dim obj As New CouncilSession_AssemblyType

        With objReader
            obj.Id = .GetInt64(.GetOrdinal("Id"))

            If Not .IsDBNull(.GetOrdinal("Title")) Then obj.Title = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title")))
            If Not .IsDBNull(.GetOrdinal("Creele")) Then obj.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            If Not .IsDBNull(.GetOrdinal("CreePar")) Then obj.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then obj.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then obj.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            If Not .IsDBNull(.GetOrdinal("IDCONVENTION")) Then obj.ConventionId = .GetInt64(.GetOrdinal("IDCONVENTION"))
            If Not .IsDBNull(.GetOrdinal("Title_2")) Then obj.Title2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title_2")))

        End With

        Return obj
    End Function

End Class
End Namespace
