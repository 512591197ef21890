' Stores physical documents in the SQL Server table SYGID_DocumentPhysique, with one row per
' document holding its ID and an optional document date. The shared object data is handled by the
' inherited MssqlObjetDAL routines (SaveObjet, UpdateObjet, FetchObjet, DeleteObjet and their
' variants). Insert, update and permanent delete open a transaction on the shared Session only
' when none is active, so they can join a caller's transaction or run on their own. Every SQL
' command is bound to that session transaction. Failures are logged and wrapped in DALException,
' except a missing record on read, which is rethrown as is.
Option Explicit On
Option Strict On

Imports System
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo

''' <summary>
''' Implements IDocumentPhysiqueDAL by adding the physical-document row on top of the object
''' operations of the base class, through the Session it supplies.
''' </summary>
Public Class MssqlDocumentPhysiqueDAL : Inherits MssqlObjetDAL

    Implements IDocumentPhysiqueDAL

#Region "CONSTANTES"
    ''' <summary>
    ''' The {0} placeholder takes the operation name, and the inner exception's message is appended
    ''' after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The select takes every column, so CreateDocPhysiqueObjectFromDataReader depends on the
    ''' table's column order: the ID first, then the date.
    ''' </summary>
    Private Const SQLFETCHDOCPHYSIQUE As String = "SELECT * FROM SYGID_DocumentPhysique"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Shared by all instances, so every DAL object logs through the same logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

#Region "Private methods"
    Private ReadOnly Property ConnexionMssql As SqlConnection
        Get
            ' The session connection must be a SqlConnection; any other connection type makes this
            ' cast throw.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

#Region "Public methods"


    Public Function InsererDocumentPhysique(ByVal newDocumentPhysique As DocumentPhysique) As DocumentPhysique Implements IDocumentPhysiqueDAL.InsererDocumentPhysique
        Dim OwnTransaction As Boolean
        Dim SqlCmd As SqlCommand = Nothing

        ' OwnTransaction records whether this call started the transaction, so only that case
        ' commits or rolls back below.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            OwnTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' The base object is saved first and inside the same transaction; the insert then uses
            ' the ID the object carries after SaveObjet returns.
            SaveObjet(newDocumentPhysique)

            SqlCmd = New SqlCommand
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.Connection = ConnexionMssql
            ' SqlClient rejects a command on a connection with a pending transaction unless the
            ' command is enlisted in it, so binding is needed before executing.
            Session.BindToTransaction(SqlCmd)

            SqlCmd.CommandText = "INSERT INTO SYGID_documentPhysique (IDDOCUMENTPHYSIQUE, DateDuDocument) VALUES (@DataId , @dateDuDocument)"
            AddParamToCommand(SqlCmd, "DataId", SqlDbType.BigInt, newDocumentPhysique.ID)
            ' An unset document date is written as SQL NULL rather than as a date value.
            If newDocumentPhysique.DateDuDocument = Nothing Then
                AddParamToCommand(SqlCmd, "dateDuDocument", SqlDbType.DateTime, DBNull.Value)
            Else
                AddParamToCommand(SqlCmd, "dateDuDocument", SqlDbType.DateTime, newDocumentPhysique.DateDuDocument)
            End If
            SqlCmd.ExecuteNonQuery()

            ' When a caller owns the transaction, committing is left to that caller.
            If OwnTransaction Then Session.CommitTransaction()

        Catch exp As Exception
            ' A transaction opened by the caller is not rolled back here; the wrapped exception
            ' lets the caller decide.
            If OwnTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererDocumentPhysique'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDocumentPhysique") & exp.Message, exp)
        Finally
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If
        End Try
        ' The same instance passed in is returned once both the object and its row are saved.
        Return newDocumentPhysique
    End Function

    Public Function ObtenirDocumentPhysique(ByVal documentID As Int64, ByVal loadAllInfos As Boolean) As DocumentPhysique Implements IDocumentPhysiqueDAL.ObtenirDocumentPhysique
        Dim objDocPhysique As DocumentPhysique = Nothing
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)


        cmd.CommandText = SQLFETCHDOCPHYSIQUE & " WHERE IDDOCUMENTPHYSIQUE = @dataid"
        AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, documentID)

        Try
            ' SingleRow is enough because the lookup is by ID.
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                objDocPhysique = CreateDocPhysiqueObjectFromDataReader(objReader, loadAllInfos)
            Else
                ' When no row is found, RecordInexistantException is thrown; the next catch
                ' rethrows it unchanged, so callers can tell a missing record from other data
                ' errors.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au Document Physique ID #" & documentID)
            End If
        Catch exp As RecordInexistantException
            Throw
        Catch exp As Exception
            m_logger.Error("Erreur à la lecture du Document Physique ID #" & documentID)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDocumentPhysique") & exp.Message, exp)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            ' The reader is closed only when it was opened and is still open, so a failure in
            ' ExecuteReader does not cause a second exception here.
            If objReader IsNot Nothing AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try
        Return objDocPhysique
    End Function

    Public Sub MettreAJourDocumentPhysique(ByVal objDocumentPhysique As DocumentPhysique) Implements IDocumentPhysiqueDAL.MettreAJourDocumentPhysique
        Dim SqlCmd As SqlCommand = Nothing
        Dim OwnTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            OwnTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The object data is updated in the same transaction before the date column, so both
            ' changes commit or roll back together.
            UpdateObjet(objDocumentPhysique, True, True)

            SqlCmd = New SqlCommand
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.Connection = ConnexionMssql
            Session.BindToTransaction(SqlCmd)

            SqlCmd.CommandText = "UPDATE SYGID_DocumentPhysique SET dateDuDocument = @dateDuDocument WHERE IDDOCUMENTPHYSIQUE = @dataId"

            ' As with insert, a missing date clears the column to NULL.
            If objDocumentPhysique.DateDuDocument = Nothing Then
                AddParamToCommand(SqlCmd, "dateDuDocument", SqlDbType.DateTime, DBNull.Value)
            Else
                AddParamToCommand(SqlCmd, "dateDuDocument", SqlDbType.DateTime, objDocumentPhysique.DateDuDocument)
            End If
            AddParamToCommand(SqlCmd, "dataId", SqlDbType.BigInt, objDocumentPhysique.ID)
            SqlCmd.ExecuteNonQuery()

            If OwnTransaction Then Session.CommitTransaction()

        Catch exp As Exception
            If OwnTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'MetterAJourDocumentPhysique'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourDocumentPhysique") & exp.Message, exp)
        Finally
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If
        End Try
    End Sub

    Public Sub SupprimerDocumentPhysique(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.SupprimerDocumentPhysique
        Try
            ' This path opens no transaction and leaves circulation and reference records
            ' untouched, unlike SupprimerDocumentPhysiquePermanently.
            DeleteObjet(obj)
        Catch exp As DALException
            ' DALExceptions pass through as is, so they are not wrapped a second time.
            Throw
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocumentPhysique'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocumentPhysique") & exp.Message, exp)
        End Try
    End Sub

    Public Sub SupprimerDocumentPhysiquePermanently(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.SupprimerDocumentPhysiquePermanently
        Dim OwnTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            OwnTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' Suppression des demandes en checkin pour le document physique
            Dim circulContexte As New CirculationContexte
            ' Circulations are deleted through Session, so they commit or roll back together
            ' with the rest of the deletion.
            circulContexte.Init(CType(GEDEntite.DALFactory.GetDAL(Session, "DocumentPhysiqueCirculation"), ICirculationDAL))
            ' Circulation records tied to the document ID are removed one at a time before the
            ' document itself.
            Dim listCirculations As List(Of Circulation) = circulContexte.ObtenirListCirculationBy(obj.ID)
            For Each circul As Circulation In listCirculations
                circulContexte.SupprimerUneCirculationId(circul.Id)
            Next

            ' Suppression du ref objet associé au document physique
            Dim objsRef As GALMEZA.Weldarex.AlroTo.GED.ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            ' Only the first reference returned for the object is deleted, and only when the list
            ' is non-empty.
            If objsRef IsNot Nothing AndAlso objsRef.Count > 0 Then
                Dim objRef As ObjetRef = objsRef.Item(0)
                If (Not objRef Is Nothing) Then
                    objRef.Delete(Session)
                End If
            End If

            ' The object is deleted permanently after its dependent circulations and reference,
            ' inside the same transaction.
            DeleteObjetPermanently(obj)
            ' The deletion event is logged with the same Session before the commit, using the
            ' title from the object that was passed in.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GALMEZA.Weldarex.AlroTo.Commun.GEDEntiteTypes.GEDObjet, obj.Titre, Session)

            If OwnTransaction Then Session.CommitTransaction()

        Catch exp As Exception
            ' Any failure along the way, including in circulation or reference deletion, rolls
            ' back everything done here when this method owns the transaction.
            If OwnTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerDocumentPhysiquePermanently'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerDocumentPhysiquePermanently") & exp.Message, exp)
        End Try
    End Sub

    Public Sub RestoreDocumentPhysique(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.RestoreDocumentPhysique
        Try
            ' Restore delegates entirely to the base class and opens no transaction of its own.
            RestoreObjet(obj)
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDocumentPhysique'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDocumentPhysique") & exp.Message, exp)
        End Try
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Columns are read by position: 0 is the BigInt ID and 1 is the nullable DateTime, matching
    ''' the SELECT * order.
    ''' </summary>
    Private Function CreateDocPhysiqueObjectFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean) As DocumentPhysique
        Dim objDoc As New DocumentPhysique

        objDoc.ID = objReader.GetInt64(0)
        ' A NULL date leaves DateDuDocument at its default, which the write methods turn back into
        ' NULL.
        If Not objReader.IsDBNull(1) Then objDoc.DateDuDocument = objReader.GetDateTime(1)

        ' With loadAllInfos False, only the ID and date are filled; FetchObjet loads the shared
        ' object fields for the same instance.
        If loadAllInfos Then
            ' Chargement des infos concernant l'objet
            FetchObjet(objDoc)
        End If

        Return objDoc
    End Function

#End Region

End Class
