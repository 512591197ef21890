' Oracle data access for documents and their versions. A document is a fichier row joined to
' objet, and a version is a versionFichier row joined to objet. The class maps query rows to
' Fichier and VersionFichier entities, inserts and updates them, marks them deleted or restored,
' removes them permanently along with their stored content, and answers version-quota, duplicate
' and search queries. Every command runs on the inherited Session's connection and is bound to the
' session's transaction; most write methods open a transaction only when none is active and then
' own its commit or rollback, so a write nested inside another write joins the caller's
' transaction. Generic objet columns are handled by the inherited SaveObjet, UpdateObjet,
' DeleteObjet, RestoreObjet and FetchObjet calls. The two private row mappers read columns partly
' by position, so they depend on the column order of SQLFETCHDOCUMENT and SQLFETCHVERSIONFICHIER
' and of the inline queries that copy them.
Imports System.Collections.Generic
Imports System.Linq
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Data
Imports System.Text
Imports System.ComponentModel
Imports System.Configuration

''' <summary>
''' Inherits Session and the objet-level operations from OracleObjetDAL and implements IDocumentDAL.
''' Several members below are declared Private but still implement interface members, so code can
''' reach them only through an IDocumentDAL reference, not through OracleDocumentDAL directly.
''' </summary>
Public Class OracleDocumentDAL
    Inherits OracleObjetDAL
    Implements IDocumentDAL

    Private Shared STREAMING_BUFFER_SIZE As Integer

#Region " FetchDocument "
    ''' <summary>
    ''' Shared by every instance of the class. Each catch block below logs the original exception
    ''' through this logger before wrapping or rethrowing it, so the stack trace is recorded even
    ''' when the caller only sees the DALException message.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
    ''' <summary>
    ''' Prefix for every wrapped error: {0} receives the method name and the inner message is
    ''' appended after the colon. For example, a failing UpdateDocument produces "...execute the
    ''' 'UpdateDocument' command on the Oracle data source: " followed by the Oracle error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Récupére les informations relatives d'un objet Document
    ''' </summary>
    ''' <param name="documentID">Identifiant unique du document à récupérer</param>
    ''' <param name="loadAllInfos">Flag pour charger toutes les informations à propos du document ou pas</param>
    ''' <returns> Le document récupéré</returns>
    ''' <remarks></remarks>
    Public Function FetchDocument(ByVal documentID As Long, ByVal loadAllInfos As Boolean, getVersionCourante As Boolean) As Fichier Implements IDocumentDAL.FetchDocument
        Dim document As New Fichier

        ' The filter is on objet.id. The inner join in SQLFETCHDOCUMENT means an objet without a
        ' fichier row is reported as missing, exactly like an unknown ID.
        Dim strSQL As String = SQLFETCHDOCUMENT & " WHERE id = :documentID"

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            ' Each command in this class is bound to the session right after it is created and
            ' before it runs, so reads and writes issued within one session operation go through
            ' the same transaction context.
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)

            reader = cmd.ExecuteReader()

            ' Only the first row is read; the ID identifies a single objet. When no row comes
            ' back, the method throws instead of returning an empty entity, so callers can tell a
            ' missing document from a loaded one.
            If reader.Read Then
                document = CreateDocumentObjectFromDataReader(reader, loadAllInfos)
            Else
                Throw New RecordInexistantException(("There is no record in the data source that corresponds to document ID #" & documentID))
            End If

            ' The current version is loaded with the same loadAllInfos flag. Any failure here,
            ' including the RecordInexistantException raised when the document has no non-deleted
            ' version, is swallowed, so the document is still returned with VersionCourrante left
            ' as the new Fichier set it.
            If getVersionCourante Then
                Try
                    document.VersionCourrante = FetchVersionFichierCourrante(documentID, loadAllInfos, False)
                Catch ex As Exception

                End Try

            End If
        Catch Ex As RecordInexistantException
            ' Rethrown as is, not wrapped in DALException, so callers can catch the missing-record
            ' case separately from real data-source errors.
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDocument") & ex.Message, Ex)
        Finally
            ' The reader is closed before the command is disposed. The IsClosed test keeps a
            ' reader that was already closed from being closed twice.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return document

    End Function

#End Region
#Region " SaveDocument "

    ''' <summary>
    ''' Crée un objet Document
    ''' </summary>
    ''' <param name="newDocument">Objet Document à créer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveDocument(ByVal newDocument As Fichier) As Fichier Implements IDocumentDAL.SaveDocument

        Dim strSQL As New StringBuilder
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean
        ' Transaction ownership: when the session has no open transaction, this method starts one
        ' and is then responsible for committing or rolling it back. When a caller already opened
        ' one, shouldCommitTx stays False, and the caller decides the outcome of all nested writes
        ' together.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If
        Try

            'On sauvegarde les informations communes à tous les objets de la GED
            SaveObjet(newDocument)

            ' The generic objet row is written first by SaveObjet. The ID the entity carries
            ' afterwards becomes the objetid key of the fichier row, so that call must come before
            ' the INSERT.
            strSQL.Append("INSERT INTO fichier (")
            strSQL.Append("objetid, ")
            strSQL.Append("brouillonFlag, ")
            strSQL.Append("dateDuDocument, ")
            strSQL.Append("bypasssecurity, ")
            strSQL.Append("countversion, ")
            strSQL.Append("dynamicform, ")
            strSQL.Append("usingocr, ")
            strSQL.Append("microsoft365file, ")
            strSQL.Append("microsoft365id, ")
            strSQL.Append("oldmicrosoft365id, ")
            strSQL.Append("azurestoragefile, ")
            strSQL.Append("nolienged")
            strSQL.Append(") VALUES (")
            strSQL.Append(":documentID,")
            strSQL.Append(":brouillonFlag, ")
            strSQL.Append(":dateDuDocument, ")
            strSQL.Append(":bypasssecurity, ")
            strSQL.Append(":countversion, ")
            strSQL.Append(":dynamicform, ")
            strSQL.Append(":usingocr, ")
            strSQL.Append(":microsoft365file, ")
            strSQL.Append(":microsoft365id, ")
            strSQL.Append(":oldmicrosoft365id, ")
            strSQL.Append(":azurestoragefile, ")
            strSQL.Append(":nolienged")
            strSQL.Append(")")

            cmd = OracleCommon.CreateOracleTextCommand(strSQL.ToString(), DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, newDocument.ID)
            ' Booleans are stored as character strings. IIf returns the boxed Integer 1 or 0, and
            ' ToString turns it into "1" or "0" for the Char column.
            OracleCommon.AddParamToCommand(cmd, "brouillonFlag", OracleDbType.Char, IIf(newDocument.BrouillonFlag, 1, 0).ToString())

            ' A DateDuDocument left at DateTime.MinValue counts as unset and is replaced by the
            ' creation date. The passed entity itself is changed, so the returned object shows the
            ' stored value; for example, a document created on a given day without a document date
            ' is saved with that same day as its date.
            If newDocument.DateDuDocument = DateTime.MinValue Then
                newDocument.DateDuDocument = newDocument.CreerLe
            End If

            OracleCommon.AddParamToCommand(cmd, "dateDuDocument", OracleDbType.Date, newDocument.DateDuDocument)
            OracleCommon.AddParamToCommand(cmd, "bypasssecurity", OracleDbType.Char, IIf(newDocument.ByPassSecurity, 1, 0).ToString())
            ' A CountVersion of 0 is kept as is. CanAddVersionToDocument, DeleteUnneededVersions
            ' and RestoreDocument read 0 as "use the convention's limit instead".
            OracleCommon.AddParamToCommand(cmd, "countversion", OracleDbType.Int64, newDocument.CountVersion)
            OracleCommon.AddParamToCommand(cmd, "dynamicform", OracleDbType.Char, IIf(newDocument.DynamicForm, 1, 0).ToString())
            OracleCommon.AddParamToCommand(cmd, "usingocr", OracleDbType.Char, IIf(newDocument.UtiliseOCR, 1, 0).ToString())
            OracleCommon.AddParamToCommand(cmd, "microsoft365file", OracleDbType.Char, IIf(newDocument.Microsoft365File, 1, 0).ToString())

            ' Null and empty strings are both written as DBNull, so an empty string is never
            ' stored in these Varchar2 columns. The same rule applies to oldmicrosoft365id and
            ' nolienged below.
            If String.IsNullOrEmpty(newDocument.Microsoft365ID) Then
                OracleCommon.AddParamToCommand(cmd, "microsoft365id", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "microsoft365id", OracleDbType.Varchar2, newDocument.Microsoft365ID)
            End If

            If String.IsNullOrEmpty(newDocument.OldMicrosoft365ID) Then
                OracleCommon.AddParamToCommand(cmd, "oldmicrosoft365id", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "oldmicrosoft365id", OracleDbType.Varchar2, newDocument.OldMicrosoft365ID)
            End If

            OracleCommon.AddParamToCommand(cmd, "azurestoragefile", OracleDbType.Char, IIf(newDocument.AzureStorageFile, 1, 0).ToString())

            If String.IsNullOrEmpty(newDocument.NoLienGED) Then
                OracleCommon.AddParamToCommand(cmd, "nolienged", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "nolienged", OracleDbType.Varchar2, newDocument.NoLienGED)
            End If

            cmd.ExecuteNonQuery()

            ' Commits only a transaction this call opened. Inside a caller's transaction, the
            ' objet row and the fichier row stay pending until the caller commits.
            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch Ex As Exception
            ' Rolls back only what this call owns. Otherwise the exception propagates and the
            ' caller's transaction must be rolled back by the caller, since the objet row written
            ' above is still part of it.
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        ' Returns the same instance that was passed in, now carrying the defaulted DateDuDocument.
        Return newDocument


    End Function

#End Region
#Region " UpdateDocument "

    ''' <summary>
    ''' Met à jour un objet Document
    ''' </summary>
    ''' <param name="objDocument">objet document à mettre à jour</param>
    ''' <remarks></remarks>
    Public Sub UpdateDocument(ByVal objDocument As Fichier) Implements IDocumentDAL.UpdateDocument
        Dim strSQL As New StringBuilder


        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        ' Same transaction ownership rule as SaveDocument: the method opens and finishes a
        ' transaction only when none is active.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try


            ' On Met à jour les informations relatives à l'entité GEDObjet
            UpdateObjet(objDocument, True, True)

            ' The generic objet columns were updated just above by UpdateObjet. This statement
            ' then overwrites every listed fichier column from the entity, so any field the entity
            ' never loaded is written with whatever default value it holds.
            strSQL.Append("UPDATE fichier SET ")
            strSQL.Append("brouillonFlag = :brouillonFlag, ")
            strSQL.Append("dateduDocument = :dateDuDocument, ")
            strSQL.Append("bypasssecurity = :bypasssecurity, ")
            strSQL.Append("countversion = :countversion, ")
            strSQL.Append("dynamicform = :dynamicform, ")
            strSQL.Append("usingocr = :usingocr, ")
            strSQL.Append("microsoft365file = :microsoft365file , ")
            strSQL.Append("microsoft365id = :microsoft365id, ")
            strSQL.Append("oldmicrosoft365id = :oldmicrosoft365id, ")
            strSQL.Append("azurestoragefile = :azurestoragefile , ")
            strSQL.Append("nolienged = :nolienged ")
            strSQL.Append("where objetID = :documentID")

            cmd = OracleCommon.CreateOracleTextCommand(strSQL.ToString(), DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "brouillonFlag", OracleDbType.Char, IIf(objDocument.BrouillonFlag, 1, 0).ToString())

            ' Unlike SaveDocument, an unset DateDuDocument is stored as NULL here instead of being
            ' replaced by the creation date.
            If objDocument.DateDuDocument = DateTime.MinValue Then
                OracleCommon.AddParamToCommand(cmd, "dateDuDocument", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "dateDuDocument", OracleDbType.Date, objDocument.DateDuDocument)
            End If
            OracleCommon.AddParamToCommand(cmd, "bypasssecurity", OracleDbType.Char, IIf(objDocument.ByPassSecurity, 1, 0).ToString())

            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, objDocument.ID)
            OracleCommon.AddParamToCommand(cmd, "countversion", OracleDbType.Int64, objDocument.CountVersion)
            OracleCommon.AddParamToCommand(cmd, "dynamicform", OracleDbType.Char, IIf(objDocument.DynamicForm, 1, 0).ToString())
            OracleCommon.AddParamToCommand(cmd, "usingocr", OracleDbType.Char, IIf(objDocument.UtiliseOCR, 1, 0).ToString())

            ' Microsoft 365 : ajout de "microsoft365file" et de "microsoft365id" le 25-02-2020
            OracleCommon.AddParamToCommand(cmd, "microsoft365file", OracleDbType.Char, IIf(objDocument.Microsoft365File, 1, 0).ToString())

            ' Empty or null identifiers become DBNull, matching what SaveDocument writes, so a
            ' cleared value reads back as not set.
            If String.IsNullOrEmpty(objDocument.Microsoft365ID) Then
                OracleCommon.AddParamToCommand(cmd, "microsoft365id", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "microsoft365id", OracleDbType.Varchar2, objDocument.Microsoft365ID)
            End If

            If String.IsNullOrEmpty(objDocument.OldMicrosoft365ID) Then
                OracleCommon.AddParamToCommand(cmd, "oldmicrosoft365id", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "oldmicrosoft365id", OracleDbType.Varchar2, objDocument.OldMicrosoft365ID)
            End If

            OracleCommon.AddParamToCommand(cmd, "azurestoragefile", OracleDbType.Char, IIf(objDocument.AzureStorageFile, 1, 0).ToString())

            If String.IsNullOrEmpty(objDocument.NoLienGED) Then
                OracleCommon.AddParamToCommand(cmd, "nolienged", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "nolienged", OracleDbType.Varchar2, objDocument.NoLienGED)
            End If

            ' No check is made on the number of affected rows. An ID with no fichier row updates
            ' nothing and still commits without error.
            cmd.ExecuteNonQuery()

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch Ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

    End Sub


#End Region
#Region "DeleteDocument"
    ''' <summary>
    ''' Supprime un objet Document
    ''' </summary>
    ''' <param name="obj">objet document à supprimer</param>
    ''' <remarks></remarks>
    Public Sub DeleteDocument(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteDocument
        ' Soft delete: versions and the document are handled through DeleteObjet. Nothing is
        ' removed from versionFichier or from storage; DeleteDocumentPermanently does that.
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        Dim reader As OracleDataReader = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            ' Lists every version row of the document, including ones already marked deleted. The
            ' reader stays open while each version is processed inside the loop.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT objetID FROM versionFichier WHERE fichierID = :documentId", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, obj.ID)
            reader = cmd.ExecuteReader

            While reader.Read
                ' Each version is loaded as a simple objet and passed to DeleteVersionFichier.
                ' That method does not open its own transaction, so every version joins the
                ' transaction owned here or by the caller.
                Dim curVersionFichier As GEDObjet = ObjetSysteme.GetObjetSimple(reader.GetInt64(0), Session)
                DeleteVersionFichier(curVersionFichier)
            End While
            ' The document's own objet is deleted after all its versions. With an owned
            ' transaction, either all of these changes commit together or none do.
            DeleteObjet(obj)

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch DALEx As Commun.DAL.DALException
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocument") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Suppression physique d'un objet Document
    ''' </summary>
    ''' <param name="obj">objet document à supprimer physiquement</param>
    ''' <remarks></remarks>
    Public Sub DeleteDocumentPermanently(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteDocumentPermanently
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean
        Dim reader As OracleDataReader = Nothing
        Dim objetRefList As ObjetRefList
        Dim objetRef As ObjetRef

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            ' Versions are removed first, each through DeleteVersionFichierPermanently, which also
            ' deletes their stored content. Those nested calls see a transaction already open, so
            ' they do not commit on their own.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT objetID FROM versionFichier WHERE fichierID = :documentId", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, obj.ID)
            reader = cmd.ExecuteReader
            Dim objObjet As GEDObjet
            While reader.Read
                objObjet = ObjetSysteme.GetObjetSimple(reader.GetInt64(0), Session)
                DeleteVersionFichierPermanently(objObjet)
            End While

            ' Only the first ObjetRef returned by GetObjetRefObjet1 for this document is deleted.
            ' Any further entries in the list are left in place.
            objetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            If objetRefList IsNot Nothing AndAlso objetRefList.Count > 0 Then

                objetRef = objetRefList(0)
                If objetRef IsNot Nothing Then
                    objetRef.Delete(Session)
                End If
            End If

            'PATCH D28.2.1
            Dim councilSessionDAL As ICouncilSessionDAL = CType(Factory.GetDAL(Session, "CouncilSession"), ICouncilSessionDAL)
            ' A council session whose IdObjectMinutes points to this document gets that reference
            ' reset to 0 and is saved. This happens before the objet row is deleted, so the
            ' session no longer refers to it.
            Dim council As CouncilSession = councilSessionDAL.GetCouncilByIdObjectMinutes(obj.ID)
            If council IsNot Nothing Then
                council.IdObjectMinutes = 0
                councilSessionDAL.Save(council)
            End If

            ' The document's objet row is deleted last, after its versions, reference and council
            ' link have been handled.
            DeleteObjetPermanently(obj)
            ' The reader is closed before the commit. The Finally block closes it again only if it
            ' is still open.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocumentPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocumentPermanently") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Restaure un objet Document Marqué supprimé.
    ''' </summary>
    ''' <param name="obj">document à restaurer</param>
    ''' <remarks></remarks>
    Public Sub RestoreDocument(ByVal obj As GEDObjet) Implements IDocumentDAL.RestoreDocument
        Dim shouldCommitTx As Boolean
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim countVersion As Long
        Dim currentRestoredVersions As Integer

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            ' The document objet is restored first. Its versions are then restored up to the
            ' allowed count.
            RestoreObjet(obj)

            ' Versions are read from the highest objetID down, so the cap below keeps the rows
            ' with the largest IDs.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT objetID FROM versionFichier WHERE fichierID = :documentId order by objetID DESC", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, obj.ID)
            reader = cmd.ExecuteReader

            ' Only CountVersion is needed here, so the document is fetched without full objet info
            ' and without its current version.
            countVersion = FetchDocument(obj.ID, False, False).CountVersion

            ' A CountVersion of 0 means the document has no limit of its own, so the convention's
            ' nbVersionMax applies.
            If countVersion = 0 Then
                countVersion = Convention.GetConvention(obj.IdConvention, Session).nbVersionMax
            End If

            Dim curVersionFichier As GEDObjet = Nothing
            While reader.Read

                currentRestoredVersions += 1

                ' Example: countVersion 2 with four versions. Rows one and two are restored; on
                ' the third row the counter reaches 3, which is greater than 2, so the loop exits
                ' and the two lowest-ID versions stay deleted.
                If currentRestoredVersions > countVersion Then
                    Exit While
                End If

                curVersionFichier = ObjetSysteme.GetObjetSimple(reader.GetInt64(0), Session)
                RestoreObjet(curVersionFichier)
            End While
        Catch ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDocument") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        If shouldCommitTx Then
            Session.CommitTransaction()
        End If

    End Sub
#End Region
#Region " FetchVersionFichier "
    ''' <summary>
    ''' Récupére les informations relatives d'un objet Document
    ''' </summary>
    ''' <param name="versionFichierID">Identifiant unique du document à récupérer</param>
    ''' <param name="loadAllInfos">Flag pour charger toutes les informations à propos du document ou pas</param>
    ''' <returns> Le document récupéré </returns>
    ''' <remarks></remarks>
    Public Function FetchVersionFichier(ByVal versionFichierID As Long, Optional ByVal loadAllInfos As Boolean = True) As VersionFichier Implements IDocumentDAL.FetchVersionFichier

        Dim versionFichier As New VersionFichier

        ' Filters on objet.id. The inner join makes an objet without a versionFichier row count as
        ' missing.
        Dim strSQL As String = SQLFETCHVERSIONFICHIER & " WHERE id = :versionFichierID"

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "versionFichierID", OracleDbType.Int64, versionFichierID)

            reader = cmd.ExecuteReader()

            ' A missing version raises RecordInexistantException, which the catch below rethrows
            ' unwrapped.
            If reader.Read Then
                versionFichier = CreateVersionFichierObjectFromDataReader(reader, loadAllInfos)
            Else
                Throw New RecordInexistantException(("There is no record in the data source that corresponds to versionFichier ID #" & versionFichierID))
            End If
        Catch Ex As RecordInexistantException
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchVersionFichier") & ex.Message, Ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return versionFichier

    End Function

#End Region
#Region "CanAddVersionToDocument"
    ''' <summary>
    ''' Returns True when the effective version limit is greater than the number of locked versions.
    ''' The limit is the document's CountVersion, or the convention's maxVersion when CountVersion
    ''' is 0 or NULL. Example: a convention maxVersion of 5, a CountVersion of 0 and 3 locked
    ''' versions give 5 &gt; 3, so True. A CountVersion of 2 with 2 locked versions gives False.
    ''' </summary>
    Public Function CanAddVersionToDocument(ByVal documentID As Long) As Boolean Implements IDocumentDAL.CanAddVersionToDocument
        Dim maxVersions As Integer
        Dim conventionVersions As Integer
        Dim documentVersions As Integer
        Dim verrouillees As Integer

        Dim cmd As OracleCommand = Nothing

        Try
            ' The convention ID is resolved through the objet DAL from the factory, sharing this
            ' Session.
            Dim conventionIDLookup As IObjetDAL = GEDEntite.DALFactory.GetDAL(Session, "objet")
            Dim conventionID As Int64 = conventionIDLookup.GetConventionID(documentID)

            cmd = OracleCommon.CreateOracleTextCommand("SELECT maxVersion FROM convention WHERE objetID = :conventionID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "conventionID", OracleDbType.Int64, conventionID)
            conventionVersions = CType(cmd.ExecuteScalar(), Integer)

            cmd.Dispose()
            cmd = OracleCommon.CreateOracleTextCommand("SELECT CountVersion FROM fichier WHERE objetID = :documentID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)

            ' A NULL CountVersion comes back as DBNull, whose ToString is empty, and is then
            ' treated as 0. If the fichier row does not exist, ExecuteScalar returns Nothing,
            ' ToString throws, and the catch turns that into a DALException.
            Dim strCount = cmd.ExecuteScalar().ToString
            If strCount = "" Or strCount = Nothing Then
                documentVersions = 0
            Else
                documentVersions = CInt(strCount)
            End If

            ' Any non-zero document count overrides the convention's maximum, whether it is higher
            ' or lower.
            If documentVersions = 0 Or documentVersions = Nothing Then
                maxVersions = conventionVersions
            Else
                maxVersions = documentVersions
            End If

            cmd.Dispose()
            ' Counts locked versions (verrouille = '1') without checking objet.supprime, so locked
            ' versions already marked deleted are included.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) AS verrouillees FROM versionFichier WHERE fichierID = :documentID AND verrouille = '1'", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)
            verrouillees = CType(cmd.ExecuteScalar(), Integer)


        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanAddVersionToDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanAddVersionToDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return maxVersions > verrouillees

    End Function

#End Region
#Region "DeleteUnneededVersions"
    ''' <summary>
    ''' Trims old versions once a document has more non-deleted versions than its limit. The limit
    ''' is worked out the same way as in CanAddVersionToDocument. Surplus unlocked versions are
    ''' deleted starting from the lowest numeroVersion. Nothing happens when the count is at or
    ''' under the limit.
    ''' </summary>
    Public Sub DeleteUnneededVersions(ByVal documentID As Long) Implements IDocumentDAL.DeleteUnneededVersions
        Dim maxVersions As Integer
        Dim conventionVersions As Integer
        Dim documentVersions As Integer
        Dim nonVerrouillees As Integer

        Dim cmd As OracleCommand = Nothing

        Try
            Dim conventionIDLookup As IObjetDAL = GEDEntite.DALFactory.GetDAL(Session, "objet")
            Dim conventionID As Int64 = conventionIDLookup.GetConventionID(documentID)

            cmd = OracleCommon.CreateOracleTextCommand("SELECT maxVersion FROM convention WHERE objetID = :conventionID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "conventionID", OracleDbType.Int64, conventionID)
            conventionVersions = CType(cmd.ExecuteScalar(), Integer)

            cmd.Dispose()
            cmd = OracleCommon.CreateOracleTextCommand("SELECT CountVersion FROM fichier WHERE objetID = :documentID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)

            Dim strCount = cmd.ExecuteScalar().ToString
            If strCount = "" Or strCount = Nothing Then
                documentVersions = 0
            Else
                documentVersions = CInt(strCount)
            End If

            If documentVersions = 0 Or documentVersions = Nothing Then
                maxVersions = conventionVersions
            Else
                maxVersions = documentVersions
            End If

            cmd.Dispose()
            ' Despite the variable name, this counts every version whose objet has supprime = 'N',
            ' locked or not. That full count is compared against the limit.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) AS verrouillees FROM versionFichier, objet WHERE versionFichier.fichierID = :documentID and versionFichier.objetid = objet.id and objet.supprime = 'N'", DataSourceConnection)

            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)
            nonVerrouillees = CType(cmd.ExecuteScalar(), Integer)

        Catch Ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUnneededVersions'", ex)

            Throw New DALException(String.Format(ERRORMESSAGE, "CanAddVersionToDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' The second phase runs only when the limit is exceeded. It uses a new command, because
        ' the first one was disposed in the Finally above.
        If (maxVersions < nonVerrouillees) Then

            Dim reader As OracleDataReader = Nothing

            Try

                ' The innermost query lists unlocked, non-deleted versions by ascending
                ' numeroVersion. The outer ROWNUM keeps the first toDelete of those IDs. The
                ' outermost query re-reads them with the same column order as
                ' SQLFETCHVERSIONFICHIER, which CreateVersionFichierObjectFromDataReader requires.
                cmd = OracleCommon.CreateOracleTextCommand("SELECT id, idparent, modifiele, creele, objet.titre, description, creepar, modifiepar, type, fichierID, rawDataID, numeroVersion, typeContenu, tailleFichier, nomFichier, verrouille, nomfichierunique, checksum, miniatureID, nomminiatureunique, resolutiongenerated, urlmicrosoft365 FROM objet INNER JOIN versionFichier ON objet.id = versionFichier.objetid WHERE objetID IN (SELECT objetID FROM (SELECT ROWNUM, objetID FROM (SELECT objetID FROM versionFichier INNER JOIN objet on objetid = id WHERE supprime = 'N' and (fichierID =:documentId AND verrouille = '0') ORDER BY numeroVersion)) WHERE ROWNUM <=:toDelete)", DataSourceConnection)

                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)
                ' Example: a limit of 3 and 5 non-deleted versions give toDelete = 2, so the two
                ' lowest-numbered unlocked versions are selected. If only one of the surplus
                ' candidates is unlocked, only that one is deleted, because locked versions never
                ' enter the list.
                OracleCommon.AddParamToCommand(cmd, "toDelete", OracleDbType.Int32, nonVerrouillees - maxVersions)

                reader = cmd.ExecuteReader

                While reader.Read
                    ' Each row is mapped with full objet info before Delete is called on the
                    ' entity, within the same Session.
                    Dim curVersionFichier As VersionFichier = CreateVersionFichierObjectFromDataReader(reader, True)
                    curVersionFichier.Delete(Session)
                End While

            Catch ex As Exception

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUnneededVersions'", ex)

                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUnneededVersions") & ex.Message, ex)
            Finally
                If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                    reader.Close() : reader.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

        End If

    End Sub

#End Region


#Region "FetchVersionFichierCourrante"

    ''' <summary>
    ''' Objetif : pour tenir compte des log de versions supprimées
    ''' </summary>
    ''' <param name="fichierId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchVersionFichierCourrante(ByVal fichierId As Long, ByVal loadAllInfos As Boolean, findNotGeneratedResolution As Boolean) As VersionFichier Implements IDocumentDAL.FetchVersionFichierCourrante

        Dim versionFichierCourrante As New VersionFichier

        ' Wraps the base query so that ordering happens before ROWNUM is applied. This keeps the
        ' version with the highest numeroVersion among those not marked deleted. For example, with
        ' versions 1, 2 and 3 where 3 is deleted, version 2 is returned.
        Dim strSQL As String = "SELECT * FROM (" & SQLFETCHVERSIONFICHIER & " WHERE fichierid = :fichierId and supprime = 'N' ORDER BY numeroVersion DESC) WHERE ROWNUM <= 1"

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "fichierId", OracleDbType.Int64, fichierId)

            ' Adds the resolution filter just before the ORDER BY of the inner query. A NULL
            ' resolutiongenerated counts as not generated, which matches the NULL that
            ' SaveVersionFichier and UpdateVersionFichier write for False.
            If findNotGeneratedResolution Then
                cmd.CommandText = cmd.CommandText.Replace(" ORDER BY", " AND (RESOLUTIONGENERATED is null or RESOLUTIONGENERATED = '0') ORDER BY")
            End If

            reader = cmd.ExecuteReader()

            ' No matching version is logged and raised as RecordInexistantException. FetchDocument
            ' and Fetch365Document swallow it when they load the current version.
            If reader.Read Then
                versionFichierCourrante = CreateVersionFichierObjectFromDataReader(reader, loadAllInfos)
            Else
                m_logger.Error("There is no record in the data source that corresponds to versionFichier ID #" & fichierId)
                Throw New RecordInexistantException(("There is no record in the data source that corresponds to versionFichier ID #" & fichierId))
            End If
        Catch Ex As RecordInexistantException
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchVersionFichierCourante'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchVersionFichierCourrante") & ex.Message, Ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return versionFichierCourrante

    End Function

#End Region

#Region "FetchListeVersionFichier"
    ''' <summary>
    ''' Récupère la liste des versions d'un document 
    ''' </summary>
    ''' <param name="idFichier">Identifiant du document</param>
    ''' <returns>Liste ordonnée par date de création des versions trouvées </returns>
    ''' <remarks></remarks>
    Public Function FetchListeVersionsFichier(ByVal idFichier As Long, Optional ByVal loadAllVersionFichier As Boolean = False) As VersionFichierList Implements IDocumentDAL.FetchListeVersionsFichier

        Dim strSQL As String = SQLFETCHVERSIONFICHIER
        ' With loadAllVersionFichier set to True, versions marked deleted are included. Otherwise
        ' they are filtered out. In both cases versions are ordered by creation date.
        If loadAllVersionFichier Then
            strSQL += " WHERE fichierID = :fichierID ORDER BY creele"
        Else
            strSQL += " WHERE fichierID = :fichierID AND Supprime <> 'O' ORDER BY creele"
        End If

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Dim returnList As VersionFichierList

        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "fichierID", OracleDbType.Int64, idFichier)

            reader = cmd.ExecuteReader()

            ' Returns Nothing, not an empty list, when no version matches, so callers must test
            ' for Nothing. The Finally block still closes the reader and disposes the command.
            If Not reader.HasRows Then
                Return Nothing
            End If

            returnList = New VersionFichierList()

            While reader.Read
                ' Each row is mapped with full objet info, which adds one FetchObjet call per
                ' version.
                returnList.Add(CreateVersionFichierObjectFromDataReader(reader, True))
            End While
            Return returnList

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchListeVersionsFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchListeVersionsFichier") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

    End Function


#End Region
#Region " SaveVersionFichier "
    ''' <summary>
    ''' Crée un objet VersionFichier
    ''' </summary>
    ''' <param name="newVersionFichier">Objet VersionFichier à créer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveVersionFichier(ByVal newVersionFichier As VersionFichier) As VersionFichier Implements IDocumentDAL.SaveVersionFichier


        Dim strSQL As New StringBuilder
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            With newVersionFichier

                ' The objet row is saved first. The entity's ID after that call becomes the
                ' versionFichier objetId.
                SaveObjet(newVersionFichier)

                strSQL.Append("INSERT INTO versionFichier (")
                strSQL.Append("objetId, ")
                strSQL.Append("fichierId, ")
                strSQL.Append("rawDataId, ")
                strSQL.Append("numeroversion, ")
                strSQL.Append("typecontenu, ")
                strSQL.Append("taillefichier, ")
                strSQL.Append("nomFichier, ")
                strSQL.Append("verrouille, ")
                strSQL.Append("nomfichierunique, ")
                strSQL.Append("checksum, ")
                strSQL.Append("miniatureId, ")
                strSQL.Append("nomminiatureunique, ")
                strSQL.Append("resolutiongenerated, ")
                strSQL.Append("urlmicrosoft365")
                strSQL.Append(") VALUES (")
                strSQL.Append(":objetId, ")
                strSQL.Append(":IDFichier, ")
                strSQL.Append(":IdRawData, ")
                ' The version number is computed in the same INSERT from the current maximum for
                ' the document. The first version gets NVL(NULL + 1, 1) = 1, and a document whose
                ' highest version is 3 gets 4.
                strSQL.Append("(SELECT NVL(MAX(numeroVersion) + 1, 1) AS value FROM versionFichier WHERE (fichierID = :IDFichier)), ")
                strSQL.Append(":ContentType, ")
                strSQL.Append(":TailleOctet, ")
                strSQL.Append(":nomFichier, ")
                strSQL.Append(":verrouille, ")
                strSQL.Append(":NomFichierUnique, ")
                strSQL.Append(":CheckSum, ")
                strSQL.Append(":MiniatureID, ")
                strSQL.Append(":NomMiniatureUnique, ")
                strSQL.Append(":resolutiongenerated, ")
                strSQL.Append(":urlmicrosoft365")
                strSQL.Append(")")

                cmd = OracleCommon.CreateOracleTextCommand(strSQL.ToString(), DataSourceConnection)

                Session.BindToTransaction(cmd)

                OracleCommon.AddParamToCommand(cmd, "objetID", OracleDbType.Int64, newVersionFichier.ID)
                ' The :IDFichier placeholder appears twice in the statement, in the fichierId
                ' value and in the numbering subquery. It is given a single parameter here.
                OracleCommon.AddParamToCommand(cmd, "IDFichier", OracleDbType.Int64, .IdFichier)

                ' A raw data ID of 0 means the content is not stored in dataFichier, so NULL is
                ' written. DeleteVersionFichierPermanently relies on that 0 to delete a stored
                ' file instead.
                If .IdRawData = Nothing Or .IdRawData = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "IDRawData", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "IDRawData", OracleDbType.Int64, .IdRawData)
                End If

                OracleCommon.AddParamToCommand(cmd, "ContentType", OracleDbType.Varchar2, .ContentType)
                OracleCommon.AddParamToCommand(cmd, "TailleOctet", OracleDbType.Int64, .TailleOctet)

                OracleCommon.AddParamToCommand(cmd, "NomFichier", OracleDbType.Varchar2, .NomFichier)
                OracleCommon.AddParamToCommand(cmd, "Verrouille", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.Verrouille))

                ' In Visual Basic, comparing a String to Nothing with = is also True for "", so
                ' both null and empty names are stored as NULL. The same holds for CheckSum and
                ' NomMiniatureUnique below.
                If .NomFichierUnique = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "NomFichierUnique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "NomFichierUnique", OracleDbType.Varchar2, .NomFichierUnique)
                End If


                If .CheckSum = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "CheckSum", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "CheckSum", OracleDbType.Varchar2, .CheckSum)
                End If


                If .IdMiniature = Nothing Or .IdMiniature = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "MiniatureID", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "MiniatureID", OracleDbType.Int64, .IdMiniature)
                End If

                If .NomMiniatureUnique = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "NomMiniatureUnique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "NomMiniatureUnique", OracleDbType.Varchar2, .NomMiniatureUnique)
                End If

                ' False is stored as NULL rather than as a false character.
                ' FetchVersionFichierCourrante treats NULL and '0' alike when it looks for
                ' versions without a generated resolution.
                If (.ResolutionGenerated) Then
                    OracleCommon.AddParamToCommand(cmd, "resolutiongenerated", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ResolutionGenerated))
                Else
                    OracleCommon.AddParamToCommand(cmd, "resolutiongenerated", OracleDbType.Varchar2, DBNull.Value)
                End If

                If String.IsNullOrEmpty(.UrlMicrosoft365) Then
                    OracleCommon.AddParamToCommand(cmd, "urlmicrosoft365", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "urlmicrosoft365", OracleDbType.Varchar2, .UrlMicrosoft365)
                End If

                cmd.ExecuteNonQuery()

            End With

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If

        Catch Ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveVersionFichier") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()

        End Try

        ' Returns the same instance that was passed in. The computed numeroversion is not read
        ' back into it.
        Return newVersionFichier


    End Function

#End Region
#Region " UpdateVersionFichier "

    ''' <summary>
    ''' Met à jour un objet VersionFichier
    ''' </summary>
    ''' <param name="objVersionFichier">objet versionFichier à mettre à jour</param>
    ''' <remarks></remarks>
    Public Sub UpdateVersionFichier(ByVal objVersionFichier As VersionFichier) Implements IDocumentDAL.UpdateVersionFichier
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try


            ' The objet columns are updated first, with the entity's UpdateModifieLe passed as the
            ' second argument.
            UpdateObjet(objVersionFichier, objVersionFichier.UpdateModifieLe, True)

            ' Only these columns change. fichierId, rawDataId, numeroversion, typecontenu,
            ' taillefichier and nomfichierunique keep the values written by SaveVersionFichier.
            cmd = OracleCommon.CreateOracleTextCommand("UPDATE versionFichier SET nomfichier=:nomfichier, verrouille=:verrouille, miniatureid=:miniatureid, nomminiatureunique=:nomminiatureunique, resolutiongenerated=:resolutiongenerated, urlmicrosoft365 = :urlmicrosoft365, checksum=:checksum WHERE objetID = :ID", DataSourceConnection)
            Session.BindToTransaction(cmd)

            With objVersionFichier

                OracleCommon.AddParamToCommand(cmd, "nomfichier", OracleDbType.Varchar2, .NomFichier)
                OracleCommon.AddParamToCommand(cmd, "Verrouille", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.Verrouille))

                ' For a Long, Nothing is 0, so a thumbnail ID of 0 is written as NULL.
                If (.IdMiniature <> Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "MiniatureID", OracleDbType.Int64, .IdMiniature)
                Else
                    OracleCommon.AddParamToCommand(cmd, "MiniatureID", OracleDbType.Int64, DBNull.Value)
                End If

                ' In Visual Basic, a Nothing string also equals String.Empty, so both a null and
                ' an empty thumbnail name are written as NULL.
                If (.NomMiniatureUnique) <> String.Empty Then
                    OracleCommon.AddParamToCommand(cmd, "NomMiniatureUnique", OracleDbType.Varchar2, .NomMiniatureUnique)
                Else
                    OracleCommon.AddParamToCommand(cmd, "NomMiniatureUnique", OracleDbType.Varchar2, DBNull.Value)
                End If

                If (.ResolutionGenerated) Then
                    OracleCommon.AddParamToCommand(cmd, "resolutiongenerated", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ResolutionGenerated))
                Else
                    OracleCommon.AddParamToCommand(cmd, "resolutiongenerated", OracleDbType.Varchar2, DBNull.Value)
                End If

                If String.IsNullOrEmpty(.UrlMicrosoft365) Then
                    OracleCommon.AddParamToCommand(cmd, "urlmicrosoft365", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "urlmicrosoft365", OracleDbType.Varchar2, .UrlMicrosoft365)
                End If

                If (.CheckSum) = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "CheckSum", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "CheckSum", OracleDbType.Varchar2, .CheckSum)
                End If

                OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, objVersionFichier.ID)

            End With

            cmd.ExecuteNonQuery()

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch Ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateVersionFichier") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()

        End Try

    End Sub


#End Region
#Region "DeleteVersionFichier"

    ''' <summary>
    ''' Supprime un objet VersionFichier
    ''' </summary>
    ''' <param name="obj">objet versionFichier à supprimer</param>
    ''' <remarks></remarks>
    Public Sub DeleteVersionFichier(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteVersionFichier
        ' Soft delete of a version through DeleteObjet only. There is no transaction handling
        ' here, so the call runs in whatever transaction the session already has.
        Try
            DeleteObjet(obj)
        Catch DALEx As Commun.DAL.DALException
            ' A DALException is passed on unchanged. Any other exception is logged and wrapped.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVersionFichier") & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Supprime physiquement un objet VersionFichier
    ''' </summary>
    ''' <param name="obj">versionFichier à supprimer physiquement</param>
    ''' <remarks></remarks>
    Public Sub DeleteVersionFichierPermanently(ByVal obj As GEDObjet) Implements IDocumentDAL.DeleteVersionFichierPermanently
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try
            ' The version is loaded before its rows are deleted, because its IdRawData,
            ' NomFichierUnique, IdFichier and thumbnail fields are needed afterwards to find the
            ' stored content.
            Dim versionFichier As VersionFichier = FetchVersionFichier(obj.ID, True)

            cmd = OracleCommon.CreateOracleTextCommand("DELETE versionFichier WHERE objetid = :versionFichierId", DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "versionFichierID", OracleDbType.Int64, obj.ID)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The objet row is deleted after the versionFichier row that references it.
            DeleteObjetPermanently(obj)

            ' Suppression physique d'un fichier

            ' 1) - deleting RawData
            If versionFichier.IdRawData <> 0 Then
                ' A non-zero IdRawData means the content is a dataFichier row, which is deleted in
                ' the same transaction. Otherwise the content lives in external storage under
                ' NomFichierUnique.
                cmd.Dispose()
                cmd = OracleCommon.CreateOracleTextCommand("DELETE FROM dataFichier WHERE id = :rawDataId", DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "rawDataId", OracleDbType.Int64, versionFichier.IdRawData)
                cmd.ExecuteNonQuery()
            Else
                If Not String.IsNullOrEmpty(versionFichier.NomFichierUnique) Then
                    ' The parent document's AzureStorageFile flag decides between
                    ' AzureStorageHandler and a disk delete. The parent fichier row still exists
                    ' at this point, since only the version rows were removed.
                    If Fichier.GetFichier(versionFichier.IdFichier, Session).AzureStorageFile Then
                        AzureStorageHandler.Instance.DeleteStream(versionFichier.NomFichierUnique)
                    Else
                        AlroToUtils.DeleteFileFromDisk(versionFichier.NomFichierUnique)
                    End If
                End If
            End If

            '2) - deleting Miniature
            If versionFichier.IdMiniature <> 0 Then
                ' The thumbnail follows the same rule: a dataFichier row when IdMiniature is
                ' non-zero, otherwise a file named by NomMiniatureUnique.
                cmd.Dispose()
                cmd = OracleCommon.CreateOracleTextCommand("DELETE FROM dataFichier WHERE id = :IdMiniature", DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "IdMiniature", OracleDbType.Int64, versionFichier.IdMiniature)
                cmd.ExecuteNonQuery()
            Else
                If Not String.IsNullOrEmpty(versionFichier.NomMiniatureUnique) Then
                    AlroToUtils.DeleteFileFromDisk(versionFichier.NomMiniatureUnique)
                End If

            End If

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch DALEx As Commun.DAL.DALException
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVersionFichierPermanently'", DALEx)
            Throw
        Catch ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVersionFichierPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVersionFichierPermanently") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Restores the version's objet only. There is no transaction handling of its own, so it joins
    ''' any transaction the session already has.
    ''' </summary>
    Public Sub RestoreVersionFichier(ByVal obj As GEDObjet) Implements IDocumentDAL.RestoreVersionFichier
        Try
            RestoreObjet(obj)
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreVersionFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreVersionFichier") & ex.Message, Ex)
        End Try

    End Sub


#End Region
#Region "CanDeleteVersionFromDocument"

    ''' <summary>
    ''' Returns True when the document has more than one non-deleted version and at least one of
    ''' them is unlocked. Example: 3 versions with 1 unlocked gives True. A single version gives
    ''' False. Two versions that are both locked give False.
    ''' </summary>
    Public Function CanDeleteVersionFromDocument(ByVal documentID As Long) As Boolean Implements IDocumentDAL.CanDeleteVersionFromDocument
        Dim versionsTotales As Integer
        Dim nonVerrouillees As Integer

        Dim strSQL As String
        Dim cmd As OracleCommand = Nothing

        Try
            strSQL = "SELECT COUNT(*) AS versionsTotales FROM versionfichier INNER JOIN objet ON objet.id = versionFichier.objetid WHERE fichierID = :documentID AND objet.supprime <> 'O'"


            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "documentID", OracleDbType.Int64, documentID)
            versionsTotales = CType(cmd.ExecuteScalar(), Integer)

            strSQL = "SELECT COUNT(*) AS nonVerrouillees FROM versionFichier INNER JOIN objet ON objet.id = versionFichier.objetid WHERE fichierID = :documentID AND objet.supprime <> 'O' AND versionFichier.verrouille = '0'"
            ' The same command is reused with new text. The documentID parameter added above stays
            ' attached and is bound again.
            cmd.CommandText = strSQL
            nonVerrouillees = CType(cmd.ExecuteScalar(), Integer)

        Catch Ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteVersionFromDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteVersionFromDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return versionsTotales > 1 And nonVerrouillees > 0

    End Function

#End Region
#Region "Lock / Unlock"

    ''' <summary>
    ''' Marks the document as locked by userName at the current local time. No check is made for an
    ''' existing lock, so a second call replaces verrouillePar and verrouilleLe.
    ''' </summary>
    Public Sub LockDocument(ByVal documentID As Long, ByVal userName As String) Implements IDocumentDAL.LockDocument
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            cmd = OracleCommon.CreateOracleTextCommand("UPDATE fichier SET verrouflag = :verrouille, verrouillePar = :verrouillePar, verrouilleLe = :verrouilleLe WHERE objetID = :ID", DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' The lock flag goes through GetCharFromBoolean. GetListOfFilesBy's LOCK search
            ' compares against the stored value, so both must use the same encoding.
            OracleCommon.AddParamToCommand(cmd, "verrouille", OracleDbType.Char, OracleCommon.GetCharFromBoolean(True))
            OracleCommon.AddParamToCommand(cmd, "verrouillePar", OracleDbType.Varchar2, userName)
            OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, DateTime.Now)

            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, documentID)

            cmd.ExecuteNonQuery()

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch Ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'LockDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "LockDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Clears the flag and the user. verrouilleLe is set to the time of the unlock, not cleared.
    ''' </summary>
    Public Sub UnlockDocument(ByVal documentID As Long) Implements IDocumentDAL.UnlockDocument
        Dim cmd As OracleCommand = Nothing
        Dim shouldCommitTx As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommitTx = True
            Session.BeginTransaction()
        End If

        Try

            cmd = OracleCommon.CreateOracleTextCommand("UPDATE fichier SET verrouflag = :verrouille, verrouillePar = :verrouillePar, verrouilleLe = :verrouilleLe WHERE objetID = :ID", DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "verrouille", OracleDbType.Char, OracleCommon.GetCharFromBoolean(False))
            OracleCommon.AddParamToCommand(cmd, "verrouillePar", OracleDbType.Varchar2, String.Empty)
            OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, DateTime.Now)

            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, documentID)

            cmd.ExecuteNonQuery()

            If shouldCommitTx Then
                Session.CommitTransaction()
            End If
        Catch Ex As Exception
            If shouldCommitTx Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UnlcokDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UnlockDocument") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()

        End Try

    End Sub

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Returns how many non-deleted objets of type 2 in the given administrative unit have a title
    ''' equal to either the title or the file name. Callers decide what count means a duplicate.
    ''' </summary>
    Public Function CheckDuplicateFile(ByVal TitreFichier As String, ByVal IdUniteAdmin As Long, ByVal NomFichier As String) As Integer Implements IDocumentDAL.CheckDuplicateFile

        Dim duplicateFiles As Integer

        Dim cmd As OracleCommand = Nothing

        ' An empty title falls back to the file name. For example, an empty title and the name
        ' "a.pdf" give TITRE in ('a.pdf', 'a.pdf').
        If String.IsNullOrEmpty(TitreFichier) Then
            TitreFichier = NomFichier
        End If

        Try
            cmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) AS NBR FROM " & _
                                                        "  OBJET WHERE" & vbTab & _
                                                        "TYPE = 2 AND        " & _
                                                        "SUPPRIME <> 'O' AND        " & _
                                                        "TITRE in (:TitreFichier, :NomFichier) AND         " & _
                                                        "IDUNITEADMINISTRATIVE = :IdUniteAdmin " _
                                                        , DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "TitreFichier", OracleDbType.Varchar2, TitreFichier)
            OracleCommon.AddParamToCommand(cmd, "NomFichier", OracleDbType.Varchar2, NomFichier)
            OracleCommon.AddParamToCommand(cmd, "IdUniteAdmin", OracleDbType.Int64, IdUniteAdmin)
            duplicateFiles = CType(cmd.ExecuteScalar(), Integer)

        Catch Ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'CheckDuplicateFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CheckDuplicateFichier") & ex.Message, Ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return duplicateFiles


    End Function


    ''' <summary>
    ''' Column order matters: CreateDocumentObjectFromDataReader reads ID at position 0 and the
    ''' lock, draft, date, security and version-count values at positions 9 to 15. Positions 1 to 8
    ''' are selected but not read by that mapper.
    ''' </summary>
    Const SQLFETCHDOCUMENT As String = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, verrouFlag, verrouillePar, verrouilleLe, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr, microsoft365file, microsoft365id, oldmicrosoft365id, azurestoragefile, nolienged FROM objet INNER JOIN fichier ON objet.id = fichier.objetid"
    ''' <summary>
    ''' Column order matters: CreateVersionFichierObjectFromDataReader reads positions 0 to 21 in
    ''' this exact order. DeleteUnneededVersions and FetchListeVersionFichierImage repeat the same
    ''' list inline, so any change must be made in all three places.
    ''' </summary>
    Const SQLFETCHVERSIONFICHIER As String = "SELECT id, idparent, modifiele, creele, objet.titre, description, creepar, modifiepar, type, fichierID, rawDataID, numeroVersion, typeContenu, tailleFichier, nomFichier, verrouille, nomfichierunique, checksum, miniatureID, nomminiatureunique, resolutiongenerated, urlmicrosoft365 FROM objet INNER JOIN versionFichier ON objet.id = versionFichier.objetid"

    ''' <summary>
    ''' Fills only the ID and the fichier-specific columns. Title, parent and dates are left to
    ''' FetchObjet, so with loadAllInfos set to False the entity carries just these values.
    ''' </summary>
    Private Function CreateDocumentObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As Fichier

        Dim objDocument As New Fichier

        With objReader

            objDocument.ID = .GetInt64(0)

            If (Not .IsDBNull(9)) Then objDocument.EstVerrouille = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(9)))
            If (Not .IsDBNull(10)) Then objDocument.VerrouillePar = BaseDAL.EncodeString(.GetString(10))
            If (Not .IsDBNull(11)) Then objDocument.VerrouilleLe = .GetDateTime(11)
            If (Not .IsDBNull(12)) Then objDocument.BrouillonFlag = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(12)))
            If (Not .IsDBNull(13)) Then objDocument.DateDuDocument = .GetDateTime(13)
            If (Not .IsDBNull(14)) Then objDocument.ByPassSecurity = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(14)))
            ' CountVersion is read with GetInt32 at position 15, so the column's values must fit
            ' in an Integer.
            If (Not .IsDBNull(15)) Then objDocument.CountVersion = .GetInt32(15)
            ' From this point columns are looked up by name, so their position no longer matters.
            If (Not .IsDBNull(.GetOrdinal("DynamicForm"))) Then objDocument.DynamicForm = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("DynamicForm"))))
            If (Not .IsDBNull(.GetOrdinal("UsingOCR"))) Then objDocument.UtiliseOCR = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("UsingOCR"))))

            ' Microsoft 365 : ajout de "microsoft365file" et de "microsoft365id" le 25-02-2020
            Try
                ' Inside the Try, a column missing from the reader makes GetOrdinal throw. For
                ' example, FetchDocumentByFileName does not select these columns. The exception is
                ' swallowed, leaving this field and every later one in the block at their
                ' defaults.
                If (Not .IsDBNull(.GetOrdinal("Microsoft365File"))) Then objDocument.Microsoft365File = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("Microsoft365File"))))
                If (Not .IsDBNull(.GetOrdinal("Microsoft365Id"))) Then objDocument.Microsoft365ID = BaseDAL.EncodeString(.GetString(.GetOrdinal("Microsoft365Id")))
                If (Not .IsDBNull(.GetOrdinal("OldMicrosoft365Id"))) Then objDocument.OldMicrosoft365ID = BaseDAL.EncodeString(.GetString(.GetOrdinal("OldMicrosoft365Id")))

                If (Not .IsDBNull(.GetOrdinal("AZURESTORAGEFILE"))) Then objDocument.AzureStorageFile = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("AZURESTORAGEFILE"))))

                ' nolienged is read as an Int32 and kept as a string. SaveDocument and
                ' UpdateDocument write it back as Varchar2.
                If (Not .IsDBNull(.GetOrdinal("NoLienGED"))) Then objDocument.NoLienGED = .GetInt32(.GetOrdinal("NoLienGED")).ToString

            Catch ex As Exception

            End Try

        End With

        ' Loads the generic objet fields that this mapper skips.
        If loadAllInfos Then
            FetchObjet(objDocument)
        End If

        Return objDocument

    End Function

    ''' <summary>
    ''' Maps a row in SQLFETCHVERSIONFICHIER order, objet columns included. With loadAllInfos set to
    ''' True, FetchObjet is also called for the version.
    ''' </summary>
    Private Function CreateVersionFichierObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As VersionFichier

        Dim objVersionFichier As New VersionFichier()

        With objReader


            ' Positions 0, 1, 9, 11, 13 and 15 are read without a NULL check, so a NULL in any of
            ' them makes the read throw and the calling method fails.
            objVersionFichier.ID = .GetInt64(0)
            objVersionFichier.IDParent = .GetInt64(1)

            If (Not .IsDBNull(2)) Then objVersionFichier.ModifieLe = .GetDateTime(2)
            If (Not .IsDBNull(3)) Then objVersionFichier.CreerLe = .GetDateTime(3)
            If (Not .IsDBNull(4)) Then objVersionFichier.Titre = BaseDAL.EncodeString(.GetString(4))
            If (Not .IsDBNull(5)) Then objVersionFichier.description = BaseDAL.EncodeString(.GetString(5))
            If (Not .IsDBNull(6)) Then objVersionFichier.CreerPar = BaseDAL.EncodeString(.GetString(6))
            If (Not .IsDBNull(7)) Then objVersionFichier.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If (Not .IsDBNull(8)) Then objVersionFichier.Type = .GetInt32(8)

            objVersionFichier.IdFichier = .GetInt64(9)

            If (Not .IsDBNull(10)) Then objVersionFichier.IdRawData = .GetInt64(10)

            objVersionFichier.NumeroVersion = .GetInt32(11)

            If (Not .IsDBNull(12)) Then objVersionFichier.ContentType = BaseDAL.EncodeString(.GetString(12))

            objVersionFichier.TailleOctet = .GetInt64(13)

            If (Not .IsDBNull(14)) Then objVersionFichier.NomFichier = BaseDAL.EncodeString(.GetString(14))

            objVersionFichier.Verrouille = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(15)))

            If (Not .IsDBNull(16)) Then objVersionFichier.NomFichierUnique = BaseDAL.EncodeString(.GetString(16))
            If (Not .IsDBNull(17)) Then objVersionFichier.CheckSum = BaseDAL.EncodeString(.GetString(17))
            If (Not .IsDBNull(18)) Then objVersionFichier.IdMiniature = .GetInt64(18)
            If (Not .IsDBNull(19)) Then objVersionFichier.NomMiniatureUnique = BaseDAL.EncodeString(.GetString(19))
            If (Not .IsDBNull(20)) Then objVersionFichier.ResolutionGenerated = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(20)))
            If (Not .IsDBNull(21)) Then objVersionFichier.UrlMicrosoft365 = BaseDAL.EncodeString(.GetString(21))

        End With

        If loadAllInfos Then

            FetchObjet(objVersionFichier)

        End If

        Return objVersionFichier

    End Function

    ''' <summary>
    ''' Casts the session's connection. A non-Oracle connection would make the CType throw before
    ''' any command is created.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Récupère la liste des versions des documents d'une convention
    ''' </summary>
    ''' <param name="idConvention">Identifiant de la convention</param>
    ''' <returns>Liste ordonnée par document et numéro de version </returns>
    ''' <remarks></remarks>
    Public Function FetchAllListeVersionsFichier(idConvention As Long) As VersionFichierList Implements IDocumentDAL.FetchAllListeVersionsFichier

        ' Covers every version of every document in the convention, including versions marked
        ' deleted. The WHERE repeats the join condition. Versions are ordered by document and then
        ' by version number.
        Dim strSQL As String = SQLFETCHVERSIONFICHIER + " where versionfichier.objetid = objet.id and objet.IDCONVENTION = :idConvention ORDER BY FICHIERID, NUMEROVERSION"
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Dim returnList As VersionFichierList

        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "idConvention", OracleDbType.Int64, idConvention)

            reader = cmd.ExecuteReader()

            ' Returns Nothing, not an empty list, when the convention has no versions.
            If Not reader.HasRows Then
                Return Nothing
            End If

            returnList = New VersionFichierList()

            While reader.Read
                returnList.Add(CreateVersionFichierObjectFromDataReader(reader, True))
            End While
            Return returnList

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllListeVersionsFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAllListeVersionsFichier") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Récupère la liste de toutes les versions du fichier
    ''' </summary>
    ''' <param name="idConvention"> Identifiant de la convention</param>
    ''' <returns> Une liste de VersionFichier </returns>
    ''' <remarks></remarks>
    Public Function FetchListeVersionFichierImage(ByVal idConvention As Long) As VersionFichierList Implements IDocumentDAL.FetchListeVersionFichierImage


        ' Selects non-deleted versions in the convention that have neither a thumbnail ID nor a
        ' thumbnail name. The file-name filter is appended below.
        Dim strSQL As String = "SELECT id, idparent, modifiele, creele, objet.titre, description, creepar, modifiepar, type, fichierID, rawDataID, numeroVersion, typeContenu, tailleFichier, nomFichier, verrouille, nomfichierunique, checksum, miniatureID, nomminiatureunique, resolutiongenerated, urlmicrosoft365 FROM objet INNER JOIN versionFichier ON objet.id = versionFichier.objetid WHERE idconvention = :idConvention AND Supprime <> 'O'AND MINIATUREID IS NULL AND NOMMINIATUREUNIQUE IS NULL"


        ' An optional comma-separated list of extensions to leave out of the default image list.
        Dim strConstructOption As String = ConfigurationManager.AppSettings("ExcludeExtensionFromMiniaturisation")
        Dim strListOfExtensionsDefault As String = "jpeg,jpg,bmp,pcx,dib,png,gif,tif,tiff"

        ' Example: a setting of "gif,tif" keeps jpeg, jpg, bmp, pcx, dib, png and tiff, each added
        ' as an "OR nomfichier LIKE" clause.
        If Not String.IsNullOrEmpty(strConstructOption) AndAlso Not String.IsNullOrEmpty(strConstructOption.Trim()) Then
            Dim arrToExclude As String() = strConstructOption.Split(","c)
            Dim arrToComplete As String() = strListOfExtensionsDefault.Split(","c)

            Dim strToAdd As New StringBuilder
            For Each strExt As String In arrToComplete
                ' The comparison is exact and case-sensitive, and entries are not trimmed. An
                ' entry written as " gif" or "GIF" therefore does not exclude gif.
                If System.Array.IndexOf(arrToExclude, strExt) = -1 Then
                    strToAdd.Append("OR nomfichier LIKE '%." & strExt & "'")
                End If
            Next

            ' When every default extension is excluded, "1 = 0" makes the query return no rows.
            If strToAdd.Length = 0 Then
                strSQL += " AND 1 = 0"
            Else
                ' Removes the leading "OR " from the first clause so that the OR group is valid.
                strToAdd.Remove(0, 3)

                Dim strConcat As String = " AND (" & strToAdd.ToString & ")"

                strSQL += strConcat
            End If
        Else
            ' Without the setting, all nine default extensions are matched.
            strSQL += " AND (nomfichier LIKE '%.jpg' OR nomfichier LIKE '%.jpeg' OR nomfichier LIKE '%.gif' OR nomfichier LIKE '%.bmp'OR nomfichier LIKE '%.png' OR nomfichier LIKE '%.pcx' OR nomfichier LIKE '%.dib' OR nomfichier LIKE '%.tif' OR nomfichier LIKE '%.tiff') AND Supprime <> 'O' AND MINIATUREID IS NULL AND NOMMINIATUREUNIQUE IS NULL"
        End If


        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        ' Unlike the other list methods, this one returns an empty list, not Nothing, when nothing
        ' matches.
        Dim returnList As New VersionFichierList

        Try

            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "idConvention", OracleDbType.Int64, idConvention)

            reader = cmd.ExecuteReader()

            While reader.Read
                returnList.Add(CreateVersionFichierObjectFromDataReader(reader, True))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchListeVersionFichierImage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchListeVersionFichierImage") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        Return returnList

    End Function


    Private Function GetAllDynamicForms(ByVal idFolder As Long, ByVal includeQueryForDynamicForm As Boolean, ByVal hasAssociatedWithDynamicForm As Boolean) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetAllDynamicForms

        ' Walks the objet tree down from idFolder, the folder itself included, keeps non-deleted
        ' objets of types 2, 3 and 13 that have a fichier row, and keeps only those whose
        ' dynamicform is '1'.
        Dim sqlCmdText As String = "SELECT id FROM (" & _
                              "SELECT id FROM (SELECT id, idParent, type, supprime FROM objet " & _
                              "    START WITH id = :idFolder " & _
                              "      CONNECT BY idParent = PRIOR id) WHERE type IN (2, 3, 13) and supprime <> 'O') INNER JOIN FICHIER ON id = FICHIER.OBJETID " & _
                              " where DYNAMICFORM = '1' "

        Dim oracleCmd As OracleCommand = Nothing
        Dim oracleReader As OracleDataReader = Nothing
        Dim oFichierList As New SortableBindingList(Of Fichier)
        Dim fileId As Long

        Try

            oracleCmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, DataSourceConnection)
            Session.BindToTransaction(oracleCmd)

            OracleCommon.AddParamToCommand(oracleCmd, "idFolder", OracleDbType.Int64, idFolder)

            ' Without includeQueryForDynamicForm, the CSP_DYNAMICFORM table is not consulted. With
            ' it, hasAssociatedWithDynamicForm chooses whether the ID must appear there or must
            ' not.
            If includeQueryForDynamicForm Then

                If hasAssociatedWithDynamicForm Then
                    oracleCmd.CommandText += " AND ID IN (SELECT OBJECTID FROM CSP_DYNAMICFORM) "
                Else
                    oracleCmd.CommandText += " AND ID NOT IN (SELECT OBJECTID FROM CSP_DYNAMICFORM) "
                End If

            End If
            oracleCmd.CommandText += " order by id "

            oracleReader = oracleCmd.ExecuteReader()
            While oracleReader.Read

                fileId = oracleReader.GetInt64(oracleReader.GetOrdinal("id"))
                ' Each ID is loaded again through Fichier.GetFichier, which means one extra load
                ' per row.
                oFichierList.Add(Fichier.GetFichier(fileId, Me.Session))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDynamicForms'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllDynamicForms") & ex.Message, ex)
        Finally
            If oracleReader IsNot Nothing AndAlso Not oracleReader.IsClosed Then
                oracleReader.Close()
                oracleReader.Dispose()
            End If

            If oracleCmd IsNot Nothing Then
                oracleCmd.Dispose()
            End If
        End Try

        Return oFichierList

    End Function


    Private Function FetchDocumentByFileName(ByVal fileName As String, ByVal idParent As Long, ByVal idConvention As Long) As Fichier Implements IDocumentDAL.FetchDocumentByFileName

        Dim document As New Fichier

        ' The inner query joins the matching version rows and orders them by the objet creation
        ' date, newest first. The outer ROWNUM = 1 then keeps a single document. The outer list
        ' stops at usingocr, so the mapper's name-based reads for the later columns fail and are
        ' skipped.
        Dim strSQL As String = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, verrouFlag, verrouillePar," &
        " verrouilleLe, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr FROM " &
        "(SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, verrouFlag, verrouillePar," &
        " verrouilleLe, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr, microsoft365file, microsoft365id, azurestoragefile, nolienged" &
        " FROM OBJET INNER JOIN Fichier ON objet.id = Fichier.objetid" &
        " INNER JOIN versionFichier ON Fichier.Objetid = versionFichier.fichierid" &
        " WHERE idParent = :idParent and idConvention = :idConvention and type = 2 and supprime <> 'O'" &
        " and Lower(NomFichier) = :fileName order by creele desc) where rownum = 1"

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, idParent)
            OracleCommon.AddParamToCommand(cmd, "idConvention", OracleDbType.Int64, idConvention)
            ' The parameter is compared to Lower(NomFichier) as it is, so callers must pass it in
            ' lowercase. For example, "Report.PDF" matches only when passed as "report.pdf".
            OracleCommon.AddParamToCommand(cmd, "fileName", OracleDbType.Varchar2, fileName)

            reader = cmd.ExecuteReader()

            If reader.Read Then

                document = CreateDocumentObjectFromDataReader(reader, True)

            End If

            ' When no row matched, the new Fichier created at the start is returned. The
            ' current-version lookup runs only for a positive ID.
            If document.ID > 0 Then
                document.VersionCourrante = FetchVersionFichierCourrante(document.ID, True, False)
            End If

        Catch Ex As RecordInexistantException
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchDocumentByFileName'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDocumentByFileName") & ex.Message, Ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return document

    End Function

    ''' <summary>
    ''' Retourne la liste des fichiers d'un dossier
    ''' </summary>
    ''' <param name="idConvention">idConvention</param>
    ''' <param name="idFolder">idFolder</param>
    ''' <param name="recursiveInSubFolders">bool</param>
    ''' <returns>Retourne la liste des fichiers d'un dossier</returns>
    ''' <remarks>
    ''' RECHERCHER DES FICHIERS DANS UN DOSSIER. UTILISER EN SECOND LIEU POUR FAIRE UNE SELECTION ET LA GRAVER SUR DVD</remarks>
    Private Function GetFilesListFromFolder(idConvention As Long, idFolder As Long, recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetFilesListFromFolder

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim oFichierList As New SortableBindingList(Of Fichier)

        ' Non-recursive form: only direct children of the folder that are objets of type 2, not
        ' deleted and with a fichier row.
        Dim simpleSearchSql As String = "SELECT id, type, idparent FROM objet INNER JOIN FICHIER ON id = FICHIER.OBJETID WHERE idconvention = :idconvention and idparent = :idfolder AND type = 2 and supprime <> 'O' "

        ' Recursive form: starts at the folder within the convention, follows idParent down the
        ' tree and keeps non-deleted objets of types 2, 3 and 13 that have a fichier row.
        Dim subFolderSearchSql As String = "SELECT id FROM (SELECT id FROM (SELECT id, idParent, type, supprime FROM objet " & _
                                            "    START WITH idconvention = :idconvention and id = :idFolder " & _
                                            "      CONNECT BY idParent = PRIOR id) WHERE type IN (2, 3, 13) and supprime <> 'O') INNER JOIN FICHIER ON id = FICHIER.OBJETID "

        If recursiveInSubFolders Then
            simpleSearchSql = subFolderSearchSql
        End If

        Dim strSQL As String = simpleSearchSql

        Dim idFichier As Long

        Try

            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            ' Uses the configured select timeout, since the recursive form can scan large trees.
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(cmd, "idFolder", OracleDbType.Int64, idFolder)

            ' In the recursive form there is no WHERE clause, so this AND becomes part of the
            ' inner join's ON condition, which filters rows the same way.
            If excludeDynamicForms Then
                cmd.CommandText += " AND DYNAMICFORM <> '1'"
            End If
            cmd.CommandText += " order by id "

            reader = cmd.ExecuteReader()

            While reader.Read
                idFichier = reader.GetInt64(reader.GetOrdinal("id"))
                oFichierList.Add(Fichier.GetFichier(idFichier, Me.Session))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetFilesListFromFolder'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolder") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return oFichierList

    End Function


    Private Function GetFilesListFromFolderExportMassif(idConvention As Long, idFolder As Long, recursiveInSubFolders As Boolean, excludeDynamicForms As Boolean, ByVal unitAdm As Long, ByVal etat As String) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetFilesListFromFolderExportMassif

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim oFichierList As New SortableBindingList(Of Fichier)


        ' The left join to CALENDRIER keeps documents without a calendar row, unless the etat
        ' filter below is applied.
        Dim simpleSearchSql As String = "SELECT id, type, idparent FROM objet INNER JOIN FICHIER ON id = FICHIER.OBJETID LEFT OUTER JOIN CALENDRIER ON CALENDRIER.IDOBJET = OBJET.ID WHERE idconvention = :idconvention and idparent = :idfolder AND type = 2 and supprime <> 'O' "

        Dim strSQL As String = simpleSearchSql
        Dim idFichier As Long

        Try

            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(cmd, "idFolder", OracleDbType.Int64, idFolder)

            ' unitAdm selects the filter: a positive value matches that unit, -1 matches objets
            ' with no unit, and any other value (0 or other negatives) applies no unit filter.
            If unitAdm > 0 Then
                cmd.CommandText += " and OBJET.IDUNITEADMINISTRATIVE = :iduniteadministrative"
                OracleCommon.AddParamToCommand(cmd, "iduniteadministrative", OracleDbType.Int64, unitAdm)
            ElseIf unitAdm = -1 Then
                cmd.CommandText += " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            ' An etat of "-1" means no filter. Any other value requires a matching calendar row,
            ' which drops documents without one.
            If etat <> "-1" Then
                cmd.CommandText += " and CALENDRIER.ETAT = :etat"
                OracleCommon.AddParamToCommand(cmd, "etat", OracleDbType.Varchar2, etat)
            End If

            cmd.CommandText += " order by id "

            reader = cmd.ExecuteReader()

            While reader.Read
                idFichier = reader.GetInt64(reader.GetOrdinal("id"))
                oFichierList.Add(Fichier.GetFichier(idFichier, Me.Session))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetFilesListFromFolderExportMassif'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolderExportMassif") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return oFichierList

    End Function


    Private Function GetListOfFilesBy(idConvention As Long, searchType As String, valueToSearch As String, metaName As String, fromFolderId As Long) As SortableBindingList(Of Fichier) Implements IDocumentDAL.GetListOfFilesBy

        Dim oFichierList As New SortableBindingList(Of Fichier)
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        ' The base filter: convention, objets of type 2 and not deleted. Joins go into CommandText
        ' while conditions build up in this string, and the two are joined at the end.
        Dim where As String = " where objet.idconvention = :idconv and objet.type = 2 and objet.supprime <> 'O' "

        Try

            cmd = OracleCommon.CreateOracleTextCommand("SELECT objet.id FROM objet", DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "idconv", OracleDbType.Int64, idConvention)

            Dim idFichier As Long
            ' searchType is matched case-insensitively. An unknown value adds no criterion, so
            ' every document of the convention (or of the folder) is returned.
            Dim st = searchType.ToUpper

            Select Case st

                ' Title search: UPPER plus NLSSORT with generic_m_ai compares the title with the
                ' value ignoring case and accents.
                Case "TITLE"

                    where += " AND NLSSORT(UPPER(OBJET.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:title, 'nls_sort = generic_m_ai'))"
                    OracleCommon.AddParamToCommand(cmd, "title", OracleDbType.Varchar2, valueToSearch.ToUpper)

                Case "METADATA"

                    ' A document with several matching metadata rows can appear once per match.
                    cmd.CommandText += " inner join GED_INSTANCEMETADONNEE ON objet.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE "

                    where += " AND NLSSORT(UPPER(GED_INSTANCEMETADONNEE.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:metaTitle, 'nls_sort = generic_m_ai')) and NLSSORT(UPPER(SUBSTR(VALEURE,1,900)),'nls_sort = generic_m_ai') = (NLSSORT(:metavalue, 'nls_sort = generic_m_ai'))"

                    ' Matches the metadata title and the first 900 characters of its value, using
                    ' the same case- and accent-insensitive comparison.
                    OracleCommon.AddParamToCommand(cmd, "metaTitle", OracleDbType.Varchar2, metaName.ToUpper)
                    OracleCommon.AddParamToCommand(cmd, "metavalue", OracleDbType.Varchar2, valueToSearch.ToUpper)

                Case "OBJECTID"

                    where += " AND objet.ID = :id"
                    ' A non-numeric valueToSearch makes Long.Parse throw, and the catch turns that
                    ' into a DALException.
                    OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, Long.Parse(valueToSearch).ToString)

                Case "CLASSIFICATION"

                    ' Matches through the document's calendar row to its classification code.
                    cmd.CommandText += " INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID "

                    where += " AND NLSSORT(UPPER(CODECLASSIFICATION.CODE),'nls_sort = generic_m_ai') = (NLSSORT(:codeClass, 'nls_sort = generic_m_ai')) "
                    OracleCommon.AddParamToCommand(cmd, "codeClass", OracleDbType.Varchar2, valueToSearch.ToUpper)

                Case "LOCK"

                    cmd.CommandText += " INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID "

                    where += " AND FICHIER.VERROUFLAG = :VERROUFLAG"
                    ' Compares the fichier lock flag with the value as given, uppercased.
                    OracleCommon.AddParamToCommand(cmd, "VERROUFLAG", OracleDbType.Varchar2, valueToSearch.ToUpper)

            End Select

            ' A positive fromFolderId limits results to direct children of that folder. Subfolders
            ' are not searched.
            If fromFolderId > 0 Then
                where += " AND objet.IDPARENT = :idParent"
                OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, fromFolderId)
            End If

            ' Example of the final text for TITLE: "SELECT objet.id FROM objet where
            ' objet.idconvention = :idconv and objet.type = 2 and objet.supprime <> 'O'  AND
            ' NLSSORT(...) ... ORDER BY ID".
            cmd.CommandText += where + " ORDER BY ID"
            reader = cmd.ExecuteReader()

            While reader.Read

                idFichier = reader.GetInt64(reader.GetOrdinal("id"))
                oFichierList.Add(Fichier.GetFichier(idFichier, Me.Session))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFilesBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFilesBy") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return oFichierList

    End Function

    ''' <summary>
    ''' Looks for another non-deleted objet whose version has the same checksum, excluding
    ''' idNotToSearch and keeping only objets whose convention row exists.
    ''' </summary>
    Public Function GetDuplicateFileSequence(ByVal checkSum As String, ByVal idNotToSearch As Long) As String Implements IDocumentDAL.GetDuplicateFileSequence


        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim fileList As String = String.Empty

        Try
            cmd = OracleCommon.CreateOracleTextCommand( _
            " SELECT OBJET.ID , TITRE FROM OBJET " & _
            "INNER JOIN VERSIONFICHIER ON VERSIONFICHIER.FICHIERID = OBJET.ID " & _
            "INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
            "where OBJET.ID <> :idNotToSearch AND OBJET.SUPPRIME <> 'O' AND CHECKSUM = :checksum ORDER BY NUMEROVERSION DESC", DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "checksum", OracleDbType.Varchar2, checkSum)
            OracleCommon.AddParamToCommand(cmd, "idNotToSearch", OracleDbType.Int64, idNotToSearch)

            reader = cmd.ExecuteReader()

            ' Only the first row is read, the one with the highest numeroVersion. The result is
            ' therefore empty or a single "title(#id) " entry, with a trailing space.
            If reader.Read Then
                fileList &= BaseDAL.EncodeString(reader.GetString(reader.GetOrdinal("titre"))) & "(#" & reader.GetInt64(reader.GetOrdinal("id")) & ") "
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDuplicateFileSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDuplicateFileSequence") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return fileList

    End Function

    Public Function GetFichiers365Supprimes() As List(Of Fichier) Implements IDocumentDAL.GetFichiers365Supprimes

        Dim strSQL As String = SQLFETCHDOCUMENT
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim oFichierList As New List(Of Fichier)

        Try

            ' Selects documents marked deleted (supprime 'O') whose microsoft365file flag is 1,
            ' each mapped with full objet info.
            strSQL += " WHERE SUPPRIME = 'O'  and fichier.MICROSOFT365FILE = 1"

            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)

            reader = cmd.ExecuteReader()

            While reader.Read

                oFichierList.Add(CreateDocumentObjectFromDataReader(reader, True))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFichiers365Supprimes'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichiers365Supprimes") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return oFichierList

    End Function


    ''' <summary>
    ''' Same flow as FetchDocument, but keyed on microsoft365ID. Only the first matching row is
    ''' used, and a missing one raises RecordInexistantException.
    ''' </summary>
    Public Function Fetch365Document(microsoft365ID As String, loadAllInfos As Boolean, getVersionCourante As Boolean) As Fichier Implements IDocumentDAL.Fetch365Document

        Dim document As New Fichier

        Dim strSQL As String = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, verrouFlag, verrouillePar," &
            " verrouilleLe, brouillonFlag, dateDuDocument, bypasssecurity, countversion, dynamicform, usingocr, microsoft365file, microsoft365id, oldmicrosoft365id, azurestoragefile, nolienged" &
            " FROM objet INNER JOIN fichier ON objet.id = fichier.objetid" &
            " WHERE microsoft365ID = :microsoft365ID"

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "microsoft365ID", OracleDbType.Varchar2, microsoft365ID)

            reader = cmd.ExecuteReader()

            If reader.Read Then
                document = CreateDocumentObjectFromDataReader(reader, loadAllInfos)
            Else
                Throw New RecordInexistantException(("There is no record in the data source that corresponds to microsoft ID #" & microsoft365ID))
            End If

            If getVersionCourante Then
                Try
                    ' The current version is fetched by the ID found above. A failure is
                    ' swallowed, so the document is still returned.
                    document.VersionCourrante = FetchVersionFichierCourrante(document.ID, loadAllInfos, False)
                Catch ex As Exception

                End Try

            End If
        Catch Ex As RecordInexistantException
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction Fetch365Document'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Fetch365Document") & ex.Message, Ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close() : reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return document

    End Function

End Class
