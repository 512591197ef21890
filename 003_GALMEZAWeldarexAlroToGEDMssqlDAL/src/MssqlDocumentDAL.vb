Imports System.Configuration
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

''' <summary>
''' SQL Server data access for documents, an OBJET row plus a FICHIER row with the same id, and
''' for their versions, an OBJET row plus a VERSIONFICHIER row. Without MARS a connection runs
''' one command at a time, so every reader is read out and closed before the objects it names
''' are loaded or changed.
''' </summary>
Public Class MssqlDocumentDAL
    Inherits MssqlObjetDAL
    Implements IDocumentDAL

#Region "Variables privées"

    ''' <summary>
    ''' The {0} slot takes the method name, and each catch appends ex.Message after the formatted
    ''' text. For example, String.Format(ERRORMESSAGE, "SaveDocument") names the 'SaveDocument'
    ''' command, and the inner exception's message follows it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Shared by every instance. Each catch logs through it before wrapping the error in a
    ''' DALException, except where an existing DALException is rethrown unchanged.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' CreateDocumentObjectFromDataReader reads these columns by position.
    ''' </summary>
    Private Const SQLDOCUMENTCOLUMNS As String = "objet.id, verrouFlag, verrouillePar, verrouilleLe, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr, microsoft365file, microsoft365id, oldmicrosoft365id, azurestoragefile, nolienged"
    ''' <summary>
    ''' The inner join leaves out any OBJET row that has no FICHIER row. Callers append their own
    ''' WHERE clause, and Fetch365Document and GetFichiers365Supprimes filter on FICHIER columns
    ''' instead of the id.
    ''' </summary>
    Private Const SQLFETCHDOCUMENT As String = "SELECT " & SQLDOCUMENTCOLUMNS & " FROM objet INNER JOIN fichier ON objet.id = fichier.objetid"

    ''' <summary>
    ''' CreateVersionFichierObjectFromDataReader reads these columns by position.
    ''' </summary>
    Private Const SQLVERSIONCOLUMNS As String = "objet.id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, fichierID, rawDataID, numeroVersion, typeContenu, tailleFichier, nomFichier, verrouille, nomfichierunique, checksum, miniatureID, nomminiatureunique, resolutiongenerated, urlmicrosoft365"
    ''' <summary>
    ''' The FROM part is kept apart from the column list so FetchVersionFichierCourrante can put TOP
    ''' 1 between SELECT and the columns and still reuse both pieces.
    ''' </summary>
    Private Const SQLFROMVERSIONFICHIER As String = " FROM objet INNER JOIN versionFichier ON objet.id = versionFichier.objetid"
    ''' <summary>
    ''' The inner join limits results to OBJET rows that have a VERSIONFICHIER row. Both the
    ''' single-version fetches and the list fetches append their filters to this text.
    ''' </summary>
    Private Const SQLFETCHVERSIONFICHIER As String = "SELECT " & SQLVERSIONCOLUMNS & SQLFROMVERSIONFICHIER

    ''' <summary>
    ''' The document's version limit: its countversion, or the convention's maxversion when
    ''' that is 0 or NULL.
    ''' </summary>
    Private Const SQLMAXVERSIONS As String = "SELECT ISNULL(NULLIF(fichier.countversion, 0), convention.maxversion) FROM fichier INNER JOIN objet ON objet.id = fichier.objetid INNER JOIN convention ON convention.objetid = objet.idconvention WHERE fichier.objetid = @documentID"

    ''' <summary>
    ''' Every command in this class is built on this connection, so each one shares the session's
    ''' connection. Once BindToTransaction has run, a command also shares the session's transaction.
    ''' DirectCast raises InvalidCastException if Session.Connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Document"

    ''' <summary>
    ''' Récupére les informations relatives d'un objet Document
    ''' </summary>
    ''' <param name="documentID">Identifiant unique du document à récupérer</param>
    ''' <param name="loadAllInfos">Flag pour charger toutes les informations à propos du document ou pas</param>
    Public Function FetchDocument(ByVal documentID As Long, ByVal loadAllInfos As Boolean, ByVal getVersionCourante As Boolean) As Fichier Implements IDocumentDAL.FetchDocument
        ' ReadObjets disposes this command, so it is not disposed here.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDOCUMENT & " WHERE objet.id = @documentID", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, documentID)

        ' ReadObjets binds the command to the session's transaction and maps each row by column
        ' position. Because loadAllInfos is passed through, FetchObjet runs on each result only
        ' when the caller asks for it.
        Dim documents As List(Of Fichier) = ReadObjets(cmd, AddressOf CreateDocumentObjectFromDataReader, loadAllInfos, "FetchDocument")
        ' A missing id raises RecordInexistantException rather than a DALException. A caller can
        ' therefore tell "no such document" apart from a failed query, which ReadObjets reports as
        ' a DALException.
        If documents.Count = 0 Then
            Throw New RecordInexistantException("There is no record in the data source that corresponds to document ID #" & documentID)
        End If

        ' When getVersionCourante is False, VersionCourrante is left as the new Fichier set it and
        ' no version query is run.
        If getVersionCourante Then
            ' A document with no live version is returned without one.
            Try
                ' loadAllInfos is passed through so the version's OBJET part is loaded exactly
                ' when the document's is. False for findNotGeneratedResolution means any live
                ' version can be the current one, whatever its resolutiongenerated.
                documents(0).VersionCourrante = FetchVersionFichierCourrante(documentID, loadAllInfos, False)
            Catch ex As Exception
            End Try
        End If
        ' Only the first row is used. The filter is on objet.id, so at most one document is
        ' expected.
        Return documents(0)
    End Function

    ''' <summary>
    ''' Crée un objet Document
    ''' </summary>
    ''' <param name="newDocument">Objet Document à créer</param>
    Public Function SaveDocument(ByVal newDocument As Fichier) As Fichier Implements IDocumentDAL.SaveDocument
        ' bInTransaction is True only when this method opened the transaction itself. Then, and
        ' only then, it commits or rolls back. Under a caller's transaction, the caller decides
        ' the outcome and this method only runs its commands inside it.
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            'On sauvegarde les informations communes à tous les objets de la GED
            SaveObjet(newDocument)

            ' A document with no date takes its creation date.
            If newDocument.DateDuDocument = DateTime.MinValue Then
                ' The FICHIER row written below takes its id and this date from newDocument as it
                ' stands after SaveObjet has run.
                newDocument.DateDuDocument = newDocument.CreerLe
            End If

            ' The lock columns verrouFlag, verrouillePar and verrouilleLe are not part of this
            ' insert or of UpdateDocument. Within this class only SetDocumentLock writes them, so
            ' saving or updating a document never changes its lock.
            cmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO fichier (objetid, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr, microsoft365file, microsoft365id, oldmicrosoft365id, azurestoragefile, nolienged)" &
                                                     " VALUES (@documentID, @brouillonFlag, @dateDuDocument, @bypasssecurity, @countversion, @dynamicform, @usingocr, @microsoft365file, @microsoft365id, @oldmicrosoft365id, @azurestoragefile, @nolienged)", DataSourceConnection)
            ' Enlists the command in the session's current transaction, whether this method opened
            ' it or a caller did.
            Session.BindToTransaction(cmd)
            ' Supplies all twelve parameters under the same names UpdateDocument uses, so both
            ' statements share one parameter builder.
            AddDocumentParams(cmd, newDocument)
            cmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The rollback comes before logging and wrapping, so a caller catching the
            ' DALException finds the transaction already undone when this method owned it.
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveDocument") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        ' The same instance is returned, with DateDuDocument filled from CreerLe when it was
        ' unset.
        Return newDocument
    End Function

    ''' <summary>
    ''' Met à jour un objet Document
    ''' </summary>
    ''' <param name="objDocument">objet document à mettre à jour</param>
    Public Sub UpdateDocument(ByVal objDocument As Fichier) Implements IDocumentDAL.UpdateDocument
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' On Met à jour les informations relatives à l'entité GEDObjet
            UpdateObjet(objDocument, True, True)

            ' Every FICHIER column except objetid and the three lock columns is rewritten from
            ' objDocument. Values the caller left at their defaults therefore overwrite the stored
            ' ones.
            cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE fichier SET brouillonFlag = @brouillonFlag, dateDuDocument = @dateDuDocument, bypasssecurity = @bypasssecurity," &
                                                     " countversion = @countversion, dynamicform = @dynamicform, usingocr = @usingocr, microsoft365file = @microsoft365file," &
                                                     " microsoft365id = @microsoft365id, oldmicrosoft365id = @oldmicrosoft365id, azurestoragefile = @azurestoragefile, nolienged = @nolienged" &
                                                     " WHERE objetid = @documentID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            AddDocumentParams(cmd, objDocument)
            ' The affected-row count is not examined.
            cmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDocument") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Supprime un objet Document : ses versions puis le document vont à la corbeille, dans la
    ''' même transaction.
    ''' </summary>
    Public Sub DeleteDocument(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteDocument
        Dim bInTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' With an empty orderBy, the version ids come back in whatever order the server
            ' returns them, deleted versions included. GetVersionIds has read them all and closed
            ' its reader before the loop starts removing anything.
            For Each versionID As Long In GetVersionIds(obj.ID, String.Empty)
                ' Each version is reloaded by id through the session before being handed to
                ' DeleteVersionFichier, which opens no transaction of its own and so runs inside
                ' this one.
                DeleteVersionFichier(ObjetSysteme.GetObjetSimple(versionID, Session))
            Next
            ' The document's OBJET row goes last, after all of its versions.
            DeleteObjet(obj)

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As DALException
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocument") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Suppression physique d'un objet Document. Its versions refer to it, so they go first.
    ''' </summary>
    Public Sub DeleteDocumentPermanently(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteDocumentPermanently
        Dim bInTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Each nested DeleteVersionFichierPermanently checks TransactionState. When this
            ' method opened the transaction, the nested call leaves commit and rollback to this
            ' method, so a later failure here also undoes the version rows it removed.
            For Each versionID As Long In GetVersionIds(obj.ID, String.Empty)
                DeleteVersionFichierPermanently(ObjetSysteme.GetObjetSimple(versionID, Session))
            Next

            ' Only the first entry of the reference list is deleted.
            Dim objetRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            ' All three conditions guard the index: no list, an empty list and a Nothing first
            ' entry all skip the delete.
            If objetRefList IsNot Nothing AndAlso objetRefList.Count > 0 AndAlso objetRefList(0) IsNot Nothing Then
                objetRefList(0).Delete(Session)
            End If

            ' A council session whose minutes are this document no longer refers to it.
            Dim councilSessionDAL As ICouncilSessionDAL = CType(Factory.GetDAL(Session, "CouncilSession"), ICouncilSessionDAL)
            ' Obtained through the factory with the same Session, so the lookup and the Save below
            ' run on this connection and transaction.
            Dim council As CouncilSession = councilSessionDAL.GetCouncilByIdObjectMinutes(obj.ID)
            If council IsNot Nothing Then
                ' 0 stands for "no minutes document". The council session is saved before the
                ' OBJET row it pointed to is removed.
                council.IdObjectMinutes = 0
                councilSessionDAL.Save(council)
            End If

            ' Runs only after every version row, the reference entry and the council link are
            ' gone.
            DeleteObjetPermanently(obj)

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocumentPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocumentPermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restaure un objet Document marqué supprimé, with its most recent versions (highest
    ''' objetID first) up to the document's CountVersion, or the convention's nbVersionMax when
    ''' that is 0.
    ''' </summary>
    Public Sub RestoreDocument(ByVal obj As GEDObjet) Implements IDocumentDAL.RestoreDocument
        Dim bInTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The document's own OBJET row is restored before its versions are counted and
            ' restored.
            RestoreObjet(obj)

            ' False, False reads only the FICHIER columns, without the OBJET part or a current
            ' version, since only CountVersion is needed. A missing FICHIER row throws
            ' RecordInexistantException, which the catch below wraps after rolling back.
            Dim countVersion As Integer = FetchDocument(obj.ID, False, False).CountVersion
            If countVersion = 0 Then
                countVersion = Convention.GetConvention(obj.IdConvention, Session).nbVersionMax
            End If

            ' The ids are all read first, then Take keeps the first countVersion of them. For
            ' example, with version ids 101, 105 and 110 and countVersion 2, the ids 110 and 105
            ' are restored and 101 stays deleted. A count of 0 or less restores none.
            For Each versionID As Long In GetVersionIds(obj.ID, " ORDER BY objetID DESC").Take(countVersion)
                RestoreObjet(ObjetSysteme.GetObjetSimple(versionID, Session))
            Next

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDocument") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to SetDocumentLock, which writes the flag, the user and the current time in one
    ''' UPDATE.
    ''' </summary>
    Public Sub LockDocument(ByVal documentID As Long, ByVal userName As String) Implements IDocumentDAL.LockDocument
        SetDocumentLock(documentID, True, userName, "LockDocument")
    End Sub

    Public Sub UnlockDocument(ByVal documentID As Long) Implements IDocumentDAL.UnlockDocument
        ' Nothing for the user becomes NULL in verrouillePar. The lock date is still rewritten
        ' with the current time.
        SetDocumentLock(documentID, False, Nothing, "UnlockDocument")
    End Sub

    ''' <summary>
    ''' Counts non-deleted documents (type 2) of the administrative unit whose title is the given
    ''' title or the file name; an empty title falls back to the file name.
    ''' </summary>
    Public Function CheckDuplicateFile(ByVal TitreFichier As String, ByVal IdUniteAdmin As Long, ByVal NomFichier As String) As Integer Implements IDocumentDAL.CheckDuplicateFile
        Dim cmd As SqlCommand = Nothing
        ' After this fallback an empty title and the file name are the same value. For example, a
        ' title of "" with file "a.pdf" makes the query test titre IN ('a.pdf', 'a.pdf').
        If String.IsNullOrEmpty(TitreFichier) Then
            TitreFichier = NomFichier
        End If

        Try
            ' This query has no join to FICHIER; the type = 2 test alone selects the documents.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM objet WHERE type = 2 AND supprime <> 'O' AND titre IN (@TitreFichier, @NomFichier) AND iduniteadministrative = @IdUniteAdmin", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "TitreFichier", SqlDbType.VarChar, TitreFichier)
            MssqlCommun.AddParamToCommand(cmd, "NomFichier", SqlDbType.VarChar, NomFichier)
            MssqlCommun.AddParamToCommand(cmd, "IdUniteAdmin", SqlDbType.BigInt, IdUniteAdmin)
            ' COUNT(*) always returns one row, so ExecuteScalar is never Nothing here and the
            ' result is 0 when nothing matches.
            Return CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CheckDuplicateFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CheckDuplicateFile") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The documents marked dynamicform = '1' in the tree below idFolder. With
    ''' includeQueryForDynamicForm, only those present in CSP_DYNAMICFORM (or only those absent,
    ''' when hasAssociatedWithDynamicForm is False).
    ''' </summary>
    Public Function GetAllDynamicForms(ByVal idFolder As Long, ByVal includeQueryForDynamicForm As Boolean, ByVal hasAssociatedWithDynamicForm As Boolean) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetAllDynamicForms
        Dim cmd As SqlCommand = Nothing
        Try
            ' The anchor takes only the folder's id, so the tree is walked without regard to
            ' convention. SqlDocumentsBelow ends in a WHERE clause, so this text and the optional
            ' filter are added with AND.
            cmd = MssqlCommun.CreateMssqlTextCommand(SqlDocumentsBelow("id = @idFolder") & " AND fichier.dynamicform = '1'", DataSourceConnection)
            MssqlCommun.AddParamToCommand(cmd, "idFolder", SqlDbType.BigInt, idFolder)
            If includeQueryForDynamicForm Then
                ' For example, with includeQueryForDynamicForm True and
                ' hasAssociatedWithDynamicForm False, the query gains " AND id NOT IN (SELECT
                ' objectid FROM CSP_DYNAMICFORM)", where id is the recursive query's column.
                cmd.CommandText &= If(hasAssociatedWithDynamicForm, " AND id IN", " AND id NOT IN") & " (SELECT objectid FROM CSP_DYNAMICFORM)"
            End If
            ' ORDER BY has to close the statement, so it is appended after every optional filter.
            cmd.CommandText &= " ORDER BY id"
            ' LoadFichiers reads the ids, closes its reader and only then loads each Fichier. The
            ' command itself is disposed by the Finally below.
            Return LoadFichiers(cmd)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDynamicForms'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllDynamicForms") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The most recent non-deleted document (type 2) directly under idParent that has a version
    ''' named fileName (compared with the lower-cased name), with its current version; an empty
    ''' Fichier (ID 0) when there is none.
    ''' </summary>
    Public Function FetchDocumentByFileName(ByVal fileName As String, ByVal idParent As Long, ByVal idConvention As Long) As Fichier Implements IDocumentDAL.FetchDocumentByFileName
        ' The inner join on versionFichier means a document with no version row is never found.
        ' Only the column side is lower-cased, so fileName goes to the server exactly as the
        ' caller passed it.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT TOP 1 " & SQLDOCUMENTCOLUMNS & " FROM objet INNER JOIN fichier ON objet.id = fichier.objetid" &
                                                                   " INNER JOIN versionFichier ON fichier.objetid = versionFichier.fichierid" &
                                                                   " WHERE objet.idparent = @idParent AND objet.idconvention = @idConvention AND objet.type = 2 AND objet.supprime <> 'O'" &
                                                                   " AND LOWER(versionFichier.nomfichier) = @fileName ORDER BY objet.creele DESC", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, idParent)
        MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, idConvention)
        MssqlCommun.AddParamToCommand(cmd, "fileName", SqlDbType.VarChar, fileName)

        ' loadAllInfos is True here, so the OBJET part of the matched document is always loaded.
        Dim documents As List(Of Fichier) = ReadObjets(cmd, AddressOf CreateDocumentObjectFromDataReader, True, "FetchDocumentByFileName")
        If documents.Count = 0 Then
            ' An empty Fichier, not an exception, signals that no document matched.
            Return New Fichier
        End If
        ' Unlike FetchDocument, there is no Try around this call. A document whose matching
        ' version name belongs only to deleted versions still passes the join above, and here it
        ' raises RecordInexistantException to the caller.
        documents(0).VersionCourrante = FetchVersionFichierCourrante(documents(0).ID, True, False)
        Return documents(0)
    End Function

    ''' <summary>
    ''' Retourne la liste des fichiers d'un dossier : the non-deleted documents directly under
    ''' idFolder, or with recursiveInSubFolders those of the whole tree below it.
    ''' </summary>
    Public Function GetFilesListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetFilesListFromFolder
        Dim cmd As SqlCommand = Nothing
        Try
            ' Only the root row must match the convention. Its descendants are followed through
            ' idparent whatever their convention, and the result can include types 3 and 13, not
            ' only 2.
            If recursiveInSubFolders Then
                cmd = MssqlCommun.CreateMssqlTextCommand(SqlDocumentsBelow("idconvention = @idconvention AND id = @idFolder"), DataSourceConnection)
            Else
                ' The non-recursive branch keeps only type 2 objects whose parent is idFolder
                ' itself.
                cmd = MssqlCommun.CreateMssqlTextCommand("SELECT objet.id FROM objet INNER JOIN fichier ON objet.id = fichier.objetid WHERE objet.idconvention = @idconvention AND objet.idparent = @idFolder AND objet.type = 2 AND objet.supprime <> 'O'", DataSourceConnection)
            End If
            ' Both branches use the same parameter names, so the parameters are added once after
            ' either command is built.
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmd, "idFolder", SqlDbType.BigInt, idFolder)
            If excludeDynamicForms Then
                ' Both query texts expose FICHIER under the name fichier, so the same condition
                ' works after either branch.
                cmd.CommandText &= " AND fichier.dynamicform <> '1'"
            End If
            ' In both queries, id refers to the object's id, so results come back in id order.
            cmd.CommandText &= " ORDER BY id"
            Return LoadFichiers(cmd)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFilesListFromFolder'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolder") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The non-deleted documents directly under idFolder, for the mass export. unitAdm > 0 keeps
    ''' that administrative unit and -1 those with none; etat other than "-1" keeps the documents
    ''' whose CALENDRIER row has that state.
    ''' </summary>
    Public Function GetFilesListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean, ByVal unitAdm As Long, ByVal etat As String) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetFilesListFromFolderExportMassif
        Dim cmd As SqlCommand = Nothing
        Try
            ' The LEFT OUTER JOIN keeps documents that have no calendrier row, as long as no state
            ' filter is added.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT objet.id FROM objet INNER JOIN fichier ON objet.id = fichier.objetid LEFT OUTER JOIN calendrier ON calendrier.idobjet = objet.id" &
                                                     " WHERE objet.idconvention = @idconvention AND objet.idparent = @idFolder AND objet.type = 2 AND objet.supprime <> 'O'", DataSourceConnection)
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmd, "idFolder", SqlDbType.BigInt, idFolder)
            ' Only values above 0 and exactly -1 filter on the unit. For example, unitAdm = 0 or
            ' -5 adds nothing and returns documents of every unit.
            If unitAdm > 0 Then
                cmd.CommandText &= " AND objet.iduniteadministrative = @iduniteadministrative"
                MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, unitAdm)
            ElseIf unitAdm = -1 Then
                cmd.CommandText &= " AND objet.iduniteadministrative IS NULL"
            End If
            ' "-1" disables the state filter. With any other value, a document with no calendrier
            ' row has a NULL etat and fails the equality, so the outer join then behaves like an
            ' inner one.
            If etat <> "-1" Then
                cmd.CommandText &= " AND calendrier.etat = @etat"
                MssqlCommun.AddParamToCommand(cmd, "etat", SqlDbType.VarChar, etat)
            End If
            ' The filters are added with AND after the base WHERE, and the ordering is added last.
            cmd.CommandText &= " ORDER BY objet.id"
            Return LoadFichiers(cmd)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFilesListFromFolderExportMassif'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolderExportMassif") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The non-deleted documents of the convention matching valueToSearch by searchType (TITLE,
    ''' METADATA, OBJECTID, CLASSIFICATION or LOCK, any case; another type adds no filter),
    ''' directly under fromFolderId when it is above 0. Text is compared without regard to case
    ''' or accents.
    ''' </summary>
    Public Function GetListOfFilesBy(ByVal idConvention As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetListOfFilesBy
        Dim cmd As SqlCommand = Nothing
        ' The joins go into the command text and the conditions into this string. It is kept
        ' separate so that joins added later still end up before the WHERE.
        Dim where As String = " WHERE objet.idconvention = @idconv AND objet.type = 2 AND objet.supprime <> 'O'"
        Try
            ' Joins go into the command text, conditions into where, which comes last.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT objet.id FROM objet", DataSourceConnection)
            MssqlCommun.AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)

            ' A Nothing searchType fails on ToUpper inside the Try and comes out as a
            ' DALException. An unknown type adds neither a join nor a condition.
            Select Case searchType.ToUpper
                Case "TITLE"
                    where &= " AND objet.TITREUPPER = @title COLLATE French_CI_AI"
                    ' The value is upper-cased to match the stored TITREUPPER column. The
                    ' accent-insensitive collation then also lets "ÉTÉ" match "ETE".
                    MssqlCommun.AddParamToCommand(cmd, "title", SqlDbType.VarChar, valueToSearch.ToUpper)
                Case "METADATA"
                    ' Only objects that have at least one metadata instance get through this inner
                    ' join. Both the metadata title and its value must match.
                    cmd.CommandText &= " INNER JOIN GED_INSTANCEMETADONNEE ON objet.id = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE"
                    where &= " AND GED_INSTANCEMETADONNEE.TITREUPPER = @metaTitle COLLATE French_CI_AI AND GED_INSTANCEMETADONNEE.VALEURUPPER = @metavalue COLLATE French_CI_AI"
                    MssqlCommun.AddParamToCommand(cmd, "metaTitle", SqlDbType.VarChar, metaName.ToUpper)
                    MssqlCommun.AddParamToCommand(cmd, "metavalue", SqlDbType.VarChar, valueToSearch.ToUpper)
                Case "OBJECTID"
                    where &= " AND objet.id = @id"
                    ' A value that is not a whole number makes Long.Parse throw inside the Try,
                    ' which surfaces as a DALException.
                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, Long.Parse(valueToSearch))
                Case "CLASSIFICATION"
                    ' Goes from the object to its CALENDRIER row and then to its classification
                    ' code. Objects with no calendar or no code are dropped by the inner joins.
                    cmd.CommandText &= " INNER JOIN CALENDRIER ON objet.id = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID"
                    where &= " AND UPPER(CODECLASSIFICATION.CODE) = @codeClass COLLATE French_CI_AI"
                    MssqlCommun.AddParamToCommand(cmd, "codeClass", SqlDbType.VarChar, valueToSearch.ToUpper)
                Case "LOCK"
                    ' Compared with the stored lock flag, so callers pass its stored form.
                    cmd.CommandText &= " INNER JOIN FICHIER ON objet.id = FICHIER.OBJETID"
                    where &= " AND FICHIER.VERROUFLAG = @verrouflag"
                    ' The value is upper-cased like the other searches before it is compared with
                    ' the stored flag.
                    MssqlCommun.AddParamToCommand(cmd, "verrouflag", SqlDbType.VarChar, valueToSearch.ToUpper)
            End Select

            ' 0 or any negative id searches the whole convention. A positive id keeps only the
            ' folder's direct children, not its subfolders.
            If fromFolderId > 0 Then
                where &= " AND objet.idparent = @idParent"
                MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, fromFolderId)
            End If

            ' The order is joins, then the WHERE conditions, then the ordering. For a METADATA
            ' search in folder 7, the text reads "SELECT objet.id FROM objet INNER JOIN
            ' GED_INSTANCEMETADONNEE ON … WHERE objet.idconvention = @idconv … AND objet.idparent
            ' = @idParent ORDER BY objet.id".
            cmd.CommandText &= where & " ORDER BY objet.id"
            Return LoadFichiers(cmd)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFilesBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFilesBy") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cette méthode sert à avoir la séquence d'un fichier dupliqué : "Titre(#id) " of the
    ''' non-deleted object, other than idNotToSearch, whose version of highest number has this
    ''' checksum; "" when there is none.
    ''' </summary>
    Public Function GetDuplicateFileSequence(ByVal checkSum As String, ByVal idNotToSearch As Long) As String Implements IDocumentDAL.GetDuplicateFileSequence
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim fileList As String = String.Empty
        Try
            ' objet here is the document, since versionFichier.fichierid points to it, so supprime
            ' is the document's flag and deleted versions still count. The inner join on
            ' convention drops documents whose convention row is missing.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT TOP 1 objet.id, objet.titre FROM objet INNER JOIN versionFichier ON versionFichier.fichierid = objet.id" &
                                                     " INNER JOIN convention ON objet.idconvention = convention.objetid" &
                                                     " WHERE objet.id <> @idNotToSearch AND objet.supprime <> 'O' AND versionFichier.checksum = @checksum ORDER BY versionFichier.numeroVersion DESC", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "checksum", SqlDbType.VarChar, checkSum)
            MssqlCommun.AddParamToCommand(cmd, "idNotToSearch", SqlDbType.BigInt, idNotToSearch)
            ' SingleRow is enough because the query returns TOP 1.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                ' For example, title "Plan" and id 42 give "Plan(#42) ", with a trailing space. A
                ' NULL title makes GetString throw, which surfaces as a DALException.
                fileList = EncodeString(reader.GetString(1)) & "(#" & reader.GetInt64(0) & ") "
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDuplicateFileSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDuplicateFileSequence") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        ' Stays String.Empty when the reader had no row.
        Return fileList
    End Function

    ''' <summary>
    ''' Les fichiers Microsoft 365 marqués supprimés.
    ''' </summary>
    Public Function GetFichiers365Supprimes() As List(Of Fichier) Implements IDocumentDAL.GetFichiers365Supprimes
        ' Selects deleted documents flagged as Microsoft 365 files across all conventions, without
        ' their versions.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDOCUMENT & " WHERE objet.supprime = 'O' AND fichier.microsoft365file = '1'", DataSourceConnection)
        ' loadAllInfos is True, so each document's OBJET part is loaded after the reader is
        ' closed.
        Return ReadObjets(cmd, AddressOf CreateDocumentObjectFromDataReader, True, "GetFichiers365Supprimes")
    End Function

    ''' <summary>
    ''' Like FetchDocument, by the Microsoft 365 identifier; the first row when several share it.
    ''' </summary>
    Public Function Fetch365Document(ByVal microsoft365ID As String, ByVal loadAllInfos As Boolean, ByVal getVersionCourante As Boolean) As Fichier Implements IDocumentDAL.Fetch365Document
        ' The id is matched exactly as passed.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDOCUMENT & " WHERE fichier.microsoft365id = @microsoft365ID", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "microsoft365ID", SqlDbType.VarChar, microsoft365ID)

        Dim documents As List(Of Fichier) = ReadObjets(cmd, AddressOf CreateDocumentObjectFromDataReader, loadAllInfos, "Fetch365Document")
        If documents.Count = 0 Then
            ' The message names the Microsoft 365 id rather than a numeric document id.
            Throw New RecordInexistantException("There is no record in the data source that corresponds to microsoft ID #" & microsoft365ID)
        End If

        If getVersionCourante Then
            Try
                ' Uses the document id read from the row, since the version query needs the
                ' numeric id rather than the Microsoft 365 one.
                documents(0).VersionCourrante = FetchVersionFichierCourrante(documents(0).ID, loadAllInfos, False)
            Catch ex As Exception
            End Try
        End If
        Return documents(0)
    End Function

#End Region

#Region "VersionFichier"

    ''' <summary>
    ''' Récupére les informations relatives d'un objet VersionFichier
    ''' </summary>
    Public Function FetchVersionFichier(ByVal versionFichierID As Long, Optional ByVal loadAllInfos As Boolean = True) As VersionFichier Implements IDocumentDAL.FetchVersionFichier
        ' The id is the version's own object id, not the document's.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHVERSIONFICHIER & " WHERE objet.id = @versionFichierID", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "versionFichierID", SqlDbType.BigInt, versionFichierID)

        ' A missing or failed read is handled inside ReadObjets. Here only the empty case is
        ' turned into RecordInexistantException.
        Dim versions As List(Of VersionFichier) = ReadObjets(cmd, AddressOf CreateVersionFichierObjectFromDataReader, loadAllInfos, "FetchVersionFichier")
        If versions.Count = 0 Then
            Throw New RecordInexistantException("There is no record in the data source that corresponds to versionFichier ID #" & versionFichierID)
        End If
        Return versions(0)
    End Function

    ''' <summary>
    ''' The non-deleted version of highest number; with findNotGeneratedResolution, among those
    ''' whose resolutiongenerated is NULL or '0'. RecordInexistantException when there is none.
    ''' </summary>
    Public Function FetchVersionFichierCourrante(ByVal fichierId As Long, ByVal loadAllInfos As Boolean, ByVal findNotGeneratedResolution As Boolean) As VersionFichier Implements IDocumentDAL.FetchVersionFichierCourrante
        ' Only supprime = 'N' counts as live here, whereas most other queries exclude 'O'. A row
        ' whose flag is NULL or another value fails both tests.
        Dim strSQL As String = "SELECT TOP 1 " & SQLVERSIONCOLUMNS & SQLFROMVERSIONFICHIER & " WHERE fichierID = @fichierId AND supprime = 'N'"
        If findNotGeneratedResolution Then
            ' The parentheses keep the OR from escaping the fichierID and supprime conditions.
            strSQL &= " AND (resolutiongenerated IS NULL OR resolutiongenerated = '0')"
        End If
        ' TOP 1 with a descending version number picks the highest number. For example, among live
        ' versions 1, 2 and 4, version 4 is current even if 3 was deleted.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(strSQL & " ORDER BY numeroVersion DESC", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "fichierId", SqlDbType.BigInt, fichierId)

        Dim versions As List(Of VersionFichier) = ReadObjets(cmd, AddressOf CreateVersionFichierObjectFromDataReader, loadAllInfos, "FetchVersionFichierCourrante")
        If versions.Count = 0 Then
            ' Logged here before throwing, so even callers that swallow the exception, like
            ' FetchDocument, leave a trace in the log.
            m_logger.Error("There is no record in the data source that corresponds to versionFichier ID #" & fichierId)
            Throw New RecordInexistantException("There is no record in the data source that corresponds to versionFichier ID #" & fichierId)
        End If
        Return versions(0)
    End Function

    ''' <summary>
    ''' Crée un objet VersionFichier. Its number is the document's highest version number plus
    ''' one, deleted versions included, or 1 for the first version.
    ''' </summary>
    Public Function SaveVersionFichier(ByVal newVersionFichier As VersionFichier) As VersionFichier Implements IDocumentDAL.SaveVersionFichier
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The OBJET row is saved first. The VERSIONFICHIER row below takes @ID from
            ' newVersionFichier as it stands afterwards.
            SaveObjet(newVersionFichier)

            ' The number is computed inside the INSERT itself. An aggregate without GROUP BY
            ' always yields one row, so exactly one row is inserted. With no versions yet, MAX is
            ' NULL and ISNULL gives 1; with numbers 1, 2 and 5 the new version gets 6.
            cmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO versionFichier (objetid, fichierid, rawdataid, numeroversion, typecontenu, taillefichier, nomfichier, verrouille, nomfichierunique, checksum, miniatureid, nomminiatureunique, resolutiongenerated, urlmicrosoft365)" &
                                                     " SELECT @ID, @IDFichier, @IDRawData, ISNULL(MAX(numeroVersion) + 1, 1), @ContentType, @TailleOctet, @nomfichier, @verrouille, @NomFichierUnique, @CheckSum, @MiniatureID, @NomMiniatureUnique, @resolutiongenerated, @urlmicrosoft365" &
                                                     " FROM versionFichier WHERE fichierID = @IDFichier", DataSourceConnection)
            Session.BindToTransaction(cmd)
            With newVersionFichier
                ' @IDFichier appears twice in the statement, as the value inserted and in the
                ' WHERE, but one parameter serves both.
                MssqlCommun.AddParamToCommand(cmd, "IDFichier", SqlDbType.BigInt, .IdFichier)
                ' 0 means no dataFichier row: the content is then the file NomFichierUnique.
                MssqlCommun.AddParamToCommand(cmd, "IDRawData", SqlDbType.BigInt, If(.IdRawData = 0, DBNull.Value, CObj(.IdRawData)))
                MssqlCommun.AddParamToCommand(cmd, "ContentType", SqlDbType.VarChar, .ContentType)
                MssqlCommun.AddParamToCommand(cmd, "TailleOctet", SqlDbType.BigInt, .TailleOctet)
                MssqlCommun.AddParamToCommand(cmd, "NomFichierUnique", SqlDbType.VarChar, If(String.IsNullOrEmpty(.NomFichierUnique), DBNull.Value, CObj(.NomFichierUnique)))
            End With
            ' Adds @ID and the remaining shared columns. Parameters are bound by name, so the
            ' order in which they are added does not matter.
            AddVersionParams(cmd, newVersionFichier)
            cmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveVersionFichier") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        ' The number computed by the database is not read back, so the returned object's
        ' NumeroVersion holds whatever it held before the insert.
        Return newVersionFichier
    End Function

    ''' <summary>
    ''' Met à jour un objet VersionFichier. Its data, number, content type and size stay as
    ''' SaveVersionFichier wrote them.
    ''' </summary>
    Public Sub UpdateVersionFichier(ByVal objVersionFichier As VersionFichier) Implements IDocumentDAL.UpdateVersionFichier
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The caller's UpdateModifieLe flag is passed on to UpdateObjet rather than always
            ' forcing True as UpdateDocument does.
            UpdateObjet(objVersionFichier, objVersionFichier.UpdateModifieLe, True)

            ' Each of the eight parameters AddVersionParams adds is used by this statement.
            cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE versionFichier SET nomfichier = @nomfichier, verrouille = @verrouille, miniatureid = @MiniatureID, nomminiatureunique = @NomMiniatureUnique," &
                                                     " resolutiongenerated = @resolutiongenerated, urlmicrosoft365 = @urlmicrosoft365, checksum = @CheckSum WHERE objetid = @ID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            AddVersionParams(cmd, objVersionFichier)
            cmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateVersionFichier") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Supprime un objet VersionFichier (corbeille)
    ''' </summary>
    Public Sub DeleteVersionFichier(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteVersionFichier
        Try
            ' Opens no transaction of its own, so it runs in the session's current one.
            ' DeleteDocument relies on that when it removes versions in a loop.
            DeleteObjet(obj)
        Catch ex As DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVersionFichier") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Supprime physiquement un objet VersionFichier, then its content and its thumbnail: their
    ''' dataFichier rows, or else their files (the content in Azure storage when the document is
    ''' stored there). Files removed are not brought back by a later rollback.
    ''' </summary>
    Public Sub DeleteVersionFichierPermanently(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteVersionFichierPermanently
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Read first: once the rows are gone, the data ids and file names are lost.
            Dim versionFichier As VersionFichier = FetchVersionFichier(obj.ID, True)

            ' The version's VERSIONFICHIER row is removed before the OBJET row with the same id.
            cmd = MssqlCommun.CreateMssqlTextCommand("DELETE FROM versionFichier WHERE objetid = @versionFichierID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "versionFichierID", SqlDbType.BigInt, obj.ID)
            cmd.ExecuteNonQuery()

            DeleteObjetPermanently(obj)

            ' Reusing the command keeps its Transaction property, so the dataFichier deletes stay
            ' in the same transaction without binding again.
            cmd.CommandText = "DELETE FROM dataFichier WHERE id = @dataID"
            cmd.Parameters.Clear()
            ' The parameter is added even when the id is 0, so the thumbnail step below can just
            ' change its value.
            MssqlCommun.AddParamToCommand(cmd, "dataID", SqlDbType.BigInt, versionFichier.IdRawData)
            ' For example, IdRawData 57 deletes dataFichier row 57. With IdRawData 0 and a unique
            ' name set, the stored file of that name is removed instead; with neither, there is
            ' nothing to remove.
            If versionFichier.IdRawData <> 0 Then
                cmd.ExecuteNonQuery()
            ElseIf Not String.IsNullOrEmpty(versionFichier.NomFichierUnique) Then
                ' The parent document is loaded only to read AzureStorageFile. No reader is open
                ' at this point, so the connection is free for that query.
                If Fichier.GetFichier(versionFichier.IdFichier, Session).AzureStorageFile Then
                    AzureStorageHandler.Instance.DeleteStream(versionFichier.NomFichierUnique)
                Else
                    AlroToUtils.DeleteFileFromDisk(versionFichier.NomFichierUnique)
                End If
            End If

            ' The same command and parameter are reused with the thumbnail's id.
            cmd.Parameters("dataID").Value = versionFichier.IdMiniature
            ' A thumbnail without a dataFichier row is always removed from disk, never from Azure
            ' storage, whatever the document's storage flag.
            If versionFichier.IdMiniature <> 0 Then
                cmd.ExecuteNonQuery()
            ElseIf Not String.IsNullOrEmpty(versionFichier.NomMiniatureUnique) Then
                AlroToUtils.DeleteFileFromDisk(versionFichier.NomMiniatureUnique)
            End If

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As DALException
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVersionFichierPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVersionFichierPermanently") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Like DeleteVersionFichier, it opens no transaction and runs in whatever transaction the
    ''' session holds.
    ''' </summary>
    Public Sub RestoreVersionFichier(ByVal obj As GEDObjet) Implements IDocumentDAL.RestoreVersionFichier
        Try
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreVersionFichier") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' True while the document's version limit exceeds its number of locked versions, deleted
    ''' ones included.
    ''' </summary>
    Public Function CanAddVersionToDocument(ByVal documentID As Long) As Boolean Implements IDocumentDAL.CanAddVersionToDocument
        Dim cmd As SqlCommand = Nothing
        Try
            ' Gives the document's countversion, or the convention's maxversion when that is 0 or
            ' NULL, as one scalar.
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLMAXVERSIONS, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, documentID)
            ' With no row, ExecuteScalar returns Nothing and CInt makes it 0, so the method
            ' returns False. When both limits are NULL, the value is DBNull and CInt throws, which
            ' surfaces as a DALException.
            Dim maxVersions As Integer = CInt(cmd.ExecuteScalar())

            ' The same command and @documentID parameter are reused; only the text changes. For
            ' example, a limit of 5 with 5 locked versions gives False, and with 4 gives True.
            cmd.CommandText = "SELECT COUNT(*) FROM versionFichier WHERE fichierID = @documentID AND verrouille = '1'"
            Return maxVersions > CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanAddVersionToDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanAddVersionToDocument") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when the document has at least two non-deleted versions, one of them unlocked, so
    ''' that the last version is never removed.
    ''' </summary>
    Public Function CanDeleteVersionFromDocument(ByVal documentID As Long) As Boolean Implements IDocumentDAL.CanDeleteVersionFromDocument
        Dim cmd As SqlCommand = Nothing
        Try
            ' Counts live versions by excluding 'O', so a NULL or other flag counts as live here.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM versionFichier INNER JOIN objet ON objet.id = versionFichier.objetid WHERE fichierID = @documentID AND objet.supprime <> 'O'", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, documentID)
            Dim versionsTotales As Integer = CInt(cmd.ExecuteScalar())

            ' Appending to the same text narrows the first count to unlocked versions with the
            ' same parameter. For example, 3 live and 0 unlocked gives False, 2 live and 1
            ' unlocked gives True, and 1 live gives False.
            cmd.CommandText &= " AND versionFichier.verrouille = '0'"
            Dim nonVerrouillees As Integer = CInt(cmd.ExecuteScalar())
            Return versionsTotales > 1 AndAlso nonVerrouillees > 0
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteVersionFromDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteVersionFromDocument") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' When the document has more non-deleted versions than its limit, sends to the recycle bin
    ''' as many of its lowest-numbered unlocked versions as exceed it.
    ''' </summary>
    Public Sub DeleteUnneededVersions(ByVal documentID As Long) Implements IDocumentDAL.DeleteUnneededVersions
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim toDelete As New List(Of Long)
        Try
            ' The same limit query as CanAddVersionToDocument. This method opens no transaction,
            ' so each delete below runs in the session's current one, if any.
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLMAXVERSIONS, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, documentID)
            Dim maxVersions As Integer = CInt(cmd.ExecuteScalar())

            ' Here only 'N' counts as live, matching FetchVersionFichierCourrante.
            cmd.CommandText = "SELECT COUNT(*) FROM versionFichier INNER JOIN objet ON objet.id = versionFichier.objetid WHERE fichierID = @documentID AND objet.supprime = 'N'"
            Dim nonSupprimees As Integer = CInt(cmd.ExecuteScalar())

            ' For example, a limit of 3 with 5 live versions asks for the 2 lowest-numbered
            ' unlocked ones. If fewer unlocked versions exist, fewer are removed and the count can
            ' stay above the limit.
            If nonSupprimees > maxVersions Then
                cmd.CommandText = "SELECT TOP (@toDelete) objet.id FROM versionFichier INNER JOIN objet ON objet.id = versionFichier.objetid" &
                                  " WHERE fichierID = @documentID AND objet.supprime = 'N' AND versionFichier.verrouille = '0' ORDER BY numeroVersion"
                ' TOP needs parentheses around a parameter. The value is always positive here
                ' because of the check above.
                MssqlCommun.AddParamToCommand(cmd, "toDelete", SqlDbType.Int, nonSupprimees - maxVersions)
                reader = cmd.ExecuteReader()
                While reader.Read()
                    toDelete.Add(reader.GetInt64(0))
                End While
                reader.Close()
            End If

            For Each versionID As Long In toDelete
                ' Each version is reloaded fully and removed through its own Delete with this
                ' session, after the reader above has been closed.
                FetchVersionFichier(versionID, True).Delete(Session)
            Next
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUnneededVersions'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUnneededVersions") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Récupère la liste des versions d'un document, par date de création ; with
    ''' loadAllVersionFichier the deleted versions too. Nothing when there is none.
    ''' </summary>
    Public Function FetchListeVersionsFichier(ByVal idFichier As Long, Optional ByVal loadAllVersionFichier As Boolean = False) As VersionFichierList Implements IDocumentDAL.FetchListeVersionsFichier
        ' Without loadAllVersionFichier, versions flagged 'O' are left out.
        Dim strSQL As String = SQLFETCHVERSIONFICHIER & " WHERE fichierID = @fichierID"
        If Not loadAllVersionFichier Then
            strSQL &= " AND supprime <> 'O'"
        End If
        ' Ordered by creation date, not by version number.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(strSQL & " ORDER BY creele", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "fichierID", SqlDbType.BigInt, idFichier)
        ' True makes an empty result come back as Nothing, so callers must test for Nothing rather
        ' than for an empty list.
        Return ToVersionFichierList(ReadObjets(cmd, AddressOf CreateVersionFichierObjectFromDataReader, True, "FetchListeVersionsFichier"), True)
    End Function

    ''' <summary>
    ''' Récupère la liste des versions des documents d'une convention, par document et numéro
    ''' de version. Nothing when there is none.
    ''' </summary>
    Public Function FetchAllListeVersionsFichier(ByVal idConvention As Long) As VersionFichierList Implements IDocumentDAL.FetchAllListeVersionsFichier
        ' No supprime filter is applied, so deleted versions of the convention's documents are
        ' included too.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHVERSIONFICHIER & " WHERE objet.idconvention = @idConvention ORDER BY fichierID, numeroVersion", DataSourceConnection)
        MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, idConvention)
        Return ToVersionFichierList(ReadObjets(cmd, AddressOf CreateVersionFichierObjectFromDataReader, True, "FetchAllListeVersionsFichier"), True)
    End Function

    ''' <summary>
    ''' The non-deleted image versions of a convention that have no thumbnail yet. The image
    ''' extensions are jpeg, jpg, bmp, pcx, dib, png, gif, tif and tiff, less those listed (exactly,
    ''' comma-separated) in the setting ExcludeExtensionFromMiniaturisation.
    ''' </summary>
    Public Function FetchListeVersionFichierImage(ByVal conventionId As Long) As VersionFichierList Implements IDocumentDAL.FetchListeVersionFichierImage
        Dim extensions As New List(Of String)({"jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"})
        Dim excluded As String = ConfigurationManager.AppSettings("ExcludeExtensionFromMiniaturisation")
        ' A setting that is missing, empty or only whitespace excludes nothing.
        If Not String.IsNullOrEmpty(excluded) AndAlso excluded.Trim() <> String.Empty Then
            ' The entries are neither trimmed nor case-folded. "png,gif" removes png and gif, but
            ' "png, gif" removes only png, and "PNG" removes nothing.
            Dim excludedList As String() = excluded.Split(","c)
            extensions.RemoveAll(Function(ext) excludedList.Contains(ext))
        End If
        ' With every extension excluded, an empty list is returned without querying. Unlike the
        ' other list fetches here, that is not Nothing.
        If extensions.Count = 0 Then
            Return New VersionFichierList
        End If

        ' The text starts empty because the LIKE conditions and their parameters are built
        ' together in the loop below.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(String.Empty, DataSourceConnection)
        Dim conditions As New List(Of String)
        ' For two extensions this gives "nomfichier LIKE @ext0 OR nomfichier LIKE @ext1", with
        ' values "%.jpeg" and "%.jpg". Each pattern matches only names ending in that extension.
        For i As Integer = 0 To extensions.Count - 1
            conditions.Add("nomfichier LIKE @ext" & i)
            MssqlCommun.AddParamToCommand(cmd, "ext" & i, SqlDbType.VarChar, "%." & extensions(i))
        Next
        ' The OR group is parenthesized so it cannot escape the convention, deletion and thumbnail
        ' conditions.
        cmd.CommandText = SQLFETCHVERSIONFICHIER & " WHERE idconvention = @idConvention AND supprime <> 'O' AND miniatureID IS NULL AND nomminiatureunique IS NULL AND (" & String.Join(" OR ", conditions) & ")"
        MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, conventionId)
        ' False keeps an empty result as an empty list, consistent with the early return above.
        Return ToVersionFichierList(ReadObjets(cmd, AddressOf CreateVersionFichierObjectFromDataReader, True, "FetchListeVersionFichierImage"), False)
    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Lists the objects the command selects, then, with its reader closed, loads their OBJET
    ''' part (FetchObjet) when loadAllInfos is set. The command is disposed.
    ''' </summary>
    Private Function ReadObjets(Of T As GEDObjet)(ByVal cmd As SqlCommand, ByVal create As Func(Of SqlDataReader, T), ByVal loadAllInfos As Boolean, ByVal methodName As String) As List(Of T)
        ' Shared by every single and list fetch: create maps one row into a new object, and
        ' methodName only labels the log entry and the error.
        Dim reader As SqlDataReader = Nothing
        Dim result As New List(Of T)
        Try
            Session.BindToTransaction(cmd)
            reader = cmd.ExecuteReader()
            While reader.Read()
                result.Add(create(reader))
            End While
            ' Closed explicitly before FetchObjet runs, because FetchObjet issues its own commands
            ' on this connection.
            reader.Close()

            If loadAllInfos Then
                For Each objet As T In result
                    FetchObjet(objet)
                Next
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '" & methodName & "'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, methodName) & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            ' The command passed in is always disposed, so a caller must not reuse it after this
            ' call.
            cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' nothingWhenEmpty chooses between Nothing and an empty VersionFichierList for a result with
    ''' no rows. Otherwise the versions are copied in their original order.
    ''' </summary>
    Private Shared Function ToVersionFichierList(ByVal versions As List(Of VersionFichier), ByVal nothingWhenEmpty As Boolean) As VersionFichierList
        If nothingWhenEmpty AndAlso versions.Count = 0 Then
            Return Nothing
        End If
        Dim returnList As New VersionFichierList
        For Each version As VersionFichier In versions
            returnList.Add(version)
        Next
        Return returnList
    End Function

    ''' <summary>
    ''' Loads through Fichier.GetFichier each document whose id is the command's first column,
    ''' once its reader is closed.
    ''' </summary>
    Private Function LoadFichiers(ByVal cmd As SqlCommand) As SortableBindingList(Of Fichier)
        ' There is no catch here: errors propagate to the caller's catch, which logs and wraps
        ' them. The command is not disposed here either, since each caller disposes it in its
        ' Finally.
        Dim reader As SqlDataReader = Nothing
        Dim ids As New List(Of Long)
        Dim fichiers As New SortableBindingList(Of Fichier)
        Try
            Session.BindToTransaction(cmd)
            reader = cmd.ExecuteReader()
            While reader.Read()
                ' The first column must be a bigint id, since GetInt64 does not convert other
                ' types.
                ids.Add(reader.GetInt64(0))
            End While
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        For Each id As Long In ids
            ' Each id triggers its own Fichier.GetFichier load on this session after the reader is
            ' closed. A duplicate id is loaded and added twice.
            fichiers.Add(Fichier.GetFichier(id, Session))
        Next
        Return fichiers
    End Function

    ''' <summary>
    ''' The ids of a document's versions, deleted ones included, orderBy appended.
    ''' </summary>
    Private Function GetVersionIds(ByVal documentID As Long, ByVal orderBy As String) As List(Of Long)
        ' orderBy is concatenated straight into the SQL, so it must start with a space. The
        ' callers here pass String.Empty or " ORDER BY objetID DESC".
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT objetid FROM versionFichier WHERE fichierID = @documentID" & orderBy, DataSourceConnection)
        Dim reader As SqlDataReader = Nothing
        Dim ids As New List(Of Long)
        Try
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, documentID)
            reader = cmd.ExecuteReader()
            While reader.Read()
                ' CLng of GetValue accepts any integer column type, unlike the GetInt64 in
                ' LoadFichiers.
                ids.Add(CLng(reader.GetValue(0)))
            End While
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            ' Unlike LoadFichiers, this helper builds its own command and disposes it itself.
            cmd.Dispose()
        End Try
        Return ids
    End Function

    ''' <summary>
    ''' The ids of the non-deleted objects of type 2, 3 or 13 that have a FICHIER row, in the tree
    ''' whose root is the object anchor selects (the root included), as a query its caller may
    ''' extend with AND conditions and an ORDER BY on id.
    ''' </summary>
    Private Shared Function SqlDocumentsBelow(ByVal anchor As String) As String
        ' The anchor selects the root rows. Each pass of UNION ALL adds the objects whose idparent
        ' is an id already found: for anchor "id = 10", folder 10 brings in 11 (idparent 10),
        ' which brings in 12 (idparent 11). Type and deletion are tested only at the end, so a
        ' deleted folder is still walked. By default SQL Server stops a recursion after 100 levels
        ' with an error.
        Return "WITH ObjParentAndChild (id, type, idparent, supprime) AS (" &
               "SELECT id, type, idparent, supprime FROM objet WHERE " & anchor &
               " UNION ALL SELECT a.id, a.type, a.idparent, a.supprime FROM objet a INNER JOIN ObjParentAndChild b ON a.idparent = b.id) " &
               "SELECT id FROM ObjParentAndChild INNER JOIN fichier ON id = fichier.objetid WHERE type IN (2, 3, 13) AND supprime <> 'O'"
    End Function

    ''' <summary>
    ''' Locks (with the user name) or unlocks a document; the lock date is set to the local time
    ''' either way.
    ''' </summary>
    Private Sub SetDocumentLock(ByVal documentID As Long, ByVal locked As Boolean, ByVal userName As String, ByVal methodName As String)
        ' The ownership of the transaction follows the same pattern as the save and update
        ' methods.
        Dim bInTransaction As Boolean
        Dim cmd As SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE fichier SET verrouflag = @verrouille, verrouillePar = @verrouillePar, verrouilleLe = @verrouilleLe WHERE objetid = @ID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' Locking and unlocking write the same three columns, differing only in the flag and
            ' the user.
            MssqlCommun.AddParamToCommand(cmd, "verrouille", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(locked))
            ' An empty or Nothing user name is stored as NULL, which is what UnlockDocument relies
            ' on.
            MssqlCommun.AddParamToCommand(cmd, "verrouillePar", SqlDbType.VarChar, If(String.IsNullOrEmpty(userName), DBNull.Value, CObj(userName)))
            ' Both locking and unlocking stamp the local server time, not UTC.
            MssqlCommun.AddParamToCommand(cmd, "verrouilleLe", SqlDbType.DateTime, DateTime.Now)
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, documentID)
            cmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction '" & methodName & "'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, methodName) & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The FICHIER columns of SaveDocument and UpdateDocument. Booleans are stored as '1' and
    ''' '0'; empty strings and an unset date (DateTime.MinValue) as NULL.
    ''' </summary>
    Private Shared Sub AddDocumentParams(ByVal cmd As SqlCommand, ByVal document As Fichier)
        With document
            ' The documentID name matches both the INSERT values and the UPDATE's WHERE clause.
            MssqlCommun.AddParamToCommand(cmd, "documentID", SqlDbType.BigInt, .ID)
            MssqlCommun.AddParamToCommand(cmd, "brouillonFlag", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.BrouillonFlag))
            MssqlCommun.AddParamToCommand(cmd, "dateDuDocument", SqlDbType.DateTime, .DateDuDocument)
            MssqlCommun.AddParamToCommand(cmd, "bypasssecurity", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ByPassSecurity))
            ' 0 is stored as it is, and SQLMAXVERSIONS then treats it as "use the convention's
            ' maxversion".
            MssqlCommun.AddParamToCommand(cmd, "countversion", SqlDbType.BigInt, .CountVersion)
            MssqlCommun.AddParamToCommand(cmd, "dynamicform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.DynamicForm))
            MssqlCommun.AddParamToCommand(cmd, "usingocr", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.UtiliseOCR))
            MssqlCommun.AddParamToCommand(cmd, "microsoft365file", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.Microsoft365File))
            MssqlCommun.AddParamToCommand(cmd, "microsoft365id", SqlDbType.VarChar, If(String.IsNullOrEmpty(.Microsoft365ID), DBNull.Value, CObj(.Microsoft365ID)))
            MssqlCommun.AddParamToCommand(cmd, "oldmicrosoft365id", SqlDbType.VarChar, If(String.IsNullOrEmpty(.OldMicrosoft365ID), DBNull.Value, CObj(.OldMicrosoft365ID)))
            MssqlCommun.AddParamToCommand(cmd, "azurestoragefile", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AzureStorageFile))
            MssqlCommun.AddParamToCommand(cmd, "nolienged", SqlDbType.VarChar, If(String.IsNullOrEmpty(.NoLienGED), DBNull.Value, CObj(.NoLienGED)))
        End With
    End Sub

    ''' <summary>
    ''' The VERSIONFICHIER columns of SaveVersionFichier and UpdateVersionFichier. An id of 0 and
    ''' an empty string are stored as NULL, and so is a False resolutiongenerated.
    ''' </summary>
    Private Shared Sub AddVersionParams(ByVal cmd As SqlCommand, ByVal version As VersionFichier)
        With version
            ' @ID is the version's own object id. The INSERT uses it as objetid and the UPDATE in
            ' its WHERE clause.
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, .ID)
            MssqlCommun.AddParamToCommand(cmd, "nomfichier", SqlDbType.VarChar, .NomFichier)
            MssqlCommun.AddParamToCommand(cmd, "verrouille", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.Verrouille))
            MssqlCommun.AddParamToCommand(cmd, "MiniatureID", SqlDbType.BigInt, If(.IdMiniature = 0, DBNull.Value, CObj(.IdMiniature)))
            MssqlCommun.AddParamToCommand(cmd, "NomMiniatureUnique", SqlDbType.VarChar, If(String.IsNullOrEmpty(.NomMiniatureUnique), DBNull.Value, CObj(.NomMiniatureUnique)))
            ' False is stored as NULL rather than '0'. FetchVersionFichierCourrante's "IS NULL OR
            ' = '0'" test accepts both forms.
            MssqlCommun.AddParamToCommand(cmd, "resolutiongenerated", SqlDbType.VarChar, If(.ResolutionGenerated, CObj("1"), DBNull.Value))
            MssqlCommun.AddParamToCommand(cmd, "urlmicrosoft365", SqlDbType.VarChar, If(String.IsNullOrEmpty(.UrlMicrosoft365), DBNull.Value, CObj(.UrlMicrosoft365)))
            MssqlCommun.AddParamToCommand(cmd, "CheckSum", SqlDbType.VarChar, If(String.IsNullOrEmpty(.CheckSum), DBNull.Value, CObj(.CheckSum)))
        End With
    End Sub

    ''' <summary>
    ''' Maps a row laid out like SQLDOCUMENTCOLUMNS; the OBJET part is left to FetchObjet.
    ''' </summary>
    Private Function CreateDocumentObjectFromDataReader(ByVal objReader As SqlDataReader) As Fichier
        Dim objDocument As New Fichier
        With objReader
            ' Column 0 must be a bigint id, since GetInt64 does not convert. Every other column is
            ' guarded by IsDBNull, so a NULL leaves the property at the value the new Fichier gave
            ' it.
            objDocument.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objDocument.EstVerrouille = MssqlCommun.SetBooleanFromChar(.GetString(1))
            If Not .IsDBNull(2) Then objDocument.VerrouillePar = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objDocument.VerrouilleLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objDocument.BrouillonFlag = MssqlCommun.SetBooleanFromChar(.GetString(4))
            If Not .IsDBNull(5) Then objDocument.DateDuDocument = .GetDateTime(5)
            If Not .IsDBNull(6) Then objDocument.ByPassSecurity = MssqlCommun.SetBooleanFromChar(.GetString(6))
            ' CInt of GetValue accepts whatever numeric type countversion has.
            If Not .IsDBNull(7) Then objDocument.CountVersion = CInt(.GetValue(7))
            If Not .IsDBNull(8) Then objDocument.DynamicForm = MssqlCommun.SetBooleanFromChar(.GetString(8))
            If Not .IsDBNull(9) Then objDocument.UtiliseOCR = MssqlCommun.SetBooleanFromChar(.GetString(9))
            If Not .IsDBNull(10) Then objDocument.Microsoft365File = MssqlCommun.SetBooleanFromChar(.GetString(10))
            If Not .IsDBNull(11) Then objDocument.Microsoft365ID = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objDocument.OldMicrosoft365ID = EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objDocument.AzureStorageFile = MssqlCommun.SetBooleanFromChar(.GetString(13))
            ' Converted with ToString and without EncodeString, so a numeric column value also
            ' reads as text.
            If Not .IsDBNull(14) Then objDocument.NoLienGED = .GetValue(14).ToString()
        End With
        Return objDocument
    End Function

    ''' <summary>
    ''' Maps a row laid out like SQLVERSIONCOLUMNS. fichierID, numeroVersion, tailleFichier and
    ''' verrouille are read without a NULL check.
    ''' </summary>
    Private Function CreateVersionFichierObjectFromDataReader(ByVal objReader As SqlDataReader) As VersionFichier
        Dim objVersionFichier As New VersionFichier()
        With objReader
            ' The order of the fields below must follow SQLVERSIONCOLUMNS, since each is read by
            ' position.
            objVersionFichier.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objVersionFichier.IDParent = CLng(.GetValue(1))
            If Not .IsDBNull(2) Then objVersionFichier.ModifieLe = .GetDateTime(2)
            If Not .IsDBNull(3) Then objVersionFichier.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objVersionFichier.Titre = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objVersionFichier.description = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objVersionFichier.CreerPar = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objVersionFichier.ModifiePar = EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objVersionFichier.Type = CInt(.GetValue(8))
            ' A NULL in this column makes CLng throw InvalidCastException, which ReadObjets wraps
            ' in a DALException.
            objVersionFichier.IdFichier = CLng(.GetValue(9))
            If Not .IsDBNull(10) Then objVersionFichier.IdRawData = CLng(.GetValue(10))
            objVersionFichier.NumeroVersion = CInt(.GetValue(11))
            If Not .IsDBNull(12) Then objVersionFichier.ContentType = EncodeString(.GetString(12))
            objVersionFichier.TailleOctet = CLng(.GetValue(13))
            If Not .IsDBNull(14) Then objVersionFichier.NomFichier = EncodeString(.GetString(14))
            ' A NULL verrouille makes GetString throw, so every version row is expected to carry a
            ' lock flag.
            objVersionFichier.Verrouille = MssqlCommun.SetBooleanFromChar(.GetString(15))
            If Not .IsDBNull(16) Then objVersionFichier.NomFichierUnique = EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objVersionFichier.CheckSum = EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objVersionFichier.IdMiniature = CLng(.GetValue(18))
            If Not .IsDBNull(19) Then objVersionFichier.NomMiniatureUnique = EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then objVersionFichier.ResolutionGenerated = MssqlCommun.SetBooleanFromChar(.GetString(20))
            If Not .IsDBNull(21) Then objVersionFichier.UrlMicrosoft365 = EncodeString(.GetString(21))
        End With
        Return objVersionFichier
    End Function

#End Region

End Class
