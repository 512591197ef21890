' Reads and writes physical documents in Oracle, on top of the generic object persistence
' inherited from OracleObjetDAL. Each method first runs the matching base-class operation on the
' shared object record (SaveObjet, UpdateObjet, FetchObjet, DeleteObjet, DeleteObjetPermanently or
' RestoreObjet), then works on the SYGID_DocumentPhysique row keyed by the same ID. Insert, update
' and permanent delete open a transaction only when the session has none, and then commit or roll
' back only that one; otherwise the caller's transaction decides. Every command runs on the
' session's connection and is bound to its transaction, and failures are logged and rethrown as
' DALException.
#Region " Imports "

Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

#End Region

''' <summary>
''' DAL de la Classe 'Document Physique' vers une base de donnees Oracle 
''' </summary>
Public Class OracleDocumentPhysiqueDAL
    Inherits OracleObjetDAL
    Implements IDocumentPhysiqueDAL

#Region " Membres privés "

    ''' <summary>
    ''' The {0} placeholder receives an operation label, and the inner exception's message is
    ''' appended after the formatted text. For example, "InsertDocumentPhysique" gives "...execute
    ''' the 'InsertDocumentPhysique' command..." followed by the Oracle error.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Const SQLFETCHDOCPHYSIQUE As String = "SELECT * FROM SYGID_DocumentPhysique"

    ''' <summary>
    ''' A single logger shared by all instances of this DAL.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = _
        GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger

#End Region

#Region " Accessors "

    ''' <summary>
    ''' The session connection is cast to OracleConnection. If the session holds any other
    ''' connection type, the cast throws InvalidCastException.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region " Methodes "

#Region " Methodes Publiques "

#Region " CRUD "

    ''' <summary>
    ''' Creation d'un Document Physique
    ''' </summary>
    ''' <param name="newDocumentPhysique">Document Physique a inserer</param>
    ''' <returns>Document Physique cree</returns>
    Public Function InsererDocumentPhysique(ByVal newDocumentPhysique As DocumentPhysique) _
        As DocumentPhysique Implements IDocumentPhysiqueDAL.InsererDocumentPhysique


        ' Set to True only when this method opened the transaction itself. It decides whether this
        ' method may commit or roll back.
        Dim isInTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing

        ' With no active transaction, one is started here so that the base object record and the
        ' physical-document row are saved together or not at all.
        If Me.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            ' The base object is saved first, and the ID read afterwards is used as the key of the
            ' SYGID_documentPhysique row, so both records share one identifier.
            SaveObjet(newDocumentPhysique)

            objCommand = New OracleCommand()
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle
            ' Binding the command to the session transaction makes this insert commit or roll back
            ' along with SaveObjet.
            Me.Session.BindToTransaction(objCommand)
            objCommand.CommandText = "INSERT INTO SYGID_documentPhysique (IDDOCUMENTPHYSIQUE, DateDuDocument)" & _
                " VALUES (:DataId , :dateDuDocument)"

            AddParamToCommand(objCommand, "DataId", OracleDbType.Int64, newDocumentPhysique.ID)
            ' A DateDuDocument equal to Nothing, the default of its type, is written as DBNull so
            ' the column stays NULL.
            If newDocumentPhysique.DateDuDocument = Nothing Then
                AddParamToCommand(objCommand, "dateDuDocument", OracleDbType.Date, DBNull.Value)
            Else
                AddParamToCommand(objCommand, "dateDuDocument", OracleDbType.Date, newDocumentPhysique.DateDuDocument)
            End If

            objCommand.ExecuteNonQuery()

            ' The commit happens only if this method owns the transaction; a caller's transaction
            ' is left open.
            If isInTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The rollback is likewise limited to a transaction opened here. The exception is
            ' rethrown in either case, so an outer caller can roll back its own transaction.
            If isInTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererDocumentPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDocumentPhysique") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' The same instance that was passed in is returned, with whatever SaveObjet set on it.
        Return newDocumentPhysique

    End Function

    ''' <summary>
    ''' Obtenir un Document Physique par son ObjetID
    ''' </summary>
    ''' <param name="documentID">ObjetID</param>
    ''' <param name="loadAllInfos">Si=True, charge aussi les informations du Documents Physique</param>
    ''' <returns>Document Physique</returns>
    Public Function ObtenirDocumentPhysique(ByVal documentID As Long, ByVal loadAllInfos As Boolean) _
        As DocumentPhysique Implements IDocumentPhysiqueDAL.ObtenirDocumentPhysique

        'Declaration de variables
        Dim objDocPhysique As DocumentPhysique = Nothing
        ' The command is built before the Try block, and it is disposed in the Finally block.
        Dim objCommand As New OracleCommand
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(objCommand)
        ' Only the key is used, so at most one row is expected. It is read with SingleRow below.
        objCommand.CommandText = "SELECT * FROM SYGID_DocumentPhysique WHERE IDDOCUMENTPHYSIQUE = :dataid"
        AddParamToCommand(objCommand, "dataId", OracleDbType.Int64, documentID)

        Try

            'Creation du Object DataReader
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)

            ' If Read returns False, no row has that ID, and a RecordInexistantException naming
            ' the ID is raised.
            If objReader.Read() Then

                objDocPhysique = CreateDocPhysiqueObjectFromDataReader(objReader, loadAllInfos)

            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au Document Physique ID #" _
                                                    & documentID)
            End If

        Catch ex As RecordInexistantException
            ' Rethrown unchanged so that callers can tell a missing record apart from a database
            ' failure; the generic handler below would otherwise wrap it in a DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du Document Physique ID #" & documentID)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDocumentPhysique") & ex.Message, ex)
        Finally
            'On referme la connexion si necessaire
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                ' The reader is closed before the command is disposed.
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        'Message de retour
        Return objDocPhysique

    End Function

    ''' <summary>
    ''' Mise a jour des informations liees a un document physique
    ''' </summary>
    ''' <param name="objDocumentPhysique">Document Physique a mettre a jour</param>
    Public Sub MettreAJourDocumentPhysique(ByVal objDocumentPhysique As DocumentPhysique) _
        Implements IDocumentPhysiqueDAL.MettreAJourDocumentPhysique

        ' Follows the same transaction-ownership pattern as the insert: a transaction is opened
        ' here only if the session has none.
        Dim objCommand As OracleCommand = Nothing
        Dim isInTransaction As Boolean

        If Me.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            ' The base object record is updated before the date column, inside the same
            ' transaction.
            UpdateObjet(objDocumentPhysique, True, True)

            objCommand = New OracleCommand()
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(objCommand)
            objCommand.CommandText = "UPDATE SYGID_DocumentPhysique SET dateDuDocument = :dateDuDocument " & _
                "WHERE IDDOCUMENTPHYSIQUE = :dataId"
            ' Parameters are added in the order their placeholders appear in the SQL (date, then
            ' ID). This keeps the values correct even under positional binding.
            If objDocumentPhysique.DateDuDocument = Nothing Then
                AddParamToCommand(objCommand, "dateDuDocument", OracleDbType.Date, DBNull.Value)
            Else
                AddParamToCommand(objCommand, "dateDuDocument", OracleDbType.Date, objDocumentPhysique.DateDuDocument)
            End If
            AddParamToCommand(objCommand, "dataId", OracleDbType.Int64, objDocumentPhysique.ID)
            objCommand.ExecuteNonQuery()

            If isInTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If isInTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MetterAJourDocumentPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourDocumentPhysique") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Suppression d'un Document Physique
    ''' </summary>
    ''' <param name="obj">Document physique a supprimer</param>
    Public Sub SupprimerDocumentPhysique(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.SupprimerDocumentPhysique

        ' No transaction is opened here, so DeleteObjet runs in whatever transaction state the
        ' session already has.
        Try

            ' Marquer l'object physique à effacer, sans enlever de la base de donnees
            DeleteObjet(obj)

        Catch ex As DALException
            ' A DALException is passed through as is to avoid wrapping it twice. Any other
            ' exception is logged and wrapped below.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDocumentPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDocumentPhysique") & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes in a fixed order: the associated circulations first, then the first object
    ''' reference, then the object itself. When this method owns the transaction, all three steps
    ''' commit or roll back as one unit.
    ''' </summary>
    Public Sub SupprimerDocumentPhysiquePermanently(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.SupprimerDocumentPhysiquePermanently

        Dim isInTransaction As Boolean

        If Me.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            'Supprimer toutes les circulations associees
            Dim contexteCirculation As New CirculationContexte
            ' Circulations are handled through Me.Session, so they commit or roll back together
            ' with the reference and object deletes.
            contexteCirculation.Init( _
                CType(GEDEntite.DALFactory.GetDAL(Me.Session, "DocumentPhysiqueCirculation"), ICirculationDAL))

            ' Circulations are looked up by the document's ID and deleted one by one by their own
            ' Id. An empty list simply skips the loop.
            Dim circulations As List(Of Circulation) = contexteCirculation.ObtenirListCirculationBy(obj.ID)

            For Each uneCirculation As Circulation In circulations
                contexteCirculation.SupprimerUneCirculationId(uneCirculation.Id)
            Next

            Dim objRef As ObjetRef
            ' Object references are fetched for this document's ID, but only the first entry is
            ' deleted. Any further entries in the list are not touched here.
            Dim objsRef As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)


            'Supprimer le premier objetRef associé
            If objsRef IsNot Nothing AndAlso objsRef.Count > 0 Then
                objRef = objsRef.Item(0)
                If objRef IsNot Nothing Then objRef.Delete(Me.Session)
            End If

            ' Suppression physique d'un document physique
            DeleteObjetPermanently(obj)

            ' The commit happens only when this method opened the transaction. There is no Finally
            ' block because no command is created directly here.
            If isInTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If isInTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerDocumentPhysiquePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerDocumentPhysiquePermanently") & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Restauration d'un objet physique (document physique) supprimés
    ''' </summary>
    ''' <param name="obj">Document physique à restaurer</param>
    Public Sub RestoreDocumentPhysique(ByVal obj As GEDObjet) Implements IDocumentPhysiqueDAL.RestoreDocumentPhysique

        ' No transaction is managed here. Every exception, including a DALException raised by
        ' RestoreObjet, is logged and wrapped in a new DALException.
        Try
            ' Restauration d'un object dans la base de donnees
            RestoreObjet(obj)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDocumentPhysique'", ex)
            ' Transformer l'erreur de base de donnees en erreur standardise 
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "RestoreDocumentPhysique") & ex.Message, ex)
        End Try

    End Sub

#End Region

#End Region

#Region " Methodes Privées "

    ''' <summary>
    ''' Creation d'un Document Physique via un DataReader
    ''' </summary>
    ''' <param name="objReader">DataReader a utiliser</param>
    ''' <param name="loadAllInfos">Si=True, charge aussi les proprietes du document physique</param>
    ''' <returns>Object DocumentPhysique avec les informations du DataReader</returns>
    Private Function CreateDocPhysiqueObjectFromDataReader(ByRef objReader As OracleDataReader, _
        ByVal loadAllInfos As Boolean) As DocumentPhysique

        'Créer le Object
        Dim objDocPhys As New DocumentPhysique()

        'Créer les infos necessaires a la creation du document physique
        objDocPhys.ID = objReader.GetInt64(0)
        ' Access by column position assumes SELECT * returns IDDOCUMENTPHYSIQUE at position 0 and
        ' DateDuDocument at position 1. A NULL date leaves the property at its default value.
        If Not objReader.IsDBNull(1) Then objDocPhys.DateDuDocument = objReader.GetDateTime(1)

        'Charger les infos generales si necessaire
        If loadAllInfos Then
            ' Only when loadAllInfos is True is the generic object data for the same ID loaded;
            ' otherwise the result carries just the ID and the date.
            FetchObjet(objDocPhys)
        End If

        ' The caller receives a new instance built from the current reader row.
        Return objDocPhys

    End Function

#End Region

#End Region

End Class
