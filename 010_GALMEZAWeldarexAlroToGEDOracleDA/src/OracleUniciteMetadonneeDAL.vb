' Reads and writes uniqueness metadata groups in the Oracle table GED_GRPUNICITEMETADONNEE, and
' links groups to metadata models in ged_groupeModeleMetadonnee, using the connection held by the
' inherited Session. Both fetch methods select the same eight columns in the same order and pass
' each row to CreateGroupeUniciteFromDataReader, which maps the columns by position. Save and
' Update first ask the object to refresh its audit properties, then bind the object's values as
' parameters. Delete and AddModelToGroup open, commit and roll back their own transaction only
' when the session has none. Failures inside the Try blocks are logged through the shared logger
' and rethrown as DALException, except a missing record or an existing DALException in the single
' fetch.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.Common

Imports Oracle.DataAccess.Types
Imports Oracle.DataAccess.Client

Public Class OracleUniciteMetadonneeDAL
    Inherits BaseDAL
    Implements IUniciteMetadonneeDAL

#Region " Private constants "
    ''' <summary>
    ''' Formatted with the command name, then followed by the inner exception's message. For
    ''' example, "AddModelToGroup" gives "...execute the 'AddModelToGroup' command on the Oracle
    ''' data source: " plus ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Shared by every instance of this class, so all DAL calls here log through one logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' The column order here must match the ordinals 0 to 7 read in
    ''' CreateGroupeUniciteFromDataReader.
    ''' </summary>
    Private Const SQLFETCHMETADATAGROUPE As String = "SELECT id, nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_GRPUNICITEMETADONNEE"

#End Region

#Region "Private Properties"
    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            ' CType raises InvalidCastException if the session's connection is not an
            ' OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

#Region " IUniciteMetadonneeDAL members "
    ''' <overloads>Recherche un groupe des métadonnées par champ</overloads>
    ''' <summary>Recupere un groupe d'unicité des métadonnées selon la recherche dans le groupe</summary>
    Public Function FetchGroupUniciteMetadonneeList(Optional ByVal checkOnlyUseInEditing As String = Nothing) As SortableBindingList(Of GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.FetchGroupUniciteMetadonneeList

        ' An empty table leaves this list empty rather than Nothing.
        Dim objGroupes As New SortableBindingList(Of GroupeUniciteMetadonnee)
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim sql As String = SQLFETCHMETADATAGROUPE

        Try
            ' Unlike the other commands in this class, this one is not passed to
            ' Session.BindToTransaction.
            objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)

            objReader = objCommand.ExecuteReader()

            ' Each row becomes a new object, appended in the order the reader returns the rows.
            While objReader.Read
                objGroupes.Add(CreateGroupeUniciteFromDataReader(objReader))
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonneeList'", ex)
            ' Any failure, including one from the row mapping, reaches the caller as a
            ' DALException with the original kept as its inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeList") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objGroupes

    End Function

    ''' <overloads>Recherche une instance de métadonnée par numéro de groupeID</overloads>
    ''' <summary>Récupère un groupe de métadonnées selon un numéro de groupeID.</summary>
    ''' <param name="groupID">Numéro stable auquel est reliée la instance de métadonnée voulue.</param>
    ''' <returns>Une instance de <see cref="GroupeUniciteMetadonnee">GroupeMetadonnee</see>
    ''' correspondant à l'enregistrement recherché.</returns>
    ''' <exception cref="RecordInexistantException">Aucun enregistrement n'a été trouvé avec le GroupeID spécifié</exception>
    Public Function FetchUniciteMetadonnee(ByVal groupID As Long) As GroupeUniciteMetadonnee Implements IUniciteMetadonneeDAL.FetchUniciteMetadonnee

        ' This instance is replaced by the mapped row when one is found; otherwise the method
        ' throws, so it is never returned empty.
        Dim objGroupeMetadonnee As New GroupeUniciteMetadonnee
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        ' Uses the same column list as SQLFETCHMETADATAGROUPE, so the positional mapping also
        ' applies here.
        Dim sql As String = "SELECT id, nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_GRPUNICITEMETADONNEE WHERE id = :UniciteID"

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "UniciteID", OracleDbType.Int64, groupID)

            objReader = objCommand.ExecuteReader()

            ' Only the first row is mapped; any further rows are ignored.
            If objReader.Read Then

                'Remplir l'objet instance de métadonnée avec les informations récupérées
                objGroupeMetadonnee = CreateGroupeUniciteFromDataReader(objReader)
            Else
                ' Thrown inside the Try so that the next handler can let it through unchanged.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & groupID)
            End If
        Catch ex As RecordInexistantException

            ' Listed ahead of the general handler, so the not-found case reaches the caller
            ' unwrapped and unlogged.
            Throw

        Catch ex As DALException

            ' An existing DALException is logged but rethrown as is, so it is not wrapped a second
            ' time.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchUniciteMetadonnee'", ex)
            Throw

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchUniciteMetadonnee") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objGroupeMetadonnee

    End Function

    ''' <overloads>Sauvegarde un objet MDGroupe.</overloads>
    ''' <summary>Persiste une nouvele instance de groupe de métadonnée dans la source de données.</summary>
    ''' <param name="objMDGroupe">Objet  <see cref="GroupeUniciteMetadonnee">GroupeUniciteMetadonnee</see>
    ''' à persister.</param>
    Public Sub SaveGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.SaveGroupeUniciteMetadonnee

        Dim objCommand As OracleCommand = Nothing

        Dim objMDG As GroupeUniciteMetadonnee = objMDGroupe

        Try

            ' The id column is not supplied, so its value comes from the database, and the
            ' object's Id is not updated by this method.
            objCommand = OracleCommon.CreateOracleTextCommand("INSERT INTO GED_GRPUNICITEMETADONNEE (nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue) VALUES (:nom, :avertissement, :Creele, :CreePar, :Modifiele, :ModifiePar, :jsonvalue)", DataSourceConnection)

            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "nom", OracleDbType.Varchar2, objMDG.Nom)
            ' A missing warning is sent as an empty string instead of Nothing.
            If objMDG.Avertissement Is Nothing Then
                OracleCommon.AddParamToCommand(objCommand, "avertissement", OracleDbType.Varchar2, "")
            Else
                OracleCommon.AddParamToCommand(objCommand, "avertissement", OracleDbType.Varchar2, objMDG.Avertissement)
            End If

            'Mettre à jour les dates de création et de modification.
            objMDG.ModifyDateCreeUserProperties()

            ' These audit parameters read the object's values after ModifyDateCreeUserProperties
            ' has run, so that call must stay above them.
            OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.TimeStamp, objMDG.CreerLe)
            OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, objMDG.CreerPar)
            OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, objMDG.ModifieLe)
            OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objMDG.ModifiePar)

            OracleCommon.AddParamToCommand(objCommand, "jsonvalue", OracleDbType.Varchar2, objMDG.JsonValue)

            ' Runs in the session's current transaction if there is one; this method neither
            ' begins nor commits one.
            objCommand.ExecuteNonQuery()

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction SaveGroupeUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveGroupeUniciteMetadonnee") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>Met à jour un objet MDGroupe existant dans la source de données sous-jacente.</summary>
    ''' <param name="objMDGroupe">Objet <see cref="GroupeUniciteMetadonnee">
    ''' GroupeUniciteMetadonnee</see> à  mettre à jour.</param>
    Public Sub UpdateGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.UpdateGroupeUniciteMetadonnee

        Dim objCommand As OracleCommand = Nothing

        Dim objMDGroupeU As GroupeUniciteMetadonnee = objMDGroupe

        Try
            ' The creation columns are left out, so creele and creepar keep their stored values.
            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE GED_GRPUNICITEMETADONNEE SET nom =:nom, avertissement =:avertissement, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar , JSONVALUE= :JsonValue WHERE id = :ID", DataSourceConnection)

            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "nom", OracleDbType.Varchar2, objMDGroupeU.Nom)
            If objMDGroupeU.Avertissement Is Nothing Then
                OracleCommon.AddParamToCommand(objCommand, "avertissement", OracleDbType.Varchar2, "")
            Else
                OracleCommon.AddParamToCommand(objCommand, "avertissement", OracleDbType.Varchar2, objMDGroupeU.Avertissement)
            End If
            ' The row is chosen by the object's Id. If no row has that Id, nothing changes and no
            ' error is raised, because the row count from ExecuteNonQuery is not checked.
            OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, objMDGroupeU.Id)

            'Mettre à jour les dates de modification.
            objMDGroupeU.ModifyDateModifUserProperties()

            ' Bound after ModifyDateModifUserProperties so that the refreshed modification values
            ' are written.
            OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, objMDGroupeU.ModifieLe)
            OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objMDGroupeU.ModifiePar)
            OracleCommon.AddParamToCommand(objCommand, "JsonValue", OracleDbType.Varchar2, objMDGroupeU.JsonValue)

            ' Like Save, this relies on the caller's transaction, if any, to commit the change.
            objCommand.ExecuteNonQuery()


        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateGroupeMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateGroupeMetadonnee") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>Supprime un groupeUniciteMetadonnee de la source de données à partir de son identifiant unique</summary>
    ''' <overloads>Supprime un groupeUniciteMetadonnee.</overloads>
    ''' <param name="groupID">Identifiant unique du groupe de métadonnées à supprimer.</param>
    Public Sub DeleteGroupeUniciteMetadonnee(ByVal groupID As Long) Implements IUniciteMetadonneeDAL.DeleteGroupeUniciteMetadonnee

        Dim sql As String = "DELETE FROM GED_GRPUNICITEMETADONNEE WHERE id = :groupID"
        Dim objCommand As OracleCommand = Nothing
        Dim bolTransactionCreated As Boolean

        ' BeginTransaction is called before the Try, so an exception from it reaches the caller
        ' without the DALException wrapping or logging.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bolTransactionCreated = True
            Session.BeginTransaction()
        End If

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "groupID", OracleDbType.Int64, groupID)

            objCommand.ExecuteNonQuery()

            ' Commits only a transaction this method opened; a transaction opened by the caller is
            ' left for the caller to commit.
            If bolTransactionCreated Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            ' Rolls back only its own transaction. In a caller's transaction, the caller must
            ' decide whether to roll back.
            If bolTransactionCreated Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteGroupeUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteGroupeUniciteMetadonnee") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <overloads>Ajoute un ModeleMetadonnee du groupe.</overloads>
    ''' <summary>Ajoute un modèle de métadonnée au groupe de métadonnée par 
    ''' numéro de groupeID et numéro de modeleID.</summary>
    Public Sub AddModelToGroup(ByVal groupeMetadonneeID As Long, ByVal modeleMetadonneeID As Long) Implements IUniciteMetadonneeDAL.AddModelToGroup

        Dim sql As String

        Dim objCommand As OracleCommand = Nothing
        Dim madeTransaction As Boolean = False

        Try
            ' Unlike Delete, this check is inside the Try, so a failure to begin the transaction
            ' is logged and wrapped too.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                madeTransaction = True
                Session.BeginTransaction()
            End If

            ' Adds one link row between a group and a model. This method does not check that
            ' either id exists or that the link is new.
            sql = "INSERT INTO ged_groupeModeleMetadonnee (idGroupe, idModele) VALUES (:idGroupe, :idModele)"

            objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)

            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "idGroupe", OracleDbType.Int64, groupeMetadonneeID)
            OracleCommon.AddParamToCommand(objCommand, "idModele", OracleDbType.Int64, modeleMetadonneeID)

            objCommand.ExecuteNonQuery()

            ' With a caller's transaction, the insert stays pending until the caller commits.
            If madeTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            If madeTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction AddModelToGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddModelToGroup") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub


#End Region

#Region " Private methods "

    Private Function CreateGroupeUniciteFromDataReader(ByRef objReader As OracleDataReader) As GroupeUniciteMetadonnee

        ' Properties whose column is DBNull keep the values set by this constructor.
        Dim objGroupeMetadonnee As New GroupeUniciteMetadonnee()

        With objReader

            ' The id is read without a DBNull check, so a null id would throw here and reach the
            ' caller as a DALException.
            objGroupeMetadonnee.Id = .GetInt64(0)

            ' Text columns pass through EncodeString before being stored on the object.
            If Not .IsDBNull(1) Then
                objGroupeMetadonnee.Nom = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                objGroupeMetadonnee.Avertissement = EncodeString(.GetString(2))
            End If

            ' Date columns are read with GetDateTime.
            If Not .IsDBNull(3) Then
                objGroupeMetadonnee.CreerLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                objGroupeMetadonnee.CreerPar = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objGroupeMetadonnee.ModifieLe = .GetDateTime(5)
            End If
            If Not .IsDBNull(6) Then
                objGroupeMetadonnee.ModifiePar = EncodeString(.GetString(6))
            End If

            ' The JSON text is stored as read, without the EncodeString step used for the other
            ' text columns.
            If Not .IsDBNull(7) Then
                objGroupeMetadonnee.JsonValue = .GetString(7)
            End If

        End With

        ' The reader is not advanced or closed here; the calling method controls its position and
        ' closes it.
        Return objGroupeMetadonnee
    End Function


#End Region

End Class
