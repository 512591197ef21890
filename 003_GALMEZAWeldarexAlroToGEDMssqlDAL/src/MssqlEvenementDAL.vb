' Maps EVENEMENT rows to Evenement objects through SqlCommands created on the session's connection
' and bound to its current transaction. Lookups of a single record throw RecordInexistantException
' when nothing matches, and every other failure is logged and rethrown as DALException wrapping
' the original. Writes open and close their own transaction only when the session has none. Two
' private mappers turn reader rows into objects by column position. CreateEvenementFromDataReader
' follows the column order of SQLFETCHEVENEMENT, and CreateHistoriqueEvenementsFromDataReader
' follows SQLFETCHHistEven, so a change to either query's select list must be mirrored in its
' mapper.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text


''' -----------------------------------------------------------------------------
''' <summary>
''' implantation du DAL pour la classe Evenement
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class MssqlEvenementDAL
    Inherits BaseDAL
    Implements IEvenementDAL

    ' gestion des erreurs
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ' requetes SQL
    Private Const SQLFETCHEVENEMENT As String = "SELECT ID, TYPE, USAGER, SURVENULE, IDENTITE, TYPEENTITE, TITREENTITE, (SELECT TOP 1 IDhistory FROM HISTORY WHERE EVENEMENT.ID = HISTORY.IDEVENEMENT) as hasHistory FROM EVENEMENT"

    ''' <summary>
    '''  SQL pour récupérer une liste de documents / contenants et les evenement associés
    ''' </summary>
    ''' <remarks>ramener les evenement pour la convention  
    ''' 9308:Hide/show basé sur .historique array plutôt que sur le etat du documents SSI case Created ET evenement.type=1 alors remonter
    ''' </remarks>
    Private Const SQLFETCHHistEven As String = " SELECT CONVENTION.OBJETID, CONVENTION.CODE, EVENEMENT.ID, EVENEMENT.IDENTITE, CODECLASSIFICATION.CODE, EVENEMENT.TITREENTITE, " & _
       "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
       "       CALENDRIER.ETAT, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, CALENDRIER.NUMEROSEQUENCE, EVENEMENT.TYPE, EVENEMENT.USAGER, EVENEMENT.SURVENULE, OBJET.TYPE, " & _
       "       FICHIER.DATEDUDOCUMENT, SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT, SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, " & _
       "       DOSSIER.DATEOUVERTURE, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, SYGID_CONTENANT.NOCONTENANT, " & _
       "       EMAIL.DATEDUDOCUMENT, WOFL_TASK.TRANSMITTEDDATE, (SELECT TOP 1 IDhistory FROM HISTORY WHERE EVENEMENT.ID = HISTORY.IDEVENEMENT) as hasHistory FROM" & vbTab & _
       "EVENEMENT " & _
       "       LEFT OUTER JOIN OBJET ON EVENEMENT.IDENTITE = OBJET.ID " & _
       vbTab & vbTab & "INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
       "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
       "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
       "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " & _
       "       LEFT OUTER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID " & _
       "       LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & _
       "       LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & _
       "       LEFT OUTER JOIN DOSSIER ON OBJET.ID = DOSSIER.OBJETID " & _
       "       LEFT OUTER JOIN SYGID_CONTENUSOMMAIRE ON OBJET.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE " & _
       "       LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENUSOMMAIRE.IDCONTENANT = SYGID_CONTENANT.IDCONTENANT " & _
       "       LEFT OUTER JOIN EMAIL ON OBJET.ID = EMAIL.OBJETID " & _
       "       LEFT OUTER JOIN WOFL_TASK ON OBJET.ID = WOFL_TASK.IDTASK WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND EVENEMENT.TYPEENTITE = 1 "


    ' Objet _pour la journalisation
    Private Shared m_logger As Logger = LoggingManager.GetLogger


    ''' <summary>
    ''' Removes the EVENEMENT row with the given id. The count from ExecuteNonQuery is not checked,
    ''' so an id with no row affects nothing and raises no error.
    ''' </summary>
    Public Sub DeleteEvenement(ByVal evenementID As Long) Implements IEvenementDAL.DeleteEvenement
        Dim cmdDeleteEvenement As SqlCommand = Nothing
        Dim beginTransaction As Boolean

        ' A transaction is opened here only when the session is in the NoTransaction state.
        ' In any other state the command joins the session's current transaction, and the
        ' caller commits or rolls back. The flag ensures that only a transaction opened here
        ' is committed or rolled back here.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            beginTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The command is created inside the Try so that a failure while building it still
            ' rolls back a transaction opened above.
            cmdDeleteEvenement = MssqlCommun.CreateMssqlTextCommand("DELETE EVENEMENT WHERE id = @ID", DataSourceConnection)

            ' Binding must happen before execution: SqlClient refuses to run a command whose
            ' Transaction is unset on a connection that has a pending local transaction.
            Session.BindToTransaction(cmdDeleteEvenement)

            MssqlCommun.AddParamToCommand(cmdDeleteEvenement, "ID", SqlDbType.BigInt, evenementID)

            cmdDeleteEvenement.ExecuteNonQuery()

            ' When the caller owns the transaction, nothing is committed here and the delete
            ' becomes final only when the caller commits.
            If beginTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            ' Rolls back before logging and wrapping, so the session leaves this method with no
            ' open transaction of its own.
            If beginTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEvenement") & ex.Message, ex)

        Finally
            ' The command is Nothing only if CreateMssqlTextCommand itself threw, so this check
            ' keeps Dispose from failing inside Finally.
            If Not cmdDeleteEvenement Is Nothing Then
                cmdDeleteEvenement.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Fetches one event by primary key with the SQLFETCHEVENEMENT columns. Command creation and
    ''' parameter binding sit outside the Try, so a failure there propagates as raised, without
    ''' logging or DALException wrapping.
    ''' </summary>
    Public Function GetEvenement(ByVal evenementID As Long) As Evenement Implements IEvenementDAL.GetEvenement
        Dim oEvenement As Evenement
        Dim cmdGetEvenement As SqlCommand = Nothing
        Dim readerEvenement As SqlDataReader = Nothing
        cmdGetEvenement = MssqlCommun.CreateMssqlTextCommand(SQLFETCHEVENEMENT & " WHERE ID = @ID", DataSourceConnection)

        Session.BindToTransaction(cmdGetEvenement)

        MssqlCommun.AddParamToCommand(cmdGetEvenement, "ID", SqlDbType.BigInt, evenementID)

        Try
            ' charge les enregistrements dans le DataReader
            readerEvenement = cmdGetEvenement.ExecuteReader(CommandBehavior.SingleRow)

            If readerEvenement.Read Then
                oEvenement = CreateEvenementFromDataReader(readerEvenement)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with Evenement ID #" & evenementID)
            End If

        Catch ex As RecordInexistantException
            ' This clause must stay ahead of the generic Catch. VB uses the first matching clause,
            ' so the not-found case reaches callers as RecordInexistantException instead of a
            ' DALException.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenement") & ex.Message, ex)
        Finally
            ' cutting the knot between SqlDataReader and SqlConnection
            If Not readerEvenement Is Nothing AndAlso Not readerEvenement.IsClosed Then
                ' The reader is closed before the command is disposed, which frees the shared
                ' session connection for the next command.
                readerEvenement.Close()
                readerEvenement.Dispose()
            End If

            If Not cmdGetEvenement Is Nothing Then
                cmdGetEvenement.Dispose()
            End If
        End Try

        ' Reached only after a row was read, because the no-row path and all error paths throw.
        Return oEvenement
    End Function

    ''' <summary>
    ''' Looks up the event of type 23 attached to the given entity id. With no ORDER BY, if several
    ''' rows match, the one returned is whichever the server yields first.
    ''' </summary>
    Public Function GetEvenementApprobation(ByVal objectID As Long) As Evenement Implements IEvenementDAL.GetEvenementApprobation
        Dim oEvenement As Evenement
        Dim cmdGetEvenement As SqlCommand = Nothing
        Dim readerEvenement As SqlDataReader = Nothing
        ' The type is written into the SQL text as a literal, while the entity id goes through a
        ' BigInt parameter.
        cmdGetEvenement = MssqlCommun.CreateMssqlTextCommand(SQLFETCHEVENEMENT & " WHERE IDENTITE = @objectID AND TYPE = 23", DataSourceConnection)

        Session.BindToTransaction(cmdGetEvenement)

        MssqlCommun.AddParamToCommand(cmdGetEvenement, "objectID", SqlDbType.BigInt, objectID)

        Try
            ' charge les enregistrements dans le DataReader
            readerEvenement = cmdGetEvenement.ExecuteReader(CommandBehavior.SingleRow)

            If readerEvenement.Read Then
                oEvenement = CreateEvenementFromDataReader(readerEvenement)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with object ID #" & objectID)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenementApprobation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenementApprobation") & ex.Message, ex)

        Finally
            ' cutting the knot between SqlDataReader and SqlConnection
            If Not readerEvenement Is Nothing AndAlso Not readerEvenement.IsClosed Then
                readerEvenement.Close()
                readerEvenement.Dispose()
            End If

            If Not cmdGetEvenement Is Nothing Then
                cmdGetEvenement.Dispose()
            End If

        End Try

        Return oEvenement
    End Function

    ''' <summary>
    ''' Same as GetEvenementApprobation but accepts type 22 or 23. The list is sorted by SURVENULE
    ''' descending, so the single row read is the most recent of either type. Ties on SURVENULE come
    ''' back in an unspecified order.
    ''' </summary>
    Public Function GetEvenementApprobationDesapprovation(ByVal objectID As Long) As Evenement Implements IEvenementDAL.GetEvenementApprobationDesapprovation
        Dim oEvenement As Evenement
        Dim cmdGetEvenement As SqlCommand = Nothing
        Dim readerEvenement As SqlDataReader = Nothing
        cmdGetEvenement = MssqlCommun.CreateMssqlTextCommand(SQLFETCHEVENEMENT & " WHERE IDENTITE = @objectID AND TYPE IN (22, 23) ORDER BY SURVENULE DESC", DataSourceConnection)

        Session.BindToTransaction(cmdGetEvenement)

        MssqlCommun.AddParamToCommand(cmdGetEvenement, "objectID", SqlDbType.BigInt, objectID)

        Try
            ' charge les enregistrements dans le DataReader
            readerEvenement = cmdGetEvenement.ExecuteReader(CommandBehavior.SingleRow)

            ' Only the first row of the sorted result is read, because SingleRow stops the reader
            ' after one row.
            If readerEvenement.Read Then
                oEvenement = CreateEvenementFromDataReader(readerEvenement)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with object ID #" & objectID)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenementApprobation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenementApprobation") & ex.Message, ex)

        Finally
            ' cutting the knot between SqlDataReader and SqlConnection
            If Not readerEvenement Is Nothing AndAlso Not readerEvenement.IsClosed Then
                readerEvenement.Close()
                readerEvenement.Dispose()
            End If

            If Not cmdGetEvenement Is Nothing Then
                cmdGetEvenement.Dispose()
            End If

        End Try

        Return oEvenement
    End Function

    Public Function GetListeEvenementConvention(ByVal conventionID As Long) As EvenementList Implements IEvenementDAL.GetListeEvenementConvention
        Throw New NotImplementedException

    End Function

    Public Function GetListeEvenement(ByVal IDEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal typeEventSelect As Integer, ByVal groupTask As Long) As EvenementList Implements IEvenementDAL.GetListeEvenement
        Dim EvenementList As New EvenementList
        Dim cmdGetEvenements As New SqlCommand
        Dim readerEvenement As SqlDataReader = Nothing
        cmdGetEvenements = MssqlCommun.CreateMssqlTextCommand(SQLFETCHEVENEMENT & " WHERE TYPEENTITE = @typeEntite", DataSourceConnection)

        Session.BindToTransaction(cmdGetEvenements)

        ' The GEDEntiteTypes value is sent as its underlying integer.
        MssqlCommun.AddParamToCommand(cmdGetEvenements, "typeEntite", SqlDbType.Int, typeEntite)
        ' Appended after the base WHERE, so the clause has to begin with AND.
        If typeEventSelect <> 0 Then
            cmdGetEvenements.CommandText += " AND TYPE= @typeEvenSelect"
            MssqlCommun.AddParamToCommand(cmdGetEvenements, "typeEvenSelect", SqlDbType.Int, typeEventSelect)
        End If

        ' Zero is not negative, so groupTask 0 takes the group branch and looks for tasks whose
        ' GROUPTASK is 0.
        If groupTask < 0 Then
            cmdGetEvenements.CommandText += " AND IDENTITE = @idEntite"
            MssqlCommun.AddParamToCommand(cmdGetEvenements, "idEntite", SqlDbType.BigInt, IDEntite)
        Else
            cmdGetEvenements.CommandText += " AND IDENTITE IN (SELECT IDTASK FROM WOFL_TASK WHERE GROUPTASK = @groupTask)"
            MssqlCommun.AddParamToCommand(cmdGetEvenements, "groupTask", SqlDbType.BigInt, groupTask)
        End If

        Try
            ' With no SingleRow and no ORDER BY, every matching row is read, in whatever order the
            ' server returns.
            readerEvenement = cmdGetEvenements.ExecuteReader()

            While readerEvenement.Read
                EvenementList.Add(CreateEvenementFromDataReader(readerEvenement))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeEvenement") & ex.Message, ex)

        Finally
            ' cutting the knot between SqlDataReader and SqlConnection
            If Not readerEvenement Is Nothing AndAlso Not readerEvenement.IsClosed Then
                readerEvenement.Close()
                readerEvenement.Dispose()
            End If

            If Not cmdGetEvenements Is Nothing Then
                cmdGetEvenements.Dispose()
            End If

        End Try

        Return EvenementList
    End Function

    ''' <summary>
    ''' Returns events of one event type and one entity type that occurred strictly after date_. An
    ''' event whose SURVENULE equals date_ exactly is excluded by the &gt; comparison.
    ''' </summary>
    Public Function GetListEventAfterDate(ByVal date_ As DateTime, ByVal typeEvent As TypeEvenement, ByVal typeEntite As GEDEntiteTypes) As EvenementList Implements IEvenementDAL.GetListEventAfterDate
        Dim EvenementList As New EvenementList
        Dim cmdGetEvenements As New SqlCommand
        Dim readerEvenement As SqlDataReader = Nothing
        cmdGetEvenements = MssqlCommun.CreateMssqlTextCommand(SQLFETCHEVENEMENT & " WHERE TYPEENTITE=@typeEntite AND TYPE=@typeEvent and SURVENULE > @survenule", DataSourceConnection)

        Session.BindToTransaction(cmdGetEvenements)

        MssqlCommun.AddParamToCommand(cmdGetEvenements, "typeEntite", SqlDbType.Int, typeEntite)
        MssqlCommun.AddParamToCommand(cmdGetEvenements, "typeEvent", SqlDbType.Int, typeEvent)
        ' Sent as SqlDbType.DateTime, so the value must lie within SQL Server's datetime range,
        ' which starts in 1753.
        MssqlCommun.AddParamToCommand(cmdGetEvenements, "survenule", SqlDbType.DateTime, date_)

        Try
            readerEvenement = cmdGetEvenements.ExecuteReader()

            While readerEvenement.Read
                EvenementList.Add(CreateEvenementFromDataReader(readerEvenement))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListEventAfterDate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListEventAfterDate") & ex.Message, ex)

        Finally
            If Not readerEvenement Is Nothing AndAlso Not readerEvenement.IsClosed Then
                readerEvenement.Close()
                readerEvenement.Dispose()
            End If

            If Not cmdGetEvenements Is Nothing Then
                cmdGetEvenements.Dispose()
            End If

        End Try

        Return EvenementList
    End Function


    Public Function GetListeEvenementUsager(ByVal usager As String) As EvenementList Implements IEvenementDAL.GetListeEvenementUsager
        Throw New NotImplementedException

    End Function

    ''' <summary>
    ''' Follows the same transaction ownership rule as DeleteEvenement. The new identity value is
    ''' written into newEvenement.IdEvenement, and that same instance is returned to the caller.
    ''' </summary>
    Public Function InsertEvenement(ByVal newEvenement As Evenement) As Evenement Implements IEvenementDAL.InsertEvenement
        Dim beginTransaction As Boolean
        Dim cmdInsertEvenement As SqlCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            beginTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' SCOPE_IDENTITY gives the identity created in the current scope, so an identity
            ' created by a trigger on the table cannot end up in @Id.
            cmdInsertEvenement = MssqlCommun.CreateMssqlTextCommand( _
                "INSERT INTO Evenement (TYPE, USAGER, SURVENULE, IDENTITE, " & _
                "TYPEENTITE, TITREENTITE) VALUES (@TYPE, @USAGER, @SURVENULE, @IDENTITE, " & _
                "@TYPEENTITE, @TITREENTITE) SET @Id = SCOPE_IDENTITY()", DataSourceConnection)

            Session.BindToTransaction(cmdInsertEvenement)

            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "TYPE", SqlDbType.Int, newEvenement.TypeEvenement)
            ' USAGER and TITREENTITE are sent exactly as given. Their EncodeString conversion is
            ' applied only when rows are read back.
            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "USAGER", SqlDbType.VarChar, newEvenement.Usager)
            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "SURVENULE", SqlDbType.DateTime, newEvenement.SurvenuLe)
            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "IDENTITE", SqlDbType.BigInt, newEvenement.IdEntite)
            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "TYPEENTITE", SqlDbType.Int, newEvenement.TypeEntite)
            MssqlCommun.AddParamToCommand(cmdInsertEvenement, "TITREENTITE", SqlDbType.VarChar, newEvenement.TitreEntite)

            ' The output parameter is added by hand with its "@" prefix, because it must be marked
            ' Output for its value to be readable after execution.
            Dim paramReturn As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
            paramReturn.Direction = ParameterDirection.Output
            cmdInsertEvenement.Parameters.Add(paramReturn)

            cmdInsertEvenement.ExecuteNonQuery()

            ' The output value is filled only once ExecuteNonQuery has finished, so this read must
            ' come after it.
            newEvenement.IdEvenement = CType(paramReturn.Value, Long)

            ' Committing after the id is read means a failed conversion above still rolls back the
            ' insert.
            If beginTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertEvenement'", ex)

            If beginTransaction Then Session.RollbackTransaction()

            Throw New DALException(String.Format(ERRORMESSAGE, "InsertEvenement") & ex.Message, ex)

        Finally
            If Not cmdInsertEvenement Is Nothing Then cmdInsertEvenement.Dispose()

        End Try

        Return newEvenement
    End Function


    ''' <summary>
    ''' Reads columns by position in SQLFETCHEVENEMENT order: ID, TYPE, USAGER, SURVENULE, IDENTITE,
    ''' TYPEENTITE, TITREENTITE, hasHistory. ID is read without a null check, since it is the key. A
    ''' NULL in any other column leaves that property at its default.
    ''' </summary>
    Private Function CreateEvenementFromDataReader(ByRef objReader As SqlDataReader) As Evenement
        Dim oEvenement As New Evenement

        With objReader
            oEvenement.IdEvenement = .GetInt64(0)

            ' GetDecimal does no type conversion, so TYPE and TYPEENTITE must come back as decimal
            ' or numeric. An integer column would throw InvalidCastException here.
            If Not .IsDBNull(1) Then oEvenement.TypeEvenement = Convert.ToInt32(.GetDecimal(1))
            If Not .IsDBNull(2) Then oEvenement.Usager = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then oEvenement.SurvenuLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then oEvenement.IdEntite = .GetInt64(4)
            If Not .IsDBNull(5) Then oEvenement.TypeEntite = Convert.ToInt32(.GetDecimal(5))
            If Not .IsDBNull(6) Then oEvenement.TitreEntite = EncodeString(.GetString(6))
            ' hasHistory holds some IDhistory for this event, or NULL when there is none. Only its
            ' presence matters, so NumberHistoryItem becomes 1 as a flag and is not a count.
            If Not .IsDBNull(7) Then oEvenement.NumberHistoryItem = 1

        End With

        Return oEvenement
    End Function


    ''' <summary>
    ''' Every command in this class is created on this connection, so they all share the session's
    ''' connection and the transaction it binds.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return Session.Connection
        End Get
    End Property

    ''' <summary>
    ''' Starts from SQLFETCHHistEven, whose text already ends in a WHERE on convention and entity
    ''' type, so each optional filter is appended with AND. Empty TypesObjet, TypesEven or idList
    ''' lists and an empty Usagers string add no filter. The lists are dereferenced for Count, so
    ''' they must not be Nothing. ORDER BY is appended last, after every filter.
    ''' </summary>
    Public Function GetHistoriqueEvenements(ByVal idConvention As Long, ByVal TypesObjet As List(Of Integer), ByVal TypesEven As List(Of Integer), ByVal Usagers As String, ByVal dateModifDe As DateTime, ByVal dateModifA As DateTime, ByVal maxResults As Long, ByVal idList As List(Of Long)) As SortableBindingList(Of Evenement) Implements IEvenementDAL.GetHistoriqueEvenements
        Dim evenements As New SortableBindingList(Of Evenement)
        Dim cmdGetEvenements As New SqlCommand
        Dim readerEvenements As SqlDataReader = Nothing
        cmdGetEvenements = MssqlCommun.CreateMssqlTextCommand(SQLFETCHHistEven, DataSourceConnection)
        Session.BindToTransaction(cmdGetEvenements)
        ' Fills the @IdConvention placeholder already present in SQLFETCHHistEven.
        MssqlCommun.AddParamToCommand(cmdGetEvenements, "IdConvention", SqlDbType.Int, idConvention)

        ' The object types are written into the SQL as literal integers. For example, {3, 5}
        ' appends " AND OBJET.TYPE IN (3,5)".
        If TypesObjet.Count > 0 Then
            Dim types As StringBuilder = New StringBuilder
            types.Append(" AND OBJET.TYPE IN (")
            For Each lItem As Long In TypesObjet
                types.Append(lItem.ToString & ",")
            Next
            ' Drops the trailing comma. The Count > 0 check guarantees at least one comma is there
            ' to remove.
            types.Remove(types.Length - 1, 1)
            types.Append(")")
            cmdGetEvenements.CommandText += types.ToString
        End If

        ' Builds the event-type filter the same way, as literal integers joined by commas inside
        ' IN.
        If TypesEven.Count > 0 Then
            Dim typesE As StringBuilder = New StringBuilder
            typesE.Append(" AND EVENEMENT.TYPE IN (")
            For Each lItem As Long In TypesEven
                typesE.Append(lItem.ToString & ",")
            Next
            typesE.Remove(typesE.Length - 1, 1)
            typesE.Append(")")
            cmdGetEvenements.CommandText += typesE.ToString
        End If


        ' Each comma-separated name becomes its own parameter. For example, "u1,u2" gives " AND
        ' EVENEMENT.USAGER IN (@usager0,@usager1)". The pieces are not trimmed, so a space after a
        ' comma becomes part of the compared name.
        If Not String.IsNullOrEmpty(Usagers) Then
            Dim usagersList() As String = Usagers.Split(",")
            If usagersList.Count > 0 Then

                Dim usagersE As StringBuilder = New StringBuilder
                Dim usagerIndex As Integer = 0
                usagersE.Append(" AND EVENEMENT.USAGER IN (")
                For Each lItem As String In usagersList
                    usagersE.Append("@usager" & usagerIndex.ToString & ",")
                    MssqlCommun.AddParamToCommand(cmdGetEvenements, "usager" & usagerIndex.ToString, SqlDbType.VarChar, lItem)
                    usagerIndex += 1
                Next
                usagersE.Remove(usagersE.Length - 1, 1)
                usagersE.Append(")")
                cmdGetEvenements.CommandText += usagersE.ToString
            End If
        End If

        ' DateTime.MinValue means the bound is unset, and the range applies when either bound is
        ' set. A missing lower bound becomes 1753-01-01, the lowest value SQL Server's datetime
        ' accepts, because MinValue itself is out of range. A missing upper bound becomes a
        ' far-future day.
        If Not dateModifDe = DateTime.MinValue OrElse Not dateModifA = DateTime.MinValue Then
            If dateModifDe = DateTime.MinValue Then
                dateModifDe = New System.DateTime(1753, 1, 1)
            End If
            If dateModifA = DateTime.MinValue Then
                dateModifA = New System.DateTime(3000, 12, 31)
            End If
            cmdGetEvenements.CommandText += " and EVENEMENT.SURVENULE between @dateModifDe and @dateModifA"
            MssqlCommun.AddParamToCommand(cmdGetEvenements, "dateModifDe", SqlDbType.DateTime, dateModifDe)
            ' BETWEEN includes both ends, and the upper bound is moved to one second before the
            ' next day. A dateModifA at midnight of day D therefore covers D up to 23:59:59. Any
            ' other time of day moves the bound to one second before that same time on the
            ' following day.
            Dim dateTo As DateTime = dateModifA.AddDays(1)
            dateTo = dateTo.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(cmdGetEvenements, "dateModifA", SqlDbType.DateTime, dateTo)
        End If


        ' The ids are written as literals and OR-ed inside one parenthesised group. The empty
        ' builder marks the first item, which opens the group. For example, {7, 9} appends " AND
        ' (OBJET.ID=7 OR OBJET.ID=9)".
        If idList.Count > 0 Then
            Dim str As StringBuilder = New StringBuilder

            For Each item As String In idList
                If str.Length > 0 Then
                    str.Append(" OR ")
                Else
                    str.Append(" AND (")
                End If
                str.Append("OBJET.ID" & "=" & item.ToString)
            Next
            str.Append(")")
            cmdGetEvenements.CommandText += str.ToString
        End If

        ' Adds the row limit by text replacement, so the opening of SQLFETCHHistEven must keep the
        ' exact substring "SELECT CONVENTION.OBJETID" or the limit silently stops applying. A
        ' value of zero or less means no limit. TOP is applied after the ORDER BY below, so the
        ' first N rows are taken by entity and then by occurrence time.
        If maxResults > 0 Then
            Dim replaceString As String = "SELECT TOP " & maxResults.ToString & " CONVENTION.OBJETID "
            cmdGetEvenements.CommandText = cmdGetEvenements.CommandText.Replace("SELECT CONVENTION.OBJETID", replaceString)
        End If

        'Order as per grad on objects
        cmdGetEvenements.CommandText += " ORDER BY EVENEMENT.IDENTITE, EVENEMENT.SURVENULE "

        Try
            ' Each row is mapped with the current session, which the mapper stores on the
            ' resulting Evenement.
            readerEvenements = cmdGetEvenements.ExecuteReader()
            While readerEvenements.Read
                evenements.Add(CreateHistoriqueEvenementsFromDataReader(Session, readerEvenements))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoriqueEvenements'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoriqueEvenements") & ex.Message, ex)
        Finally
            ' cutting the knot between SqlDataReader and SqlConnection
            If Not readerEvenements Is Nothing AndAlso Not readerEvenements.IsClosed Then
                readerEvenements.Close()
                readerEvenements.Dispose()
            End If
            If Not cmdGetEvenements Is Nothing Then
                cmdGetEvenements.Dispose()
            End If
        End Try
        Return evenements
    End Function

    ''' <summary>
    ''' Reads columns by position in SQLFETCHHistEven order. Because of the outer joins, nearly
    ''' every column can be NULL and is guarded. Column 0, the convention's OBJETID, goes into the
    ''' local IdEntite and is used only when formatting the classification code. The event's own
    ''' IdEntite comes from column 3.
    ''' </summary>
    Private Function CreateHistoriqueEvenementsFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef objReader As SqlDataReader) As Evenement

        Dim oEvenement As New Evenement
        Dim IdEntite As Long = 0
        Dim IdSubdUniformeConv As Long = 0
        Dim IdSubdNominativeConv As Long = 0
        Dim IdSubdSpecifiqueConv As Long = 0
        Dim NumSeq As String = String.Empty

        With objReader
            oEvenement.OSession = oSession
            If Not .IsDBNull(0) Then IdEntite = .GetInt64(0)
            If Not .IsDBNull(1) Then oEvenement.Convention = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then oEvenement.IdEvenement = .GetInt64(2)
            If Not .IsDBNull(3) Then oEvenement.IdEntite = .GetInt64(3)
            If Not .IsDBNull(4) Then oEvenement.CodeClassification = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then oEvenement.TitreEntite = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then oEvenement.CodeUA = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then oEvenement.DescriptionUA = EncodeString(.GetString(7))
            ' The numeric ETAT is cast to InitialEtatsCalendrier and stored as the member's name.
            ' A value with no defined member comes out as its number in text.
            If Not .IsDBNull(8) Then oEvenement.Etat = CType(Convert.ToInt32(.GetDecimal(8)), InitialEtatsCalendrier).ToString
            If Not .IsDBNull(9) Then IdSubdUniformeConv = .GetInt64(9)
            If Not .IsDBNull(10) Then IdSubdNominativeConv = .GetInt64(10)
            If Not .IsDBNull(11) Then IdSubdSpecifiqueConv = .GetInt64(11)
            If Not .IsDBNull(12) Then NumSeq = EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then oEvenement.TypeEvenement = Convert.ToInt32(.GetDecimal(13))
            If Not .IsDBNull(14) Then oEvenement.Usager = EncodeString(.GetString(14))
            ' In a single-line If, statements joined by a colon all belong to the Then part, so
            ' SurvenuLe is set only when the column is not NULL.
            If Not .IsDBNull(15) Then oEvenement.DateEven = .GetDateTime(15) : oEvenement.SurvenuLe = oEvenement.DateEven
            If Not .IsDBNull(16) Then oEvenement.TypeObjet = Convert.ToDecimal(.GetDecimal(16))
            If Not .IsDBNull(17) Then oEvenement.DateDocumentFichier = .GetDateTime(17)
            If Not .IsDBNull(18) Then oEvenement.DateDocumentDocPhysique = .GetDateTime(18)
            If Not .IsDBNull(19) Then oEvenement.DateOuvertureDossPhysique = .GetDateTime(19)
            If Not .IsDBNull(20) Then oEvenement.DateOuvertureDossier = .GetDateTime(20)
            If Not .IsDBNull(21) Then oEvenement.IdContenuSommaire = .GetInt64(21)
            ' Column 22, SYGID_CONTENANT.NOCONTENANT, is skipped here on purpose. It is read below
            ' only for ContenuSommaire objects.
            If Not .IsDBNull(23) Then oEvenement.DateEmail = .GetDateTime(23)
            If Not .IsDBNull(24) Then oEvenement.DateTransmissionTache = .GetDateTime(24)
            ' As in CreateEvenementFromDataReader, the presence of any history row sets the flag
            ' to 1.
            If Not .IsDBNull(25) Then oEvenement.NumberHistoryItem = 1

            'Affectation de la date de reference DateAff
            Select Case oEvenement.TypeObjet
                ' DateAff takes the date column that belongs to the object's type, and any other
                ' type leaves DateAff unset. Dossier and DossierGID share DOSSIER.DATEOUVERTURE.
                ' An Email, for example, takes EMAIL.DATEDUDOCUMENT from column 23.
                Case GEDObjetTypes.Fichier
                    oEvenement.DateAff = oEvenement.DateDocumentFichier
                Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                    oEvenement.DateAff = oEvenement.DateOuvertureDossier
                Case GEDObjetTypes.DocumentPhysique
                    oEvenement.DateAff = oEvenement.DateDocumentDocPhysique
                Case GEDObjetTypes.DossierPhysique
                    oEvenement.DateAff = oEvenement.DateOuvertureDossPhysique
                Case GEDObjetTypes.Email
                    oEvenement.DateAff = oEvenement.DateEmail
                Case GEDObjetTypes.Task
                    oEvenement.DateAff = oEvenement.DateTransmissionTache
            End Select

            ' For a ContenuSommaire, the container number replaces the classification code. If
            ' that column is NULL, the code from column 4 stays. Other types keep the column 4
            ' code, expanded by the calendar formatter.
            If oEvenement.TypeObjet = CStr(GEDObjetTypes.ContenuSommaire) Then
                If Not .IsDBNull(22) Then oEvenement.CodeClassification = EncodeString(.GetString(22))
            Else
                If Not String.IsNullOrEmpty(oEvenement.CodeClassification) Then
                    ' The full code is built from the raw code, the three subdivision ids, the
                    ' convention object id in the local IdEntite, the sequence number and the
                    ' session. An empty or missing code is left as it is.
                    oEvenement.CodeClassification = Calendrier.FormaterCodeClassComplet(oEvenement.CodeClassification, IdSubdUniformeConv, IdSubdNominativeConv, IdSubdSpecifiqueConv, IdEntite, NumSeq, MyBase.Session)
                End If
            End If

        End With

        Return oEvenement
    End Function

End Class
