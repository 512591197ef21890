Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Linq
Imports GALMEZA.Weldarex.AlroTo.Commun.entity.entity
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' '''<para>Classe de gestion des données VouteModeleDeclassement </para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class OracleVouteModeleDeclassementDAL
    Inherits BaseDAL
    Implements IVouteModeleDeclassementDAL


#Region " Constantes "

    ''' <summary>
    ''' {0} takes the operation name; the caught exception's message is appended after the
    ''' formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "


    ''' <summary>
    ''' Selectionne les info de la table VouteModeleDeclassement s'il existe en base.
    ''' </summary>
    Private Const SQLFETCHVOUTEMODELEDECLASSEMENT As String =
        "SELECT ID, MODELE FROM VOUTE_MODELEDECLASSEMENT"

#End Region

#Region " Membres "

    ''' <summary>
    ''' Shared, so all instances log through one logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Renvoi la connexion spécifique Oracle
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' DirectCast requires the session's connection to be an OracleConnection instance,
            ' otherwise it throws InvalidCastException.
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Permet de modifier un VouteModeleDeclassement
    ''' </summary>
    ''' <param name="obj">Un item VouteModeleDeclassement </param>
    ''' <remarks></remarks>
    Public Sub UpdateVouteModeleDeclassement(ByVal obj As VouteModeleDeclassement) Implements IVouteModeleDeclassementDAL.UpdateVouteModeleDeclassement
        ' Writes Modele to the row with obj.Id. No transaction of its own is opened; the
        ' statement runs in the session's transaction when one is open. A missing ID updates
        ' nothing and raises no error.
        Dim objSqlCommand As OracleCommand = Nothing
        Dim sSql As String
        Dim strError As String

        Try
            With obj
                sSql = "UPDATE VOUTE_MODELEDECLASSEMENT SET MODELE=:MODELE WHERE ID = :ID"
                objSqlCommand = OracleCommon.CreateOracleTextCommand(sSql, DataSourceConnection)
                Session.BindToTransaction(objSqlCommand)

                OracleCommon.AddParamToCommand(objSqlCommand, "MODELE", OracleDbType.Varchar2, .Modele)
                OracleCommon.AddParamToCommand(objSqlCommand, "ID", OracleDbType.Int64, .Id)

                objSqlCommand.ExecuteNonQuery()

            End With

        Catch exception As Exception
            strError = "Erreur à l'exécution de la fonction 'UpdateVouteModeleDeclassement'"
            m_logger.Error(strError, exception)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateVouteModeleDeclassement") & exception.Message, exception)
        Finally
            If (Not (objSqlCommand Is Nothing)) Then
                objSqlCommand.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Permet de créer un enregistrement dans la table VouteModeleDeclassement
    ''' </summary>
    ''' <param name="obj">un item VouteModeleDeclassement</param>
    ''' <remarks></remarks>
    Public Sub SaveVouteModeleDeclassement(ByVal obj As VouteModeleDeclassement) Implements IVouteModeleDeclassementDAL.SaveVouteModeleDeclassement
        ' Inserts a row carrying only MODELE. The ID is neither sent nor read back, so obj.Id
        ' keeps whatever it held. Like the update, no transaction of its own is opened.
        Dim objSqlCommand As OracleCommand = Nothing

        Dim sSql As String

        Try
            With obj


                sSql =
                    "INSERT INTO VOUTE_MODELEDECLASSEMENT (MODELE) VALUES (:MODELE)"

                objSqlCommand = OracleCommon.CreateOracleTextCommand(sSql, DataSourceConnection)
                Session.BindToTransaction(objSqlCommand)
                OracleCommon.AddParamToCommand(objSqlCommand, "MODELE", OracleDbType.Varchar2, .Modele)

                objSqlCommand.ExecuteNonQuery()

            End With

        Catch exception As Exception
            ' Log de l'erreur
            ' Renvoi l'exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveVouteModeleDeclassement'", exception)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveVouteModeleDeclassement") & exception.Message, exception)
        Finally
            If (Not (objSqlCommand Is Nothing)) Then
                objSqlCommand.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Permet de supprimmer un enregistrement dans la table VouteModeleDeclassement
    ''' </summary>
    ''' <param name="Id">Une clé unique VouteModeleDeclassement</param>
    ''' <remarks></remarks>
    Public Sub DeleteVouteModeleDeclassement(ByVal Id As Long) Implements IVouteModeleDeclassementDAL.DeleteVouteModeleDeclassement
        ' Deletes the row with this ID; a missing ID deletes nothing, without error.
        Dim sSql As String = "DELETE FROM VOUTE_MODELEDECLASSEMENT WHERE ID = :ID"
        Dim objSqlCommand As OracleCommand = Nothing
        Dim boolInternalTransaction As Boolean


        ' NoTransaction means no transaction is open: the method then opens its own, commits it on
        ' success and rolls it back on failure. Otherwise it joins the caller's transaction
        ' and leaves the outcome to the caller.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            boolInternalTransaction = True
            Session.BeginTransaction()
        End If

        Try

            objSqlCommand = OracleCommon.CreateOracleTextCommand(sSql, DataSourceConnection)
            Session.BindToTransaction(objSqlCommand)

            OracleCommon.AddParamToCommand(objSqlCommand, "ID", OracleDbType.Int64, Id)

            objSqlCommand.ExecuteNonQuery()

            If boolInternalTransaction Then
                Session.CommitTransaction()
            End If

        Catch exception As Exception
            If boolInternalTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVouteModeleDeclassement'", exception)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVouteModeleDeclassement") & exception.Message, exception)
        Finally

            ' Garbage collection
            If (Not (objSqlCommand Is Nothing)) Then
                objSqlCommand.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Permet de sélectionner un item de la table VouteModeleDeclassement
    ''' </summary>
    ''' <param name="Id">le Clé unique de la ligne à sélectionner</param>
    ''' <returns>L'objet VouteModeleDeclassement </returns>
    ''' <remarks></remarks>
    Public Function FetchVouteModeleDeclassement(ByVal Id As Long) As VouteModeleDeclassement Implements IVouteModeleDeclassementDAL.FetchVouteModeleDeclassement
        ' Replaced by the row read; an empty object is never returned, since a missing row
        ' throws.
        Dim objVouteModeleDeclassement = New VouteModeleDeclassement()

        Dim sSql As String = "SELECT ID, MODELE FROM VOUTE_MODELEDECLASSEMENT WHERE ID = :Id"
        Dim objSqlReader As OracleDataReader = Nothing
        Dim objSqlCommand As OracleCommand = Nothing

        Try

            objSqlCommand = OracleCommon.CreateOracleTextCommand(sSql, DataSourceConnection)
            Session.BindToTransaction(objSqlCommand)

            OracleCommon.AddParamToCommand(objSqlCommand, "Id", OracleDbType.Int64, Id)

            objSqlReader = objSqlCommand.ExecuteReader()

            ' Lecture et alimentation des données (1 seul item normalement)
            If (objSqlReader.Read()) Then
                objVouteModeleDeclassement = CreateVouteModeleDeclassementFromDataReader(objSqlReader)
            Else
                ' Renvoi l'exception
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If

        Catch exception As RecordInexistantException
            ' Not-found passes through unlogged and unwrapped, so callers can tell a missing
            ' row from a data-source failure. These specific catches must stay ahead of the
            ' generic Exception catch, which would otherwise take them first.
            Throw
        Catch exception As DALException
            ' Log de l'erreur
            m_logger.Error("Erreur à l'exécution de la fonction FetchVouteModeleDeclassement'", exception)
            ' Already a DALException: logged and rethrown as is, so it is not wrapped twice.
            Throw
        Catch exception As Exception
            ' Log de l'erreur

            m_logger.Error("Erreur à l'exécution de la fonction FetchVouteModeleDeclassement'", exception)


            ' Renvoi l'exception

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchVouteModeleDeclassement") & exception.Message, exception)
        Finally
            ' Garbage collection
            If (Not (objSqlCommand Is Nothing)) Then
                objSqlCommand.Dispose()
            End If
            ' Closed only when still open; the reader is Nothing if ExecuteReader never ran.
            If (Not (objSqlReader Is Nothing) AndAlso Not (objSqlReader.IsClosed)) Then

                objSqlReader.Close()
            End If
        End Try

        Return objVouteModeleDeclassement
    End Function

    ''' <summary>
    ''' Charge l'ensemble des items VouteModeleDeclassement
    ''' </summary>
    ''' <returns>Une liste d'objets VouteModeleDeclassement </returns>
    ''' <remarks></remarks>
    Public Function FetchVouteModeleDeclassementList() As SortableBindingList(Of VouteModeleDeclassement) Implements IVouteModeleDeclassementDAL.FetchVouteModeleDeclassementList
        ' Returns an empty list when the table has no rows.
        Dim colVouteModeleDeclassement = New SortableBindingList(Of VouteModeleDeclassement)
        Dim objSqlReader As OracleDataReader = Nothing
        Dim objSqlCommand As OracleCommand = Nothing


        Try

            ' No WHERE and no ORDER BY: all rows, in whatever order the database returns them.
            objSqlCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHVOUTEMODELEDECLASSEMENT, DataSourceConnection)


            objSqlReader = objSqlCommand.ExecuteReader()

            While (objSqlReader.Read())
                colVouteModeleDeclassement.Add(CreateVouteModeleDeclassementFromDataReader(objSqlReader))
            End While

        Catch exception As Exception
            ' Log de l'erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchVouteModeleDeclassementList'", exception)
            ' Renvoi l'exception
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchVouteModeleDeclassementList") & exception.Message, exception)
        Finally

            ' Garbage collection
            If (Not (objSqlCommand Is Nothing)) Then
                objSqlCommand.Dispose()
            End If

            If (Not (objSqlReader Is Nothing) AndAlso Not (objSqlReader.IsClosed)) Then

                objSqlReader.Close()
            End If

        End Try
        Return colVouteModeleDeclassement
    End Function

    ''' <summary>
    ''' Retourne un objet VouteModeleDeclassement initialisé avec les données du reader
    ''' </summary>
    ''' <param name="objReader ">le reader contenant les données</param>
    ''' <returns>A VouteModeleDeclassement object containing the data from the data reader.</returns>
    ''' <remarks></remarks>
    Private Function CreateVouteModeleDeclassementFromDataReader(ByRef objReader As OracleDataReader) As VouteModeleDeclassement

        ' Reads columns by position, so every query feeding this must select ID first and
        ' MODELE second, as both queries here do. ID must be non-NULL; a NULL MODELE leaves
        ' Modele at its default.
        Dim objVouteModeleDeclassement = New VouteModeleDeclassement()

        With objReader
            objVouteModeleDeclassement.Id = .GetInt64(0)

            If (Not .IsDBNull(1)) Then

                objVouteModeleDeclassement.Modele = EncodeString(.GetString(1))
            End If

        End With
        Return objVouteModeleDeclassement
    End Function

#End Region


End Class
