' Stores saved search queries and their criteria in the SQL Server tables SearchQuery and
' SearchCriteria, using the connection and transaction of the DAL session inherited from BaseDAL.
' Every command takes its connection from Session.Connection and is bound to the session's current
' transaction before it runs. The insert, update and criteria-delete methods open a transaction
' only when the session has none, and then commit or roll it back themselves; otherwise they leave
' that to the caller. Read methods turn rows into objects through two mapping helpers that read
' columns by position, so they depend on the column order of the SELECT constants. Failures are
' logged and rethrown as DALException with the original exception kept as the inner exception.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' Implémente le DAL pour la gestion des requêtes de recherche (SearchQuery) sur le système de données MSSQL
''' </summary>
''' <remarks>
'''     Creé le 	  : 23.05.2007
'''     Modification : 02.07.2007 : Ajout du type de recherche (Privée ou Publique) aux dal d'insertion et de mise à jour de type sqlserver
'''     Modification : 06.03.2008 : Ajout de LoggingManager.TrackStart et TrackEnd et modification du MsgSHOWTODEVELOPER
'''     Modification : 14.01.2014 : Correction de la méthode Delete qui ne supprimait pas les critères associés à la requête
''' </remarks>
Public Class MssqlSearchQueryDAL
    Inherits BaseDAL
    Implements GED.DAL.ISearchQueryDAL

#Region "Attributes"

    ''' <summary>
    ''' {0} receives the method name and the caught exception's message is appended after
    ''' formatting, e.g. "...execute the 'InsertSearchQuery' command on the Mssql data source: "
    ''' followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order is a positional contract with CreateSearchQueryObjectFromDataReader (ID is 0,
    ''' UNITADMSELECT is 7). Callers append " WHERE ..." directly, so this text must end without its
    ''' own WHERE or ORDER BY.
    ''' </summary>
    Private Const SQLFETCHSEARCHQUERY As String = "SELECT ID, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE, UNITADMSELECT FROM SearchQuery"
    ''' <summary>
    ''' Column order must match CreateSearchCriteriaObjectFromDataReader (IDCRITERIA 0 through
    ''' CRITERIA 3). FetchSearchCriteriasList appends its WHERE clause to this text.
    ''' </summary>
    Private Const SQLFETCHSEARCHCRITERIA As String = "SELECT IDCRITERIA, IDQUERY, FIELD, CRITERIA FROM SearchCriteria"

    ''' <summary>
    ''' Shared by all instances, so every DAL object of this class logs through the same logger.
    ''' </summary>
    Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

#Region "SearchQuery"

    ''' <summary>
    ''' The cast throws InvalidCastException if the session holds a connection that is not a
    ''' SqlConnection. Every command in this class gets its connection here.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As Data.SqlClient.SqlConnection
        Get
            Return DirectCast(Session.Connection, Data.SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' This deletes only the SearchQuery row; criteria rows are removed by
    ''' DeleteAllSearchCriterias. It never begins, commits or rolls back a transaction.
    ''' </summary>
    Public Sub DeleteSearchQuery(ByVal id As Long) Implements GED.DAL.ISearchQueryDAL.DeleteSearchQuery

        Dim SQLCommand As String = "DELETE FROM SearchQuery WHERE id = @id"
        Dim cmd As Data.SqlClient.SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLCommand, ConnexionMssql)
            ' ADO.NET rejects a command on a connection with a pending local transaction unless
            ' the command's Transaction is set. Binding here also makes the delete part of the
            ' caller's transaction.
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "id", Data.SqlDbType.BigInt, id)
            ' The affected row count is ignored, so deleting an id that does not exist completes
            ' without error.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSearchQuery") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Récupère une requete de recherche en fonction de son id.
    ''' </summary>
    ''' <param name="id">id de la requête de recherche à récupérer</param>
    ''' <returns>Un objet</returns>
    ''' <remarks>
    '''     Creé le 	  : 23.05.2007
    ''' </remarks>
    Public Function FetchSearchQuery(ByVal id As Long) As SearchQuery Implements GED.DAL.ISearchQueryDAL.FetchSearchQuery

        Dim SearchQuery As SearchQuery = Nothing

        Dim cmd As New Data.SqlClient.SqlCommand
        Dim reader As Data.SqlClient.SqlDataReader = Nothing

        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = ConnexionMssql

        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHSEARCHQUERY & " WHERE id = @dataid"
        MssqlCommun.AddParamToCommand(cmd, "dataid", Data.SqlDbType.BigInt, id)

        Try
            ' SingleRow only limits the reader to the first row. The lookup relies on id
            ' identifying at most one query.
            reader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)
            If (reader.Read) Then
                SearchQuery = CreateSearchQueryObjectFromDataReader(reader)
            Else
                ' A missing id raises RecordInexistantException. The dedicated Catch rethrows it
                ' unchanged, so callers can tell "not found" apart from a DALException.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & id)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchQuery") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
            ' The reader is closed here even when mapping throws. Otherwise the connection would
            ' stay busy with an open reader for the next command in the same session.
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then reader.Close()
        End Try

        Return SearchQuery

    End Function
    ''' <summary>
    ''' Insère une SearchQuery
    ''' </summary>
    ''' <param name="newSearchQuery">Objet SearchQuery</param>
    ''' <remarks>
    '''     Creé le 	  : 24.04.2007
    '''     Modification : 02.07.2007 : Ajout du type de recherche (Privée ou Publique)
    '''     Modification : 14.08.2007 : Correction problème de dal transactionnel
    ''' </remarks>
    Public Function InsertSearchQuery(ByVal newSearchQuery As SearchQuery) As SearchQuery Implements GED.DAL.ISearchQueryDAL.InsertSearchQuery

        Dim cmd As Data.SqlClient.SqlCommand = Nothing
        Dim cmdParamOutput As Data.SqlClient.SqlParameter
        Dim createTransaction As Boolean

        ' createTransaction records whether this call owns the transaction. Only then does it
        ' commit or roll back; inside a caller's transaction both decisions stay with the caller.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New Data.SqlClient.SqlCommand
            cmd.CommandType = Data.CommandType.Text
            cmd.Connection = ConnexionMssql

            Session.BindToTransaction(cmd)

            cmd.CommandText = "INSERT INTO SearchQuery" _
                & " (description, creele, creepar, modifiele, modifiepar, type, unitadmselect)" _
                & " VALUES (@description, @Creele, @Creepar, @Modifiele, @Modifiepar, @Type, @Unitadmselect)" _
                & " SET @Id = SCOPE_IDENTITY()"

            ' The object passed in is modified in place (Description, audit fields, Id) and is the
            ' same object returned.
            With newSearchQuery
                ' Ajoute un suffixe si une RDD est déjà définie avec la description designée
                .Description = VerifyUniqueDescription(.Description)

                MssqlCommun.AddParamToCommand(cmd, "description", Data.SqlDbType.VarChar, .Description)

                ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are read below, so any
                ' values it sets on the object are the ones inserted.
                .ModifyDateCreeUserProperties()

                MssqlCommun.AddParamToCommand(cmd, "Creele", Data.SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", Data.SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", Data.SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", Data.SqlDbType.VarChar, .ModifiePar)
                ' The enum is stored as the text of its integer value, e.g. a Type of 2 is written
                ' as "2". CreateSearchQueryObjectFromDataReader parses it back with CInt, and
                ' FetchSearchQueryList compares TYPE against these digits.
                MssqlCommun.AddParamToCommand(cmd, "Type", Data.SqlDbType.VarChar, CInt(.Type).ToString())
                ' Both Nothing and "" are written as NULL. On reading, a NULL UNITADMSELECT leaves
                ' the property at its default.
                If String.IsNullOrEmpty(.UnitAdmSelect) Then
                    MssqlCommun.AddParamToCommand(cmd, "Unitadmselect", Data.SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "Unitadmselect", Data.SqlDbType.VarChar, .UnitAdmSelect)
                End If
            End With

            ' Receives SCOPE_IDENTITY() from the same batch: the identity generated by this INSERT
            ' in this scope, not one produced by a trigger.
            cmdParamOutput = New Data.SqlClient.SqlParameter("@Id", Data.SqlDbType.BigInt)
            cmdParamOutput.Direction = Data.ParameterDirection.Output
            cmd.Parameters.Add(cmdParamOutput)

            cmd.ExecuteNonQuery()

            If (createTransaction) Then Session.CommitTransaction()

            ' Id is assigned only after ExecuteNonQuery succeeds, so a failed insert leaves the
            ' object's previous Id unchanged.
            newSearchQuery.Id = CType(cmdParamOutput.Value, Long)

        Catch ex As Exception
            ' A transaction owned by the caller is not rolled back here; the DALException lets the
            ' caller decide.
            If (createTransaction) Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSearchQuery") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try

        Return newSearchQuery

    End Function
    ''' <summary>
    ''' Met à jour une Searchquery
    ''' </summary>
    ''' <param name="objSearchQuery">Objet SearchQuery</param>
    ''' <remarks>
    '''     Creé le 	  : 24.04.2007
    '''     Modification : 02.07.2007 : Ajout du type de recherche (Privée ou Publique)
    '''     Modification : 14.08.2007 : Correction problème de DAL transactionnel
    ''' </remarks>
    Public Sub UpdateSearchQuery(ByVal objSearchQuery As SearchQuery) Implements GED.DAL.ISearchQueryDAL.UpdateSearchQuery

        Dim cmd As Data.SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean

        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New Data.SqlClient.SqlCommand
            cmd.CommandType = Data.CommandType.Text
            cmd.Connection = ConnexionMssql

            Session.BindToTransaction(cmd)

            ' CREELE and CREEPAR are not part of the SET list, so creation audit data survives
            ' updates. Unlike the insert, the description is not checked for uniqueness here.
            cmd.CommandText = "UPDATE SearchQuery SET" _
                & " description=@description," _
                & " modifiele=@Modifiele," _
                & " modifiepar=@Modifiepar," _
                & " type=@Type," _
                & " unitadmselect=@Unitadmselect" _
                & " WHERE id = @dataId"

            With objSearchQuery
                MssqlCommun.AddParamToCommand(cmd, "description", Data.SqlDbType.VarChar, .Description)

                ' Called before ModifieLe and ModifiePar are read below, so any values it sets on
                ' the object are the ones written.
                .ModifyDateModifUserProperties()

                MssqlCommun.AddParamToCommand(cmd, "Modifiele", Data.SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", Data.SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(cmd, "Type", Data.SqlDbType.VarChar, CInt(.Type).ToString())
                If String.IsNullOrEmpty(.UnitAdmSelect) Then
                    MssqlCommun.AddParamToCommand(cmd, "Unitadmselect", Data.SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "Unitadmselect", Data.SqlDbType.VarChar, .UnitAdmSelect)
                End If

                'Paramètre dataid
                MssqlCommun.AddParamToCommand(cmd, "dataId", Data.SqlDbType.BigInt, .Id)
            End With

            ' The affected row count is ignored; an Id with no matching row updates nothing and
            ' raises no error.
            cmd.ExecuteNonQuery()

            If (createTransaction) Then Session.CommitTransaction()

        Catch ex As Exception
            If (createTransaction) Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSearchQuery") & ex.Message, ex)

        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Retourne une liste de SearchQueries
    ''' </summary>
    ''' <returns>Une ArrayList de SearchQueries</returns>
    ''' <remarks>
    '''     Creé le 	  : 23.05.2007
    '''     Modification : 02.07.2007 : Ajout du filtre (Privée, Publique ou Les deux) à la recherche
    ''' </remarks>
    Private Function FetchSearchQueryList(ByVal username As String, ByVal isAdmin As Boolean, ByVal userUnitAdmList As List(Of String), ByVal filter As SearchQuery.QueryType) As SortableBindingList(Of SearchQuery) Implements GED.DAL.ISearchQueryDAL.FetchSearchQueryList

        ' The method is Private, so callers reach it only through
        ' ISearchQueryDAL.FetchSearchQueryList. The result is built in two stages: a SQL filter
        ' chosen by filter, then a per-row unit check in the read loop.
        Dim SearchQueries As New SortableBindingList(Of SearchQuery)()

        Dim reader As Data.SqlClient.SqlDataReader = Nothing
        Dim filterString As String = String.Empty

        Dim cmd As Data.SqlClient.SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHSEARCHQUERY, ConnexionMssql)
        Session.BindToTransaction(cmd)

        ' The SQL stage works like this: Private_ selects the user's rows with TYPE 2, Public_
        ' selects TYPE 1, UnitAdmin selects TYPE 3, and any other value gives non-admins their own
        ' rows plus TYPE 1 and 3. An admin with any other value gets the whole table.
        Select Case filter
            ' Nous récupérons les requêtes privées de l'utilisateur
            Case SearchQuery.QueryType.Private_
                filterString &= "SEARCHQUERY.CREEPAR=@username AND TYPE = 2" ' SearchQuery.QUERYTYPE_QUERYUSERSAVED
                ' A Nothing username is sent as an empty string, which only matches rows whose
                ' CREEPAR is "".
                MssqlCommun.AddParamToCommand(cmd, "username", Data.SqlDbType.VarChar, If(username, String.Empty))

                ' Nous récupérons les requêtes standards
            Case SearchQuery.QueryType.Public_
                filterString &= "TYPE = 1"  ' SearchQuery.QUERYTYPE_SUPERUSERSAVED

                ' Nous récupérons les requêtes publiques
            Case SearchQuery.QueryType.UnitAdmin
                filterString &= "TYPE = 3"  ' SearchQuery.QUERYTYPE_PUBLIC_QUERY
                ' An admin who belongs to at least one unit is treated as a non-admin from here
                ' on, so TYPE 3 rows are then kept only if ValidUserUnitAdm accepts them.
                ' userUnitAdmList must not be Nothing when isAdmin is True, because Count is read
                ' outside the Try.
                If isAdmin AndAlso userUnitAdmList.Count > 0 Then isAdmin = False

            Case Else
                ' Si l'utilisateur courant n'est pas admin : nous récupérons les requêtes privées ou de la requête privée ou toutes les requêtes systèmes
                If Not isAdmin Then
                    ' TYPE is compared as text ('1','3'), matching the way the insert and update
                    ' store the enum.
                    filterString &= "(SEARCHQUERY.CREEPAR=@username OR TYPE in ('1','3'))"
                    MssqlCommun.AddParamToCommand(cmd, "username", Data.SqlDbType.VarChar, If(username, String.Empty))
                End If
        End Select

        ' With no filter text the command stays as SQLFETCHSEARCHQUERY and returns every row.
        If Not String.IsNullOrEmpty(filterString) Then cmd.CommandText &= " WHERE " & filterString

        Try
            Dim qry As SearchQuery = Nothing

            reader = cmd.ExecuteReader()
            While reader.Read
                qry = CreateSearchQueryObjectFromDataReader(reader)

                ' Vérifie si l'utilisateur est admin ou si c'est la query privée de l'utilisateur, audquel cas on remonte toutes les entrées
                If isAdmin OrElse qry.Type <> SearchQuery.QueryType.UnitAdmin OrElse qry.ValidUserUnitAdm(userUnitAdmList) Then
                    SearchQueries.Add(qry)
                End If
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchQueryList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchQueryList") & ex.Message, ex)

        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then reader.Close()
        End Try

        Return SearchQueries
    End Function

    ''' <summary>
    ''' Reads by ordinal, so ID must be bigint (GetInt64). DESCRIPTION is read without a DBNull
    ''' check, so a NULL description throws and surfaces as a DALException from the calling method.
    ''' </summary>
    Private Function CreateSearchQueryObjectFromDataReader(ByRef objReader As Data.SqlClient.SqlDataReader) As SearchQuery

        Dim objSearchQuery As New SearchQuery

        With objReader
            objSearchQuery.Id = .GetInt64(0)
            objSearchQuery.Description = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objSearchQuery.CreerLe = .GetDateTime(2)
            If Not .IsDBNull(3) Then objSearchQuery.CreerPar = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objSearchQuery.ModifieLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then objSearchQuery.ModifiePar = BaseDAL.EncodeString(.GetString(5))
            ' TYPE text goes through CInt before the enum cast, so non-numeric text throws
            ' InvalidCastException.
            If Not .IsDBNull(6) Then objSearchQuery.Type = CType(CInt(BaseDAL.EncodeString(.GetString(6))), SearchQuery.QueryType)
            If Not .IsDBNull(7) Then objSearchQuery.UnitAdmSelect = BaseDAL.EncodeString(.GetString(7))
        End With

        Return objSearchQuery
    End Function

#End Region

#Region "Critère"

    ''' <summary>
    ''' Private and reachable only through ISearchQueryDAL. A query with no criteria yields an empty
    ''' list, not an error.
    ''' </summary>
    Private Function FetchSearchCriteriasList(ByVal SearchQueryID As Long) As SortableBindingList(Of SearchCriteria) Implements GED.DAL.ISearchQueryDAL.FetchSearchCriteriasList

        Dim SearchCriterias As New SortableBindingList(Of SearchCriteria)()

        Dim cmd As New Data.SqlClient.SqlCommand
        Dim reader As Data.SqlClient.SqlDataReader = Nothing

        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = ConnexionMssql

        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHSEARCHCRITERIA & " WHERE idquery = @dataid"
        MssqlCommun.AddParamToCommand(cmd, "dataid", Data.SqlDbType.BigInt, SearchQueryID)

        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                SearchCriterias.Add(CreateSearchCriteriaObjectFromDataReader(reader))
            End While

        Catch ex As Exception
            ' The logged and reported name is 'FetchSearchCriteriaList', singular, so search logs
            ' for that spelling.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchCriteriaList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchCriteriaList") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then reader.Close()
        End Try

        Return SearchCriterias
    End Function
    ''' <summary>
    ''' Insère un SearchCriteria
    ''' </summary>
    ''' <param name="newCriteria">Objet SearchCriteria</param>
    ''' <remarks>
    '''     Creé le 	  : 24.04.2007
    '''     Modification : 02.07.2007 : Ajout du type de recherche (Privée ou Publique)
    '''     Modification : 14.08.2007 : Correction problème de dal transactionnel
    ''' </remarks>
    Public Function InsertSearchCriteria(ByVal newCriteria As SearchCriteria) As SearchCriteria Implements GED.DAL.ISearchQueryDAL.InsertSearchCriteria

        Dim cmd As Data.SqlClient.SqlCommand = Nothing
        Dim cmdParamOutput As Data.SqlClient.SqlParameter
        Dim createTransaction As Boolean

        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New Data.SqlClient.SqlCommand
            cmd.CommandType = Data.CommandType.Text
            cmd.Connection = ConnexionMssql

            Session.BindToTransaction(cmd)

            cmd.CommandText = "INSERT INTO SearchCriteria" _
                & " (idquery, field, criteria)" _
                & " VALUES (@idquery, @field, @criteria) " _
                & " SET @Id = SCOPE_IDENTITY()"

            With newCriteria
                ' IdQuery links the row to SearchQuery.ID; FetchSearchCriteriasList and
                ' DeleteAllSearchCriterias both select by this column.
                MssqlCommun.AddParamToCommand(cmd, "idquery", Data.SqlDbType.BigInt, .IdQuery)
                ' Field is written as a 32-bit int but read back through CShort. A stored value
                ' outside the Short range (-32768 to 32767) would throw OverflowException when
                ' read.
                MssqlCommun.AddParamToCommand(cmd, "field", Data.SqlDbType.Int, .Field)
                MssqlCommun.AddParamToCommand(cmd, "criteria", Data.SqlDbType.VarChar, .Criteria)
            End With

            cmdParamOutput = New Data.SqlClient.SqlParameter("@Id", Data.SqlDbType.BigInt)
            cmdParamOutput.Direction = Data.ParameterDirection.Output
            cmd.Parameters.Add(cmdParamOutput)

            cmd.ExecuteNonQuery()

            If (createTransaction) Then Session.CommitTransaction()

            ' Same output-parameter pattern as InsertSearchQuery: the identity comes from
            ' SCOPE_IDENTITY() and is copied onto the object only after a successful execute.
            newCriteria.Id = CType(cmdParamOutput.Value, Long)

        Catch ex As Exception
            If (createTransaction) Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSearchCriteria'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSearchCriteria") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try

        Return newCriteria
    End Function
    ''' <summary>
    ''' Supprime tous les SearchCriteria associés à un SearchQuery
    ''' </summary>
    ''' <param name="SearchQueryID">Identifiant de la requête</param>
    ''' <remarks>
    '''     Creé le 	  : 24.04.2007
    '''     Modification : 14.01.2014 : Correction 
    ''' </remarks>
    Public Sub DeleteAllSearchCriterias(ByVal SearchQueryID As Long) Implements GED.DAL.ISearchQueryDAL.DeleteAllSearchCriterias

        ' Removes every criterion of the query in a single statement. A query with no criteria
        ' deletes zero rows without error. DeleteSearchQuery does not call this, so the caller
        ' chooses the order of the two deletes.
        Dim SQLCommand As String = "DELETE FROM SearchCriteria WHERE idquery = @idquery"
        Dim cmd As Data.SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean

        ' The same transaction-ownership rule as the insert and update methods applies here.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLCommand, ConnexionMssql)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "idquery", Data.SqlDbType.BigInt, SearchQueryID)
            cmd.ExecuteNonQuery()

            If (createTransaction) Then Session.CommitTransaction()

        Catch ex As Exception
            If (createTransaction) Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllSearchCriterias'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllSearchCriterias") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' ByRef is not needed to read the reader; the helper only advances nothing and reads the
    ''' current row by ordinal.
    ''' </summary>
    Private Function CreateSearchCriteriaObjectFromDataReader(ByRef objReader As Data.SqlClient.SqlDataReader) As SearchCriteria

        Dim objSearchCriteria As New SearchCriteria

        With objReader
            objSearchCriteria.Id = .GetInt64(0)
            objSearchCriteria.IdQuery = .GetInt64(1)
            objSearchCriteria.Field = CShort(.GetInt32(2))
            ' CRITERIA is read without a DBNull check, so a NULL value throws while the list is
            ' being built.
            objSearchCriteria.Criteria = .GetString(3)
        End With

        Return objSearchCriteria
    End Function
#End Region

#Region "La recherche du meta données n'est pas gérer par cette class"
    ''' <summary>
    ''' Recherche les métadonnées pour préparer les critères de recherche 
    ''' </summary>
    ''' <param name="MetadataCriteria">Liste de critère</param>
    ''' <returns>Liste de critère de recherche</returns>
    Function FetchMetadataCriteriaList(ByVal MetadataCriteria As List(Of String)) As List(Of MetadataCriteria) Implements GED.DAL.ISearchQueryDAL.FetchMetadataCriteriaList
        ' Always returns a new empty list; this DAL performs no metadata lookup.
        Return New List(Of MetadataCriteria)
    End Function
#End Region

    ''' <summary>
    ''' description must not be Nothing: Length is read before the Try, so a Nothing value raises
    ''' NullReferenceException without being wrapped.
    ''' </summary>
    Private Function VerifyUniqueDescription(ByVal description As String) As String

        ' Si la description se termine par une parenthèse
        If description.Length > 0 AndAlso description(description.Length - 1) = ")" Then
            For idx As Integer = description.Length - 2 To 0 Step -1
                If description(idx) = "(" Then
                    description = description.Substring(0, idx).Trim()
                    Exit For
                End If
            Next
        End If

        ' Starting from the stripped base, the loop tries counters until one is free. If "Report"
        ' and "Report (1)" exist, the counts are 1, 1, 0 and the result is "Report (2)". If
        ' "Report (2)" is passed in and "Report" is free, the result is "Report".
        Dim strDescCandidate As String = description
        Dim nbrDescCandidate As Integer = 1
        Dim compteurCandidate As Integer
        Dim cmd As Data.SqlClient.SqlCommand = Nothing

        Try
            ' Ajoute un suffixe si une RDD est déjà définie avec la description designée
            While nbrDescCandidate > 0

                ' Vérifie si une requête porte déjà cette description
                If (cmd IsNot Nothing) Then cmd.Dispose()
                ' Equality follows the column's collation, so whether "report" and "Report" count
                ' as duplicates depends on the database settings.
                cmd = MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from SearchQuery WHERE description = @description", ConnexionMssql)

                ' Binding to the session transaction both satisfies ADO.NET for a connection with
                ' a pending transaction and lets the count include rows inserted earlier in that
                ' transaction.
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "description", Data.SqlDbType.VarChar, strDescCandidate)

                nbrDescCandidate = CInt(cmd.ExecuteScalar())

                If nbrDescCandidate > 0 Then
                    ' Si une RDD avec cette description existe, incrimente le compteur, puis teste la description candidate suivante
                    compteurCandidate += 1
                    strDescCandidate = description & " (" & compteurCandidate.ToString() & ")"
                End If
            End While
            ' Returning from inside the Try still runs the Finally block, so the last command is
            ' disposed.
            Return strDescCandidate

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'VerifyUniqueDescription'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "VerifyUniqueDescription") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
    End Function


End Class
