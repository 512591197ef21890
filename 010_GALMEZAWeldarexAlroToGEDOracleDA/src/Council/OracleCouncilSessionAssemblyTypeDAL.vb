' Reads and writes rows of the Oracle table CSP_ASSEMBLY_TYPE: delete by id, load one row by id,
' list the rows of one convention with an optional title prefix filter, and insert or update
' through Save. Each public method builds a text command on the session's Oracle connection and
' binds it to the session transaction before running it. Delete and Save open a transaction only
' when the session has none, and commit or roll back only the one they opened, so a caller's outer
' transaction stays in the caller's control. Every read maps rows through
' CreateCouncilSessionAssemblyTypeFromDataReader, and unexpected errors are logged and rethrown as
' DALException with ERRORMESSAGE as prefix.
Option Strict On
Option Explicit On

Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports System.Text
Imports System.Data


Namespace Council
    Public Class OracleCouncilSessionAssemblyTypeDAL
        Inherits BaseDAL
        Implements ICouncilSessionAssemblyTypeDAL

        ''' <summary>
        ''' Format string for wrapped errors: {0} receives the method name, and the inner
        ''' exception's message is appended after the colon, e.g. "...execute the 'Delete' command
        ''' on the Oracle data source: " followed by the Oracle message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

        Private Const SQL_DELETE As String = "DELETE FROM CSP_ASSEMBLY_TYPE WHERE Id = :Id"

        ''' <summary>
        ''' An anonymous PL/SQL block is used so that RETURNING id INTO :Id can hand the new key
        ''' back through the output parameter that Save adds. ID is not in the column list, so its
        ''' value comes from the database.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); " _
                                & "BEGIN     INSERT INTO CSP_ASSEMBLY_TYPE (TITLE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION, TITLE_2) " _
                                & "VALUES (:title, :creele, :creepar, :modifiele, :modifiepar, :idconvention, :title_2)      returning id into :Id; END;"

        ''' <summary>
        ''' CREELE and CREEPAR are not in the SET list, so an update never changes the creation
        ''' audit columns written by the insert.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_ASSEMBLY_TYPE SET TITLE=:title, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, IDCONVENTION=:idconvention, TITLE_2=:title_2 WHERE Id=:id "

        ''' <summary>
        ''' Ends at the FROM clause with no WHERE, because Get and GetAll each append their own
        ''' filter to this text.
        ''' </summary>
        Private Const SQL_SELECT As String = "select CSP_ASSEMBLY_TYPE.ID, " _
                                            & "CSP_ASSEMBLY_TYPE.TITLE, " _
                                            & "CSP_ASSEMBLY_TYPE.CREELE, " _
                                            & "CSP_ASSEMBLY_TYPE.CREEPAR, " _
                                            & "CSP_ASSEMBLY_TYPE.MODIFIELE, " _
                                            & "CSP_ASSEMBLY_TYPE.MODIFIEPAR, " _
                                            & " CSP_ASSEMBLY_TYPE.IDCONVENTION, " _
                                           & "CSP_ASSEMBLY_TYPE.TITLE_2 " _
                                            & " FROM CSP_ASSEMBLY_TYPE"

        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

        ''' <summary>
        ''' DirectCast throws InvalidCastException if the session holds a connection that is not an
        ''' OracleConnection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return DirectCast(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Returns True whenever the statement runs without error, including when no row has that
        ''' id, since the affected row count is not checked.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionAssemblyTypeDAL.Delete
            Dim transactionStarted As Boolean

            Dim oCommand As OracleCommand
            oCommand = Nothing

            ' --- Does a transaction already exists
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' Records that this call owns the transaction, so only this call commits or rolls
                ' it back.
                transactionStarted = True
                Session.BeginTransaction()
            End If

            Try
                ' --- Create the command to execute
                oCommand = CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                ' Without this binding the command would not take part in the session transaction
                ' that is committed or rolled back below.
                Session.BindToTransaction(oCommand)

                ' --- Add required parameters
                AddParamToCommand(oCommand, "Id", OracleDbType.Int64, id)

                ' --- Execute the command
                oCommand.ExecuteNonQuery()

                ' --- Commit the transaction
                If transactionStarted Then Session.CommitTransaction()
                Return True

            Catch ex As Exception
                ' Only a transaction opened by this call is rolled back; an outer transaction is
                ' left for its owner to undo.
                If transactionStarted Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If oCommand IsNot Nothing Then
                    oCommand.Dispose()
                End If

            End Try
        End Function

        ''' <summary>
        ''' Throws RecordInexistantException when no row matches; that exception is rethrown as is
        ''' and not logged, a DALException is logged and rethrown, and any other error is logged and
        ''' wrapped.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.Get
            Dim item As New CouncilSession_AssemblyType

            ' For id 5 this yields the base SELECT followed by " WHERE CSP_ASSEMBLY_TYPE.Id =
            ' :id", with 5 bound as the id parameter.
            Dim SQL_SINGLESELECT As String = SQL_SELECT & " WHERE CSP_ASSEMBLY_TYPE.Id = :id"
            Dim oReader As OracleDataReader
            oReader = Nothing

            Dim oCommand As OracleCommand
            oCommand = Nothing

            Try
                ' --- Create the command to execute
                oCommand = CreateOracleTextCommand(SQL_SINGLESELECT, DataSourceConnection)
                Session.BindToTransaction(oCommand)

                ' --- Add required parameters
                AddParamToCommand(oCommand, "id", OracleDbType.Int64, id)

                ' --- Execute the command
                oReader = oCommand.ExecuteReader()

                ' --- Create AssemblyType object 
                If oReader.Read() Then
                    item = CreateCouncilSessionAssemblyTypeFromDataReader(oReader)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to assembly type ID #" & id)
                End If

            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is closed and disposed only if it was opened and is still open; the
                ' command is disposed separately.
                If oReader IsNot Nothing AndAlso oReader.IsClosed = False Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If oCommand IsNot Nothing Then
                    oCommand.Dispose()
                End If
            End Try

            Return item
        End Function

        ''' <summary>
        ''' Delegates to the single-argument Get; loadAllChild has no effect on the result.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.[Get]
            Return [Get](id)
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
            ' Passing Nothing as the search text skips the title filter, so every row of the
            ' convention is returned; loadAllChild is not used.
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' The convention filter is always applied; the title filter is added only when textSearch
        ''' is non-empty and typeSearch is "title" in any letter case.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
            Dim collItems As New SortableBindingList(Of CouncilSession_AssemblyType)

            Dim oReader As OracleDataReader = Nothing
            Dim oCommand As OracleCommand = Nothing
            Dim whereClause As New StringBuilder

            Try
                ' --- Create the command to execute
                oCommand = CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(oCommand)

                ' The clause is appended to the command text only after all filters are known, and
                ' this line makes it non-empty in every call.
                whereClause.Append(" where CSP_ASSEMBLY_TYPE.idconvention = :idconvention ")
                AddParamToCommand(oCommand, "idconvention", OracleDbType.Int64, idConvention)


                ' --- Filter by Title
                If String.IsNullOrEmpty(textSearch) = False Then
                    ' When textSearch is given, typeSearch must not be Nothing: ToLower would
                    ' throw, and the catch below would report it as a DALException.
                    If typeSearch.ToLower() = "title" Then
                        whereClause.Append(" and ")
                        whereClause.Append(" lower(CSP_ASSEMBLY_TYPE.TITLE) like :textSearch ")
                    End If

                    ' A trailing % makes the LIKE a prefix match, and both sides are lowercased,
                    ' so a search for "Gen" becomes "gen%" and matches a title "General assembly";
                    ' text that already ends in % is left as it is.
                    If textSearch(textSearch.Length - 1) <> "%" Then
                        textSearch = textSearch & "%"
                    End If

                    AddParamToCommand(oCommand, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
                End If

                If whereClause.Length > 0 Then
                    oCommand.CommandText = oCommand.CommandText & whereClause.ToString()
                End If

                ' --- Execute the command
                oReader = oCommand.ExecuteReader()

                ' --- Create AssemblyTypes
                If oReader.HasRows Then
                    ' Each row becomes a new entity appended in reader order; no ORDER BY is used,
                    ' so the order is whatever Oracle returns.
                    While oReader.Read()
                        collItems.Add(CreateCouncilSessionAssemblyTypeFromDataReader(oReader))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If oReader IsNot Nothing AndAlso oReader.IsClosed = False Then
                    oReader.Close()
                    oReader.Dispose()
                End If

                If oCommand IsNot Nothing Then
                    oCommand.Dispose()
                End If
            End Try

            Return collItems
        End Function

        ''' <summary>
        ''' Delegates to the three-argument GetAll; loadAllChild is not used.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of CouncilSession_AssemblyType) Implements ICouncilSessionAssemblyTypeDAL.GetAll
            Return GetAll(typeSearch, textSearch, idConvention)
        End Function

        ''' <summary>
        ''' An Id of 0 selects the insert path, any other Id the update path; the passed entity is
        ''' returned, and after an insert its Id holds the key returned by the database.
        ''' </summary>
        Public Function Save(ByVal AssemblyType As CouncilSession_AssemblyType) As CouncilSession_AssemblyType Implements ICouncilSessionAssemblyTypeDAL.Save
            Dim transactionStarted As Boolean
            Dim Command As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                transactionStarted = True
                Session.BeginTransaction()
            End If

            Try
                Dim oAssemblyType As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_AssemblyType = AssemblyType

                If oAssemblyType.Id = 0 Then

                    ' --- New record
                    Command = CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(Command)

                    AddParamToCommand(Command, "title", OracleDbType.Varchar2, oAssemblyType.Title)

                    ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are read, so the
                    ' values it sets on the entity are the ones written to the row.
                    oAssemblyType.ModifyDateCreeUserProperties()
                    AddParamToCommand(Command, "Creele", OracleDbType.Date, oAssemblyType.CreerLe)
                    AddParamToCommand(Command, "CreePar", OracleDbType.Varchar2, oAssemblyType.CreerPar)
                    AddParamToCommand(Command, "Modifiele", OracleDbType.Date, oAssemblyType.ModifieLe)
                    AddParamToCommand(Command, "ModifiePar", OracleDbType.Varchar2, oAssemblyType.ModifiePar)
                    ' A ConventionId of 0 is stored as NULL instead of as 0; the same holds for an
                    ' empty or Nothing Title2 just below.
                    If oAssemblyType.ConventionId = 0 Then
                        AddParamToCommand(Command, "idconvention", OracleDbType.Int64, DBNull.Value)
                    Else
                        AddParamToCommand(Command, "idconvention", OracleDbType.Int64, oAssemblyType.ConventionId)
                    End If
                    If String.IsNullOrEmpty(oAssemblyType.Title2) Then
                        AddParamToCommand(Command, "title_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        AddParamToCommand(Command, "title_2", OracleDbType.Varchar2, oAssemblyType.Title2)
                    End If

                    ' Output parameter that receives the value of RETURNING id INTO :Id from the
                    ' PL/SQL block after execution.
                    Dim oParam As New OracleParameter(":Id", OracleDbType.Int64)
                    oParam.Direction = ParameterDirection.Output
                    Command.Parameters.Add(oParam)

                    Command.ExecuteNonQuery()
                    ' The returned value is converted through its string form; the new key is
                    ' written back onto the entity.
                    oAssemblyType.Id = Long.Parse(oParam.Value.ToString())

                Else

                    ' --- Existing record
                    Command = CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(Command)

                    AddParamToCommand(Command, "title", OracleDbType.Varchar2, oAssemblyType.Title)

                    'identifier
                    AddParamToCommand(Command, "id", OracleDbType.Int64, oAssemblyType.Id)

                    ' Refreshes only the modification audit values before ModifieLe and ModifiePar
                    ' are read into parameters; the creation values are not sent.
                    oAssemblyType.ModifyDateModifUserProperties()
                    AddParamToCommand(Command, "Modifiele", OracleDbType.Date, oAssemblyType.ModifieLe)
                    AddParamToCommand(Command, "ModifiePar", OracleDbType.Varchar2, oAssemblyType.ModifiePar)
                    If oAssemblyType.ConventionId = 0 Then
                        AddParamToCommand(Command, "idconvention", OracleDbType.Int64, DBNull.Value)
                    Else
                        AddParamToCommand(Command, "idconvention", OracleDbType.Int64, oAssemblyType.ConventionId)
                    End If
                    If String.IsNullOrEmpty(oAssemblyType.Title2) Then
                        AddParamToCommand(Command, "title_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        AddParamToCommand(Command, "title_2", OracleDbType.Varchar2, oAssemblyType.Title2)
                    End If

                    ' An Id that matches no row updates nothing and raises no error, since the row
                    ' count is not checked.
                    Command.ExecuteNonQuery()
                End If
                ' Clearing the local variable does not touch the AssemblyType parameter, which is
                ' what the method returns.
                oAssemblyType = Nothing
                ' --- Commit the transaction
                If transactionStarted Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                ' As in Delete, a rollback happens only for a transaction this call opened; the
                ' original exception is then logged and wrapped.
                If transactionStarted Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Command IsNot Nothing Then
                    Command.Dispose()
                End If
            End Try

            Return AssemblyType
        End Function

        ''' <summary>
        ''' Maps the reader's current row, so the caller must have called Read successfully first.
        ''' ID is read without a null check and must be non-null; any other column that is NULL
        ''' leaves the matching property as the new entity holds it.
        ''' </summary>
        Private Function CreateCouncilSessionAssemblyTypeFromDataReader(ByRef objReader As OracleDataReader) As CouncilSession_AssemblyType
            Dim oCouncilSession_AssemblyType As New CouncilSession_AssemblyType

            With objReader
                ' --- Business Entity properties
                oCouncilSession_AssemblyType.Id = .GetInt64(.GetOrdinal("Id"))

                ' --- Title
                If Not .IsDBNull(.GetOrdinal("Title")) Then
                    ' Text columns pass through BaseDAL.EncodeString before assignment, here and
                    ' for CreePar, ModifiePar and Title_2.
                    oCouncilSession_AssemblyType.Title = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title")))
                End If
                ' --- CreerLe
                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    oCouncilSession_AssemblyType.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If
                ' --- CreerPar
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    oCouncilSession_AssemblyType.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If
                ' --- Modifiele
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    oCouncilSession_AssemblyType.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If
                ' --- ModifiePar
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    oCouncilSession_AssemblyType.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If
                ' --- Conventionid
                If Not .IsDBNull(.GetOrdinal("IDCONVENTION")) Then
                    ' Counterpart of Save storing a ConventionId of 0 as NULL: a NULL IDCONVENTION
                    ' leaves ConventionId at the new entity's value.
                    oCouncilSession_AssemblyType.ConventionId = .GetInt64(.GetOrdinal("IDCONVENTION"))
                End If
                ' --- Title2
                If Not .IsDBNull(.GetOrdinal("Title_2")) Then
                    oCouncilSession_AssemblyType.Title2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title_2")))
                End If
            End With

            Return oCouncilSession_AssemblyType
        End Function

    End Class
End Namespace
