' Reads and writes metadata groups in the Oracle table ged_groupeMetadonnee, and their links to
' metadata models in ged_groupeModeleMetadonnee, using the connection held by the inherited
' Session. Each method builds an OracleCommand on that connection and passes it to
' Session.BindToTransaction. It then binds named parameters, runs the command and disposes it,
' along with any reader, in a Finally block. The three fetches share one mapper that reads columns
' by position, so their SELECTs must keep the same column order. Errors caught in the Try blocks
' are logged and rethrown as DALException built from ERRORMESSAGE, except a missing record in
' FetchGroupeMetadonnee; only DeleteGroupeMetadonnee and AddModelToGroup open their own
' transaction, and only when none is active.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports Oracle.DataAccess.Client

''' -----------------------------------------------------------------------------
''' Project	 : AlroTo
''' Class	 : OracleMetadataGroupeDAL
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Implémente un accès à d'autres sources de données que SQL Server pour un poste
''' utilisateur lourd de la classe Worker
''' </summary>
''' -----------------------------------------------------------------------------
Public Class OracleMetadataGroupeDAL
	Inherits BaseDAL
	Implements IMetadataGroupeDAL

       ''' <summary>
       ''' Template for every DALException message: {0} receives the method name and the caught
       ''' exception's Message is appended, so 'SaveGroupeMetadonnee' gives "...execute the
       ''' 'SaveGroupeMetadonnee' command on the Oracle data source: " followed by the Oracle error
       ''' text.
       ''' </summary>
       Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
       ''' <summary>
       ''' Base SELECT shared by both list fetches, which append WHERE clauses to its end, so it
       ''' must not gain a WHERE or ORDER BY of its own. Its column order is the ordinal layout that
       ''' CreateGroupeMetadonneeFromDataReader reads.
       ''' </summary>
       Private Const SQLFETCHMETADATAGROUPE As String = "SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report FROM ged_groupeMetadonnee"

       ''' <summary>
       ''' Shared by all instances and used only to log exceptions before they are wrapped.
       ''' </summary>
       Private Shared m_logger As Logger = LoggingManager.GetLogger

       Private ReadOnly Property DataSourceConnection() As OracleConnection
           Get

               ' The session's connection is cast on every read, so a session that does not hold
               ' an OracleConnection fails here with an InvalidCastException; this class keeps no
               ' connection of its own.
               Return CType(Session.Connection, OracleConnection)

           End Get
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Permet de récupérer la liste de tous les Metadata groupe
       ''' </summary>
       ''' -----------------------------------------------------------------------------
       Public Function FetchGroupeMetadonneeList(Optional ByVal checkOnlyUseInEditing As String = Nothing) As GroupeMetadonneeList Implements IMetadataGroupeDAL.FetchGroupeMetadonneeList

           Dim objList As New GroupeMetadonneeList
           Dim objReader As OracleDataReader = Nothing
           Dim objCmd As OracleCommand = Nothing

           Try
               'create, prepare and execute command
               If Not String.IsNullOrEmpty(checkOnlyUseInEditing) Then
                   ' A Nothing or empty argument selects every group; exactly "EDITING" filters on
                   ' USE_IN_EDITING = 1, and any other non-empty value, such as "REPORT", filters
                   ' on USE_IN_REPORT = 1.
                   If checkOnlyUseInEditing = "EDITING" Then
                       objCmd = CreateOracleTextCommand(SQLFETCHMETADATAGROUPE + " WHERE USE_IN_EDITING = 1", DataSourceConnection)
                   Else
                       objCmd = CreateOracleTextCommand(SQLFETCHMETADATAGROUPE + " WHERE USE_IN_REPORT = 1", DataSourceConnection)
                   End If
               Else
                   objCmd = CreateOracleTextCommand(SQLFETCHMETADATAGROUPE, DataSourceConnection)
               End If
               ' Bound after the command is created and before it executes, as in every method
               ' here, so the query runs under the session's transaction handling.
               Session.BindToTransaction(objCmd)
               objReader = objCmd.ExecuteReader()

               ' Each row becomes a new GroupeMetadonnee; when no rows match, the list is returned
               ' empty and no error is raised.
               While objReader.Read()
                   objList.Add(CreateGroupeMetadonneeFromDataReader(objReader))
               End While
           Catch Exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'FetchFroupeMetadonneeList'", Exc)
               ' The caught exception is kept as the inner exception, and its message is also
               ' appended to the formatted text.
               Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeList") & Exc.Message, Exc)
           Finally
               ' The reader is closed before the command is disposed, whether the loop completed
               ' or threw.
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If

               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

           Return objList

       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Permet de récupérer la liste des MetadataGroupe filtrée par le textSearch entré
       ''' dans le champs typeSearch : Description ou Titre
       ''' </summary>
       ''' -----------------------------------------------------------------------------
       Public Function FetchGroupeMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeMetadonneeList Implements IMetadataGroupeDAL.FetchGroupeMetadonneeListBy

           Dim metadataList As New GroupeMetadonneeList
           ' Unlike the other fetches, this method builds and binds the command before the Try, so
           ' errors raised in that setup reach the caller without DALException wrapping.
           Dim objCmd As New OracleCommand()
           Dim objReader As OracleDataReader = Nothing

           objCmd.CommandType = CommandType.Text
           objCmd.Connection = DataSourceConnection

           Session.BindToTransaction(objCmd)

           objCmd.CommandText = SQLFETCHMETADATAGROUPE

           ' Only "Titre" and "Description" add a WHERE clause. Any other typeSearch returns every
           ' group with no parameter bound.
           If typeSearch = "Titre" Then
               objCmd.CommandText += " WHERE lower(Titre) like :textSearch "
           ElseIf typeSearch = "Description" Then
               objCmd.CommandText += " WHERE lower(Description) like :textSearch "
           Else
               typeSearch = ""
           End If

           ' A parameter is added only when a WHERE clause containing :textSearch was appended
           ' above.
           If typeSearch <> "" Then
               ' Makes the search a case-insensitive prefix match: the text is lowered and % is
               ' appended unless it already ends with one, so "Abc" becomes "abc%", "a%c%" is
               ' kept, and "" becomes "%", matching every non-null value. textSearch must not be
               ' Nothing here, because .Length is read.
               If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%" Then
                   AddParamToCommand(objCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower + "%")
               Else
                   AddParamToCommand(objCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
               End If
           End If

           Try
               ' Rows whose searched column is NULL never satisfy LIKE, so they are left out of
               ' the result.
               objReader = objCmd.ExecuteReader()

               While objReader.Read()
                   metadataList.Add(CreateGroupeMetadonneeFromDataReader(objReader))
               End While

           Catch Exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction FetchGroupeMetadonneeListBy.")
               Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeListBy") + Exc.Message, Exc)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If

               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

           Return metadataList
       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Permet d'obtenir un Metadata groupe selon son ID
       ''' </summary>
       ''' <param name="GroupeMetadonneeID">Le ID du Metadata groupe voulu</param>
       ''' -----------------------------------------------------------------------------
       Public Function FetchGroupeMetadonnee(ByVal GroupeMetadonneeID As Int64) As GroupeMetadonnee Implements IMetadataGroupeDAL.FetchGroupeMetadonnee

           ' The mapped object replaces this instance on success; this instance is never returned,
           ' because the no-row case throws.
           Dim objMetadonneeGroupe As New GroupeMetadonnee
           Dim strSQL As String

           strSQL = "SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report " &
                       "FROM ged_groupeMetadonnee " &
                       "WHERE id = :MetadataGroupeID"

           Dim objReader As OracleDataReader = Nothing
           Dim objCmd As OracleCommand = Nothing

           Try
               'create, prepare and execute command
               objCmd = CreateOracleTextCommand(strSQL, DataSourceConnection)
               Session.BindToTransaction(objCmd)
               AddParamToCommand(objCmd, "MetadatagroupeID", OracleDbType.Int64, GroupeMetadonneeID)
               objReader = objCmd.ExecuteReader()

               'extract record
               If objReader.Read() Then
                   ' Only the first row is mapped; any further row with the same id would be
                   ' ignored.
                   objMetadonneeGroupe = CreateGroupeMetadonneeFromDataReader(objReader)

               Else
                   ' A missing id is reported with the id in the message, for example "Metadata
                   ' group ID #42".
                   Throw New RecordInexistantException("There is no record in the data source that corresponds to Metadata group ID #" & GroupeMetadonneeID)
               End If
           Catch Exc As RecordInexistantException
               ' This clause must stay before the generic Catch, so that a missing record reaches
               ' the caller unchanged, unlogged and not wrapped in DALException.
               Throw
           Catch Exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonnee'", Exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonnee") + Exc.Message, Exc)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If

               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

           Return objMetadonneeGroupe
       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Crée un nouveau groupe
       ''' </summary>
       ''' <remarks>Méthode à utiliser avec transaction</remarks>
       ''' -----------------------------------------------------------------------------
       Public Function SaveGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee) As GroupeMetadonnee Implements IMetadataGroupeDAL.SaveGroupeMetadonnee

           Dim objCmd As OracleCommand = Nothing

           Try
               ' The anonymous PL/SQL block inserts without an id, and RETURNING copies the id the
               ' table assigns into the :IDRETURN output bind, which avoids a second query. The
               ' object passed in is updated and returned. No transaction is opened here, so the
               ' caller's transaction decides whether the insert is kept.
               With objMDGroupe
                   'create, prepare and execute command
                   objCmd = CreateOracleTextCommand(" DECLARE " & _
                                                "IDRETURN NUMBER(16); " & _
                                            "BEGIN " & _
                                            "INSERT INTO ged_groupeMetadonnee (titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report) " & _
                                            "VALUES (:titre, :description, :Creele, :CreePar, :Modifiele, :ModifiePar, :UseInEditing, :UseInReport) " & _
                                            "returning ID into :IDRETURN; " & _
                                            "END; ", DataSourceConnection)
                   Session.BindToTransaction(objCmd)

                   AddParamToCommand(objCmd, "titre", OracleDbType.Varchar2, .Titre)

                   'Description peut être vide
                   If .Description Is Nothing Then
                       ' An empty string is bound for Nothing; Oracle stores an empty VARCHAR2 as
                       ' NULL, so the mapper later skips it and Description stays unset.
                       AddParamToCommand(objCmd, "description", OracleDbType.Varchar2, "")
                   Else
                       AddParamToCommand(objCmd, "description", OracleDbType.Varchar2, .Description)
                   End If

                   ' Called before the four audit binds, which read CreerLe, CreerPar, ModifieLe
                   ' and ModifiePar as they stand after this call.
                   .ModifyDateCreeUserProperties()
                   AddParamToCommand(objCmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
                   AddParamToCommand(objCmd, "CreePar", OracleDbType.Varchar2, .CreerPar)

                   AddParamToCommand(objCmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                   AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                   ' Both flags are bound as text from GetCharFromBoolean and read back through
                   ' SetBooleanFromChar in the mapper, so the two conversions must stay matched.
                   AddParamToCommand(objCmd, "UseInEditing", OracleDbType.Varchar2, GetCharFromBoolean(.UseInEditing))
                   AddParamToCommand(objCmd, "UseInReport", OracleDbType.Varchar2, GetCharFromBoolean(.UseInReport))

                   ' Output bind for :IDRETURN, added after the inputs; its Value is filled only
                   ' once ExecuteNonQuery has run.
                   Dim p As New OracleParameter
                   p.OracleDbType = OracleDbType.Int64
                   p.ParameterName = "IDRETURN"
                   p.Direction = ParameterDirection.Output
                   objCmd.Parameters().Add(p)

                   objCmd.ExecuteNonQuery()

                   ' The output value is converted to text and then parsed, so a returned 1234
                   ' becomes "1234" and then Id = 1234.
                   .Id = Int64.Parse(p.Value.ToString)
               End With

           Catch exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'SaveGroupeMetadonnee'", exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "SaveGroupeMetadonnee") + exc.Message, exc)
           Finally
               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

           Return objMDGroupe

       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Met à jour d'un groupe de Metadonnee
       ''' </summary>
       ''' <remarks>Méthode à utiliser avec transaction</remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub UpdateGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee) Implements IMetadataGroupeDAL.UpdateGroupeMetadonnee

           Dim objCmd As OracleCommand = Nothing

           Try
               ' The SET list leaves out creele and creepar, so only the editable fields and the
               ' modification stamp change.
               With objMDGroupe
                   'create, prepare and execute command
                   objCmd = CreateOracleTextCommand("UPDATE ged_groupeMetadonnee " & _
                                                               "SET titre =:titre, description =:description, " & _
                                                               "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, " & _
                                                               "USE_IN_EDITING=:UseInEditing, USE_IN_REPORT=:UseInReport " & _
                                                               "WHERE id = :ID", DataSourceConnection)
                   Session.BindToTransaction(objCmd)

                   AddParamToCommand(objCmd, "titre", OracleDbType.Varchar2, .Titre)
                   'Description peut être vide
                   If .Description Is Nothing Then
                       AddParamToCommand(objCmd, "description", OracleDbType.Varchar2, "")
                   Else
                       AddParamToCommand(objCmd, "description", OracleDbType.Varchar2, .Description)
                   End If
                   AddParamToCommand(objCmd, "ID", OracleDbType.Int64, .Id)

                   ' Refreshes ModifieLe and ModifiePar before they are bound, so the stored stamp
                   ' is the one set by this call.
                   .ModifyDateModifUserProperties()
                   AddParamToCommand(objCmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                   AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                   AddParamToCommand(objCmd, "UseInEditing", OracleDbType.Varchar2, GetCharFromBoolean(.UseInEditing))
                   AddParamToCommand(objCmd, "UseInReport", OracleDbType.Varchar2, GetCharFromBoolean(.UseInReport))

                   ' The affected-row count is ignored, so an Id with no matching row updates
                   ' nothing and raises no error.
                   objCmd.ExecuteNonQuery()
               End With

           Catch Exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'UpdateGroupeMetadonnee'", Exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "UpdateGroupeMetadonnee") + Exc.Message, Exc)
           Finally
               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Supprime un groupe Metadonnee et les relations avec les modèles metadonnees
       ''' </summary>
       ''' <param name="metadataGroupeID">le id du groupe à supprimer</param>
       ''' -----------------------------------------------------------------------------
       Public Sub DeleteGroupeMetadonnee(ByVal metadataGroupeID As Int64) Implements IMetadataGroupeDAL.DeleteGroupeMetadonnee

           Dim strSQL As String = "DELETE FROM ged_groupeMetadonnee WHERE id = :groupeMetadataID"
           Dim objCmd As OracleCommand = Nothing
           Dim transactionStarted As Boolean

           ' A transaction is opened only when the session has none. The flag makes this method
           ' commit or roll back only a transaction it opened itself, leaving a caller's
           ' transaction to the caller.
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               transactionStarted = True
               Session.BeginTransaction()
           End If

           Try

               objCmd = CreateOracleTextCommand(strSQL, DataSourceConnection)
               Session.BindToTransaction(objCmd)

               AddParamToCommand(objCmd, "groupeMetadataID", OracleDbType.Int64, metadataGroupeID)

               ' Only the ged_groupeMetadonnee row is removed; link rows in
               ' GED_GROUPEMODELEMETADONNEE are cleared by DeleteAllModelsToGroup. A missing id
               ' deletes nothing and raises no error.
               objCmd.ExecuteNonQuery()

               If transactionStarted Then
                   Session.CommitTransaction()
               End If
           Catch Exc As Exception
               ' Rollback runs before logging and wrapping, so a transaction opened here is not
               ' left pending when the DALException propagates.
               If transactionStarted Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteGroupeMetadonnee'", Exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteGroupeMetadonnee") + Exc.Message, Exc)
           Finally
               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Supprimer tous les modèles metadonnées qui sont dans ce Groupe
       ''' </summary>
       ''' <param name="idGroupe">Groupe</param>
       ''' -----------------------------------------------------------------------------
       Private Sub DeleteAllModelsToGroup(ByVal idGroupe As Int64) Implements IMetadataGroupeDAL.DeleteAllModelsToGroup

           ' Removes every link row for the group, whatever model it points to, and zero rows is
           ' not an error. The method is Private but implements the interface member, so it is
           ' reachable only through an IMetadataGroupeDAL reference, and it runs in whatever
           ' transaction the caller has open.
           Dim strSQL As String = "DELETE FROM GED_GROUPEMODELEMETADONNEE WHERE " & _
                   "IDGROUPE = :idGroupe"
           Dim objCmd As OracleCommand = Nothing

           Try

               objCmd = CreateOracleTextCommand(strSQL, DataSourceConnection)
               Session.BindToTransaction(objCmd)

               AddParamToCommand(objCmd, "idGroupe", OracleDbType.Int64, idGroupe)

               objCmd.ExecuteNonQuery()

           Catch Exc As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllModelsToGroup'", Exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllModelsToGroup") + Exc.Message, Exc)
           Finally
               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Permet d'ajouter un modèle metadonnées à un Groupe de métadonnées
       ''' </summary>
       ''' <param name="groupeMetadonneeID">Le Groupe de métadonnée</param>
       ''' <param name="modeleMetadonneeID">Le Modèle de métadonnée</param>
       ''' -----------------------------------------------------------------------------
       Public Sub AddModelToGroup(ByVal groupeMetadonneeID As Int64, ByVal modeleMetadonneeID As Int64) Implements IMetadataGroupeDAL.AddModelToGroup

           Dim objCmd As OracleCommand = Nothing
           Dim transactionStarted As Boolean = False

           Try

               ' Same pattern as DeleteGroupeMetadonnee: a transaction is begun, committed or
               ' rolled back here only if none was active on entry.
               If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                   transactionStarted = True
                   Session.BeginTransaction()
               End If

               ' Each row in ged_groupeModeleMetadonnee links one group to one model. No check is
               ' made here that either id exists or that the pair is new; that is left to the
               ' database.
               objCmd = CreateOracleTextCommand("INSERT INTO ged_groupeModeleMetadonnee (idGroupe, idModele) " & _
                                                   "VALUES (:idGroupe, :idModele)", DataSourceConnection)
               Session.BindToTransaction(objCmd)

               AddParamToCommand(objCmd, "idGroupe", OracleDbType.Int64, groupeMetadonneeID)
               AddParamToCommand(objCmd, "idModele", OracleDbType.Int64, modeleMetadonneeID)

               objCmd.ExecuteNonQuery()

               If transactionStarted Then
                   Session.CommitTransaction()
               End If
           Catch Exc As Exception
               If transactionStarted Then
                   Session.RollbackTransaction()
               End If
               m_logger.Error("Erreur à l'exécution de la fonction 'AddModelToGroup'", Exc)
               Throw New DALException(String.Format(ERRORMESSAGE, "AddModelToGroup") + Exc.Message, Exc)
           Finally
               If Not objCmd Is Nothing Then
                   objCmd.Dispose()
               End If
           End Try

       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Permet de créer un objet groupeMetadonnee à partir du datareader
       ''' </summary>
       ''' <param name="objReader">Le datareader contenant le record</param>
       ''' -----------------------------------------------------------------------------
       Private Function CreateGroupeMetadonneeFromDataReader(ByRef objReader As OracleDataReader) As GroupeMetadonnee

           ' Columns are read by ordinal in the SELECT order used by all three fetches: 0 id, 1
           ' titre, 2 description, 3 creele, 4 creepar, 5 modifiele, 6 modifiepar, 7
           ' use_in_editing, 8 use_in_report.
           Dim objMDGroupe As New GroupeMetadonnee

           With objReader
               ' id is read without a NULL check; any other NULL column is skipped and keeps the
               ' new object's default value.
               objMDGroupe.Id = .GetInt64(0)
               If Not .IsDBNull(1) Then objMDGroupe.Titre = EncodeString(.GetString(1))
               If Not .IsDBNull(2) Then objMDGroupe.Description = EncodeString(.GetString(2))
               If Not .IsDBNull(3) Then objMDGroupe.CreerLe = .GetDateTime(3)
               If Not .IsDBNull(4) Then objMDGroupe.CreerPar = EncodeString(.GetString(4))
               If Not .IsDBNull(5) Then objMDGroupe.ModifieLe = .GetDateTime(5)
               If Not .IsDBNull(6) Then objMDGroupe.ModifiePar = EncodeString(.GetString(6))
               ' The flag text passes through EncodeString and then SetBooleanFromChar, the
               ' counterpart of the GetCharFromBoolean call used when writing.
               If Not .IsDBNull(7) Then objMDGroupe.UseInEditing = SetBooleanFromChar(EncodeString(.GetString(7)))
               If Not .IsDBNull(8) Then objMDGroupe.UseInReport = SetBooleanFromChar(EncodeString(.GetString(8)))

           End With

           Return objMDGroupe

       End Function

   End Class
