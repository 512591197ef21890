' Reads and writes shortcut records: rows of the raccourci table holding objetid, cibleid and
' cibletype, each joined to a row of the objet table that the inherited base methods (SaveObjet,
' UpdateObjet, FetchObjet, DeleteObjet, RestoreObjet) maintain. Insert and update write the objet
' row first and then the raccourci row. When the session has no transaction open, they open one,
' commit it on success and roll it back on failure. Queries split shortcuts into live and
' soft-deleted ones by the Supprime flag ('O' means deleted). The bulk delete methods fetch the
' shortcuts of a target and delete them one by one. Failures are logged and rethrown as
' DALException built from ERRORMESSAGE.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.ComponentModel
Imports Oracle.DataAccess.Client

Public Class OracleRaccourciDAL
    Inherits OracleObjetDAL
    Implements IRaccourciDAL

#Region "Constant"

    ''' <summary>
    ''' Format template: {0} receives the method name and the caught exception's message is appended
    ''' after the colon, e.g. "...execute the 'InsertRaccourci' command on the Oracle data source: "
    ''' followed by exc.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Column order objetID, cibleID, CibleType matches ordinals 0, 1 and 2 read by
    ''' CreateRaccourciObjectFromDataReader. It carries no WHERE clause, so callers append their own
    ''' filter.
    ''' </summary>
    Private Const SQLFETCHRACCOURCI As String = "SELECT raccourci.objetID, raccourci.cibleID, raccourci.CibleType FROM Raccourci"
    ''' <summary>
    ''' Read by CreateRaccourciFromDataReader, where ordinal 0 is objet.IdParent, 1 is Titre and 2
    ''' is Description. Rows whose Supprime flag is 'O' are excluded.
    ''' </summary>
    Private Const SQLFETCHRACCOURCILIST As String = "SELECT objet.IdParent, objet.Titre, objet.Description FROM objet, raccourci where objet.id = raccourci.objetid and cibleid = :idcible and supprime <> 'O'"

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Shared by all instances and used by every catch block of the class to log before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

#Region "Properties"

    ''' <summary>
    ''' Stocke la connexion utilisée par la session pour communiquer avec la base de données Oracle
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' The session's connection must be an OracleConnection; any other connection type
            ' makes CType throw InvalidCastException.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Instancie la DAL.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The class adds no state of its own; the session and connection come through the base
        ' class.
        MyBase.New()
    End Sub

#End Region

#Region "Methods Delete"
    ''' <summary>
    ''' Soft deletion is entirely delegated to DeleteObjet, with no transaction handling here,
    ''' unlike the permanent variant.
    ''' </summary>
    Public Sub DeleteRaccourci(ByVal obj As GEDObjet) Implements IRaccourciDAL.DeleteRaccourci
        Try
            Me.DeleteObjet(obj)
        Catch sqlExc As DALException

            ' A DALException passes through unchanged, so it is neither logged here nor wrapped a
            ' second time; any other exception is logged and wrapped.
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRaccourci'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRaccourci") & exc.Message, exc)

        End Try
    End Sub

    Public Sub DeleteRaccourciPermanently(ByVal obj As GEDObjet) Implements IRaccourciDAL.DeleteRaccourciPermanently
        Dim closeTrans As Boolean

        ' closeTrans records whether this method owns the transaction. If the caller already
        ' opened one, this method neither commits nor rolls back, and the caller decides.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' Ouverture d'une transaction de manière implicite
            closeTrans = True
            Session.BeginTransaction()
        End If

        Try
            Me.DeleteObjetPermanently(obj)

            'fermeture de la transaction ouverte implicitement
            If closeTrans = True Then Session.CommitTransaction()

        Catch exc As Exception

            ' Rollback happens only for a transaction this method opened, so an outer transaction
            ' is left for its owner to handle.
            If closeTrans = True Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRaccourciPermanently'", exc)

            ' Every exception, including a DALException raised by DeleteObjetPermanently, is
            ' logged and wrapped in a new DALException here.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRaccourciPermanently") & exc.Message, exc)

        End Try
    End Sub
#End Region

#Region "Restore"
    Public Sub RestoreRaccourci(ByVal obj As GEDObjet) Implements IRaccourciDAL.RestoreRaccourci

        Try
            ' No transaction is opened here, and there is no separate catch for DALException, so
            ' one raised by RestoreObjet is wrapped again.
            Me.RestoreObjet(obj)

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreRaccourci'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreRaccourci") & exc.Message, exc)

        End Try

    End Sub

#End Region

#Region "FETCH"
    ''' <summary>
    ''' Récupère de la BDD un raccourci.
    ''' </summary>
    ''' <param name="RaccourciID">Identifiant du raccourci à récupérer</param>
    ''' <returns>Le raccourci correspondant à l'identifiant si celui-ci existe.</returns>
    ''' <remarks></remarks>
    Public Function FetchRaccourci(ByVal RaccourciID As Long, ByVal loadAllInfos As Boolean) As Raccourci Implements IRaccourciDAL.FetchRaccourci

        ' Stays Nothing only if an exception is thrown; a missing row raises
        ' RecordInexistantException instead of returning Nothing.
        Dim objRaccourci As Raccourci = Nothing
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = System.Data.CommandType.Text
        objCommand.Connection = Me.ConnexionOracle
        ' Binding puts the select inside the session's current transaction, if there is one, like
        ' every other command of this class.
        Me.Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHRACCOURCI & " WHERE objetid = :dataid"
        OracleCommon.AddParamToCommand(objCommand, "dataid", OracleDbType.Int64, RaccourciID)
        Try
            ' SingleRow asks for at most one row, and only the first Read is used.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                objRaccourci = CreateRaccourciObjectFromDataReader(objReader, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au RACCOURCI ID #" & RaccourciID)
            End If
        Catch sqlExc As RecordInexistantException

            ' Not-found is rethrown as is so callers can tell it apart from data source failures,
            ' which are wrapped in DALException below.
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourci'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourci") & exc.Message, exc)

        Finally
            ' Runs on success and on failure: it closes and disposes the reader if still open,
            ' then disposes the command.
            If (objReader IsNot Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (objCommand IsNot Nothing) Then objCommand.Dispose()

        End Try

        Return objRaccourci

    End Function

    ''' <summary>
    ''' Insère un raccourci dans la BDD.
    ''' </summary>
    ''' <param name="NewRaccourci">Raccourci à insérer</param>
    ''' <returns>Le raccourci inséré, avec son ID si necessaire</returns>
    ''' <remarks></remarks>
    Public Function InsertRaccourci(ByVal NewRaccourci As Raccourci) As Raccourci Implements IRaccourciDAL.InsertRaccourci

        Dim closeTrans As Boolean
        Dim objCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            ' Ouverture d'une transaction de manière implicite
            closeTrans = True
            Session.BeginTransaction()

        End If

        ' SaveObjet and the INSERT share the same transaction, so when it was opened here a failed
        ' INSERT also rolls back the objet row.
        Try


            ' Si un objet non sauvegardé
            SaveObjet(NewRaccourci)

            objCommand = New OracleCommand()
            objCommand.CommandType = System.Data.CommandType.Text
            objCommand.Connection = Me.ConnexionOracle
            Session.BindToTransaction(objCommand)

            objCommand.CommandText = "INSERT INTO raccourci (objetid, cibleid, cibletype) VALUES (:DataId, :CibleId, :CibleType)"
            ' NewRaccourci.ID is read after SaveObjet has run, so the raccourci row takes the ID
            ' the object holds once its objet row is saved.
            OracleCommon.AddParamToCommand(objCommand, "DataId", OracleDbType.Int64, NewRaccourci.ID)
            OracleCommon.AddParamToCommand(objCommand, "CibleId", OracleDbType.Int64, NewRaccourci.CibleId)
            ' The enum is stored as its integer value and read back through GetDecimal in
            ' CreateRaccourciObjectFromDataReader.
            OracleCommon.AddParamToCommand(objCommand, "CibleType", OracleDbType.Int32, CType(NewRaccourci.CibleType, Integer))

            objCommand.ExecuteNonQuery()

            'fermeture de la transaction ouverte implicitement
            If closeTrans = True Then Session.CommitTransaction()

        Catch exc As Exception

            If closeTrans = True Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertRaccourci'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "InsertRaccourci") & exc.Message, exc)

        Finally

            If (objCommand IsNot Nothing) Then objCommand.Dispose()

        End Try

        ' Returns the same instance that was passed in, not a reloaded copy.
        Return NewRaccourci

    End Function

    ''' <summary>
    ''' Met à jour un raccourci dans la BDD.
    ''' </summary>
    ''' <param name="objRaccourci">Raccourci à mettre à jour.</param>
    ''' <remarks></remarks>
    Public Sub UpdateRaccourci(ByVal objRaccourci As Raccourci) Implements IRaccourciDAL.UpdateRaccourci

        Dim objCommand As OracleCommand = Nothing
        Dim closeTrans As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            ' Ouverture d'une transaction de manière implicite
            closeTrans = True
            Session.BeginTransaction()

        End If

        Try
            ' The objet row is updated before the raccourci row, inside the same transaction.
            Me.UpdateObjet(objRaccourci, True, True)

            objCommand = New OracleCommand()
            objCommand.CommandType = System.Data.CommandType.Text
            objCommand.Connection = Me.ConnexionOracle
            Session.BindToTransaction(objCommand)

            ' Only the target id and type change; objetid is the key. If no raccourci row matches,
            ' ExecuteNonQuery affects zero rows and no error is raised.
            objCommand.CommandText = "UPDATE raccourci SET cibleid = :CibleId, cibletype = :CibleType WHERE objetid = :dataId"
            ' Parameters are added in the same order as the placeholders, which keeps them correct
            ' even when the command binds by position.
            OracleCommon.AddParamToCommand(objCommand, "CibleId", OracleDbType.Int64, objRaccourci.CibleId)
            OracleCommon.AddParamToCommand(objCommand, "CibleType", OracleDbType.Int32, CType(objRaccourci.CibleType, Integer))
            OracleCommon.AddParamToCommand(objCommand, "dataId", OracleDbType.Int64, objRaccourci.ID)

            objCommand.ExecuteNonQuery()

            'fermeture de la transaction ouverte implicitement

            If closeTrans = True Then Session.CommitTransaction()
        Catch exc As Exception

            If closeTrans = True Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRaccourci'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRaccourci") & exc.Message, exc)

        Finally

            If (objCommand IsNot Nothing) Then objCommand.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Declared Private but reachable through IRaccourciDAL. It returns only shortcuts whose
    ''' Supprime flag is not 'O', and an empty list when none point at IdCible.
    ''' </summary>
    Private Function FetchRaccourciListByIdCible(ByVal IdCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciListByIdCible
        Dim objListRaccourci As New RaccourcisList
        Dim oraRaccourciReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim strSQLFetchRaccourcis As String = "SELECT raccourci.objetID, raccourci.cibleID, raccourci.CibleType FROM Raccourci, objet " +
            "WHERE raccourci.objetid = objet.id " +
            "AND Supprime <> 'O' " +
            "AND raccourci.cibleid = :idcible"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQLFetchRaccourcis, ConnexionOracle)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idcible", OracleDbType.Int64, IdCible)
            oraRaccourciReader = objCommand.ExecuteReader()

            While oraRaccourciReader.Read()
                ' loadAllInfos is True, so FetchObjet runs for each row while this reader is still
                ' open.
                objListRaccourci.Add(CreateRaccourciObjectFromDataReader(oraRaccourciReader, True))
            End While

        Catch conExc As DALException

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListBydCible'", conExc)

            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCible'", exc)

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciListByIdCible") & exc.Message, exc)

        Finally
            If (oraRaccourciReader IsNot Nothing) AndAlso Not oraRaccourciReader.IsClosed Then
                oraRaccourciReader.Close()
                oraRaccourciReader.Dispose()
            End If

            If (objCommand IsNot Nothing) Then objCommand.Dispose()
        End Try

        Return objListRaccourci
    End Function


    ''' <summary>
    ''' Mirror of FetchRaccourciListByIdCible for soft-deleted shortcuts (Supprime = 'O');
    ''' DeleteAllRaccourciPermanently relies on it.
    ''' </summary>
    Private Function FetchRaccourciListByIdCibleSupprime(ByVal IdCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciListByIdCibleSupprime
        Dim objListRaccourci As New RaccourcisList
        Dim oraRaccourciReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim strSQLFetchRaccourcis As String = "SELECT raccourci.objetID, raccourci.cibleID, raccourci.CibleType FROM Raccourci, objet " +
            "WHERE raccourci.objetid = objet.id " +
            "AND Supprime = 'O' " +
            "AND raccourci.cibleid = :idcible"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQLFetchRaccourcis, ConnexionOracle)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idcible", OracleDbType.Int64, IdCible)
            oraRaccourciReader = objCommand.ExecuteReader()

            While oraRaccourciReader.Read()
                objListRaccourci.Add(CreateRaccourciObjectFromDataReader(oraRaccourciReader, True))
            End While

        Catch conExc As DALException

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListBydCibleSupprime'", conExc)
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCibleSupprime'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciListByIdCibleSupprime") & exc.Message, exc)

        Finally
            If (oraRaccourciReader IsNot Nothing) AndAlso Not oraRaccourciReader.IsClosed Then
                oraRaccourciReader.Close()
                oraRaccourciReader.Dispose()
            End If

            If (objCommand IsNot Nothing) Then objCommand.Dispose()
        End Try

        Return objListRaccourci
    End Function

    ''' <summary>
    ''' Instancie un objet Raccourci dont les informations sont issues d'un OracleDataReader.
    ''' </summary>
    ''' <param name="objReader">OracleDataReader contenant les informations du raccourci</param>
    ''' <returns>Un raccourci</returns>
    ''' <remarks></remarks>
    Private Function CreateRaccourciObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As Raccourci

        Dim raccourci As New Raccourci

        ' Ordinals follow the SELECT column order of SQLFETCHRACCOURCI and of the two list
        ' queries: objetID, cibleID, CibleType.
        raccourci.ID = objReader.GetInt64(0)
        raccourci.CibleId = objReader.GetInt64(1)
        ' The type comes back as a decimal, is converted to Int32 and then cast to the enum; a
        ' stored 3 becomes 3D, then 3, then GEDObjetTypes value 3.
        raccourci.CibleType = CType(Convert.ToInt32(objReader.GetDecimal(2)), GEDObjetTypes)

        If loadAllInfos Then

            ' FetchObjet fills in the fields stored in the objet row; without loadAllInfos only
            ' the three raccourci columns are set.
            FetchObjet(raccourci)
        End If

        Return raccourci

    End Function
#End Region

#Region "Has"

    Public Function HasRaccourci(ByVal IDCible As Long) As Boolean Implements IRaccourciDAL.HasRaccourci

        Dim bRetournerRaccourci As Boolean
        Dim strFetchRaccourcis As String = "SELECT COUNT(*) FROM raccourci, objet WHERE raccourci.objetid = objet.id AND Supprime <> 'O' AND raccourci.cibleid = :idcible"
        Dim cmdCount As OracleCommand = Nothing

        Try

            cmdCount = OracleCommon.CreateOracleTextCommand(strFetchRaccourcis, Me.ConnexionOracle)
            Session.BindToTransaction(cmdCount)

            OracleCommon.AddParamToCommand(cmdCount, "idcible", OracleDbType.Int64, IDCible)

            ' COUNT(*) always returns one row; with two live shortcuts the scalar converts to 2
            ' and the result is True, with none it is 0 and False.
            bRetournerRaccourci = CType(cmdCount.ExecuteScalar(), Long) > 0

        Catch conExc As DALException

            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", conExc)
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasRaccourci") & exc.Message, exc)

        Finally

            If (cmdCount IsNot Nothing) Then cmdCount.Dispose()

        End Try

        Return bRetournerRaccourci

    End Function

    Public Function HasRaccourciSupprime(ByVal IDCible As Long) As Boolean Implements IRaccourciDAL.HasRaccourciSupprime

        Dim bRetournerRaccourci As Boolean
        ' Same count as HasRaccourci, restricted to soft-deleted shortcuts.
        Dim strFetchRaccourcis As String = "SELECT COUNT(*) FROM raccourci, objet WHERE raccourci.objetid = objet.id AND Supprime = 'O' AND raccourci.cibleid = :idcible"
        Dim cmdCount As OracleCommand = Nothing

        Try

            cmdCount = OracleCommon.CreateOracleTextCommand(strFetchRaccourcis, Me.ConnexionOracle)
            Session.BindToTransaction(cmdCount)

            OracleCommon.AddParamToCommand(cmdCount, "idcible", OracleDbType.Int64, IDCible)

            bRetournerRaccourci = CType(cmdCount.ExecuteScalar(), Long) > 0

        Catch conExc As DALException

            m_logger.Error("Erreur à l'exécution de la fonction HasRaccourciSupprime'", conExc)
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasRaccourci") & exc.Message, exc)

        Finally

            If (cmdCount IsNot Nothing) Then cmdCount.Dispose()

        End Try

        Return bRetournerRaccourci

    End Function

#End Region

#Region "Delete"

    Public Sub DeleteAllRaccourci(ByVal IDCible As Long) Implements IRaccourciDAL.DeleteAllRaccourci

        ' Each delete runs on this separate session, while the fetch below uses this DAL's own
        ' Session. The new session is disposed in Finally even when a delete fails.
        Dim NewSession As DALSession = GEDEntite.DALFactory.OpenSession

        'Récupère tout les raccourci NON supprimés associés a cet objet !
        Try
            Dim raccListe As New RaccourcisList
            ' The freshly created list is replaced by the fetched one; only shortcuts not yet
            ' soft-deleted are returned.
            raccListe = Me.FetchRaccourciListByIdCible(IDCible)

            For Each objRaccourci As Raccourci In raccListe
                ' Shortcuts are deleted one at a time, so a failure stops the loop after the
                ' earlier ones have already been passed to Delete.
                objRaccourci.Delete(NewSession)
            Next


        Catch conExc As DALException

            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllRaccourci'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllRaccourci") & exc.Message, exc)

        Finally
            NewSession.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Permanently removes the shortcuts of a target that are already soft-deleted; live shortcuts
    ''' are left alone.
    ''' </summary>
    Public Sub DeleteAllRaccourciPermanently(ByVal IDCible As Long) Implements IRaccourciDAL.DeleteAllRaccourciPermanently
        'Récupèrer tous les raccourcis SUPPRIMES
        Try
            Dim raccListe As New RaccourcisList
            raccListe = Me.FetchRaccourciListByIdCibleSupprime(IDCible)

            For Each objRaccourci As Raccourci In raccListe
                ' If the session has no transaction, each call opens and commits its own, so a
                ' failure midway leaves the earlier shortcuts permanently deleted.
                Me.DeleteRaccourciPermanently(objRaccourci)
            Next

        Catch exc As Exception

            ' Every exception is wrapped, including a DALException rethrown by
            ' DeleteRaccourciPermanently, which then ends up wrapped twice.
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllRaccourci'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllRaccourci") & exc.Message, exc)

        End Try
    End Sub

#End Region

#Region "FETCH"
    ''' <summary>
    ''' Lightweight listing: rows go through CreateRaccourciFromDataReader and FetchObjet is not
    ''' called, so only ID, title and description are filled.
    ''' </summary>
    Public Function FetchRaccourciList(ByVal IDCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciList

        Dim objListRaccourci As New RaccourcisList
        Dim objReaderRaccourci As OracleDataReader = Nothing
        Dim cmdRaccourci As OracleCommand = Nothing
        Dim strFetchRaccourcis As String = SQLFETCHRACCOURCILIST

        Try
            cmdRaccourci = OracleCommon.CreateOracleTextCommand(strFetchRaccourcis, Me.ConnexionOracle)
            Session.BindToTransaction(cmdRaccourci)

            OracleCommon.AddParamToCommand(cmdRaccourci, "idcible", OracleDbType.Int64, IDCible)

            objReaderRaccourci = cmdRaccourci.ExecuteReader()
            While objReaderRaccourci.Read()

                objListRaccourci.Add(CreateRaccourciFromDataReader(objReaderRaccourci))

            End While

        Catch conExc As DALException

            m_logger.Error("Erreur à l'exécution de la fonction FetchRaccourciList'", conExc)
            Throw

        Catch exc As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciList'", exc)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciList") & exc.Message, exc)

        Finally

            If (objReaderRaccourci IsNot Nothing) AndAlso Not objReaderRaccourci.IsClosed Then
                objReaderRaccourci.Close()
                objReaderRaccourci.Dispose()
            End If


            If (cmdRaccourci IsNot Nothing) Then cmdRaccourci.Dispose()

        End Try

        Return objListRaccourci

    End Function

    ''' <summary>
    ''' Maps a row of SQLFETCHRACCOURCILIST. Ordinal 0 there is objet.IdParent, so that value is
    ''' what ends up in ID.
    ''' </summary>
    Private Function CreateRaccourciFromDataReader(ByRef objReader As OracleDataReader) As Raccourci

        Dim raccourci As New Raccourci

        raccourci.ID = objReader.GetInt64(0)
        ' Path and Racc are always set to empty strings, since the query returns nothing for them.
        raccourci.Path = String.Empty

        ' A NULL title or description leaves the property at its default; non-null values go
        ' through the inherited EncodeString.
        If Not objReader.IsDBNull(1) Then raccourci.TitreRacc = EncodeString(objReader.GetString(1))
        If Not objReader.IsDBNull(2) Then raccourci.descriptionRacc = EncodeString(objReader.GetString(2))

        'objetFullName
        raccourci.Racc = String.Empty

        Return raccourci

    End Function
#End Region

End Class
