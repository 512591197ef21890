Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports System.Text

Namespace Council
    ''' <summary>
    ''' This class reads and writes CSP_RESULTVOTEDESCRIPTION through the session's connection.
    ''' Writes commit or roll back only a transaction they opened themselves.
    ''' </summary>
    Public Class OracleCouncilSessionResultVoteDescriptionDAL
        Inherits BaseDAL
        Implements ICouncilSessionResultVoteDescriptionDAL

#Region " CONSTANTS "

        ''' <summary>Message d'erreur à renvoyer aux couches hautes</summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command " & _
                                               "on the Mssql data source: "

        ''' <summary>Requête SQL de suppression d'une ligne de la table CSP_RESULTVOTEDESCRIPTION</summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_RESULTVOTEDESCRIPTION WHERE Id = :Id"

        ''' <summary>Requête SQL d'insertion d'une ligne de la table CSP_RESULTVOTEDESCRIPTION</summary>
        Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); BEGIN " & _
            "    INSERT INTO CSP_RESULTVOTEDESCRIPTION (IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2) " & _
            "VALUES (:idconvention, :creele, :creepar, :modifiele, :modifiepar, :description, :itemorder, :hidenumreso, :description_2 )  " & _
            "    returning id into :Id; " & _
            "END;"

        ''' <summary>Requête SQL de mise à jour d'une ligne de la table CSP_RESULTVOTEDESCRIPTION</summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_RESULTVOTEDESCRIPTION SET IDCONVENTION=:idconvention, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, DESCRIPTION=:description, ITEMORDER=:itemorder, HIDENUMRESO=:hidenumreso, DESCRIPTION_2=:description_2 " & _
            "WHERE Id = :id "

        ''' <summary>Requête SQL de base de sélection d'enregistrements de la table CSP_RESULTVOTEDESCRIPTION</summary>
        Private Const SQL_SELECT As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 FROM CSP_RESULTVOTEDESCRIPTION"


#End Region

#Region " MEMBERS "

        ''' <summary>Gestionnaire de log</summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " PROPERTIES "

        ''' <summary>
        ''' Connexion à la source de données
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
            Get
                ' DirectCast throws InvalidCastException if the session's connection is not an
                ' OracleConnection.
                Return DirectCast(Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
            End Get
        End Property

#End Region

#Region " CONSTRUCTEUR "

#End Region

#Region " ICouncilSessionResultVoteDescriptionDAL Implementation "

        ''' <summary>
        ''' Supprimer un enregistrement de la table CSP_RESULTVOTEDESCRIPTION
        ''' </summary>
        ''' <param name="id">Clé primaire de l'enregistrement à supprimer</param>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionResultVoteDescriptionDAL.Delete
            Dim deleteCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim isAutoCommit As Boolean
            ' A transaction is opened only when the session is in AutoCommit. Inside a caller's
            ' transaction, this method neither commits nor rolls back, and the caller decides the
            ' outcome.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isAutoCommit = True
                'Init de la transaction si pas de transaction en cours
                Me.Session.BeginTransaction()
            End If
            Try

                'Création et initialisation de la commande d'exécution
                deleteCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, Me.DataSourceConnection)

                'Ajouter la commande au scope de la transaction
                Me.Session.BindToTransaction(deleteCommand)

                'Ajout des arguments à la commande
                OracleCommon.AddParamToCommand(deleteCommand, "Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, id)

                ' Passer l'ordre à la base de données pour l'exécution de la requête
                deleteCommand.ExecuteNonQuery()

                ' The commit happens only when this method opened the transaction. Otherwise the
                ' delete becomes durable only when the caller commits.
                If isAutoCommit Then
                    Me.Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                ' The rollback happens only for a transaction opened here. A caller's transaction
                ' is left open for the caller to roll back after the DALException.
                If isAutoCommit Then
                    Me.Session.RollbackTransaction()
                End If

                ' The message is ERRORMESSAGE with the command name filled in, followed by the
                ' original message. The original exception is kept as the inner exception.
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)

                'Envoi d'une exception spéciale
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)

            Finally
                If Not deleteCommand Is Nothing Then
                    deleteCommand.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Renvoi d'un ResultVoteDescription
        ''' </summary>
        ''' <param name="id">Clé primaire de l'enregistrement à renvoyer</param>
        ''' <returns>Un ResultVoteDescription</returns>
        Public Function [Get](ByVal id As Long) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Get
            ' This default is always replaced or never returned, because a missing row throws.
            Dim entity As New CouncilSession_ResultVoteDescription
            Dim selectQuery As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 FROM CSP_RESULTVOTEDESCRIPTION WHERE Id = :id"
            Dim resultReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Dim getCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

            Try
                'Création et initialisation de la commande d'exécution
                getCommand = OracleCommon.CreateOracleTextCommand(selectQuery, Me.DataSourceConnection)

                'Ajouter la commande au scope de la transaction
                Me.Session.BindToTransaction(getCommand)

                'Ajout des arguments à la commande
                OracleCommon.AddParamToCommand(getCommand, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, id)
                'Passer l'ordre à la base de données pour l'exécution de la requête
                resultReader = getCommand.ExecuteReader()

                'Si le lecteur à des résultats
                If resultReader.Read Then
                    'Créer l'enregistrement de part la requete SQL
                    entity = CreateCouncilSessionResultVoteDescriptioneFromDataReader(resultReader)
                Else
                    ' A missing row is an error here, not an empty entity. Callers receive
                    ' RecordInexistantException.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to ResultVoteDescription ID #" & id)
                End If
            Catch ex As RecordInexistantException
                ' Not-found is rethrown as is and not logged. Callers can then tell a missing row
                ' apart from a data source failure.
                Throw
            Catch ex As DALException
                ' This is already a DALException, so it is logged and rethrown without wrapping a
                ' second time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)

                'Envoi d'une exception spéciale
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

            Finally
                ' The reader is closed and disposed only while still open. The command is disposed
                ' separately below.
                If Not resultReader Is Nothing AndAlso Not resultReader.IsClosed Then
                    resultReader.Close()
                    resultReader.Dispose()
                End If
                If Not getCommand Is Nothing Then
                    getCommand.Dispose()
                End If
            End Try

            Return entity
        End Function

        ''' <summary>
        ''' Renvoi d'un ResultVoteDescription
        ''' </summary>
        ''' <param name="id">Clé primaire de l'enregistrement à renvoyer</param>
        ''' <returns>Un ResultVoteDescription</returns>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Get
            ' This delegates to Get(id).
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Renvoi de tous les enregistrements de la table ResultVoteDescription
        ''' </summary>
        ''' <returns>Une collection</returns>
        Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
            ' This delegates to the three-argument overload, which filters by agreement.
            Return Me.GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Renvoi de tous les enregistrements de la table ResultVoteDescription
        ''' </summary>
        ''' <returns>Une collection</returns>
        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As Commun.SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
            Return Me.GetAll(Nothing, Nothing, idConvention)
        End Function



        ''' <summary>
        ''' Renvoi de tous les enregistrements de la table ResultVoteDescription
        ''' </summary>
        ''' <returns>Une collection</returns>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
            Dim allEntity As New Commun.SortableBindingList(Of CouncilSession_ResultVoteDescription)
            Dim resultReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Dim selectCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim strWhere As New StringBuilder

            Try
                'Création et initialisation de la commande d'exécution
                selectCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT, Me.DataSourceConnection)

                'Ajouter la commande au scope de la transaction
                Me.Session.BindToTransaction(selectCommand)


                ' This filter is always applied. Save stores a ConventionId of 0 as NULL, and NULL
                ' never equals a bound value, so GetAll(0) does not return those rows.
                strWhere.Append(" where CSP_RESULTVOTEDESCRIPTION.idconvention = :idconvention ")
                OracleCommon.AddParamToCommand(selectCommand, "idconvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, idConvention)


                If strWhere.Length > 0 Then
                    ' The leading space in the WHERE text is required, because SQL_SELECT ends
                    ' directly on the table name.
                    selectCommand.CommandText &= strWhere.ToString()
                End If

                'Execution de la requete
                resultReader = selectCommand.ExecuteReader()

                'Si le lecteur à des résultats
                If resultReader.HasRows Then

                    'Boucler sur les lignes renvoyées
                    While resultReader.Read

                        'Créer l'enregistrement de part la requete SQL
                        allEntity.Add(CreateCouncilSessionResultVoteDescriptioneFromDataReader(resultReader))

                    End While
                End If
            Catch ex As Exception
                ' Every exception is wrapped here, including DALException, unlike Get and
                ' GetByDescription.
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)

                'Envoi d'une exception spéciale
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)

            Finally
                If Not resultReader Is Nothing AndAlso Not resultReader.IsClosed Then
                    resultReader.Close()
                    resultReader.Dispose()
                End If
                If Not selectCommand Is Nothing Then
                    selectCommand.Dispose()
                End If
            End Try

            ' No match gives an empty list, not an exception. The rows have no defined order
            ' because there is no ORDER BY.
            Return allEntity
        End Function

        ''' <summary>
        ''' Renvoi de tous les enregistrements de la table ResultVoteDescription
        ''' </summary>
        ''' <returns>Une collection</returns>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
            Return Me.GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Fonction d'enregistrement d'une entité dans la source de données
        ''' </summary>
        ''' <param name="entity">L'entité à enregistrer</param>
        ''' <returns>L'entité enregistrée</returns>
        Public Function Save(ByVal entity As CouncilSession_ResultVoteDescription) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Save
            Dim isAutoCommit As Boolean
            ' BeginTransaction runs before Try. If it fails, that exception is not wrapped and no
            ' rollback is attempted.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isAutoCommit = True
                'Init de la transaction si pas de transaction en cours
                Me.Session.BeginTransaction()
            End If
            Dim saveCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Try
                With entity
                    ' An Id of 0 marks a new row and takes the insert path. Any other Id is
                    ' treated as an update. An update whose Id matches no row affects zero rows
                    ' and raises no error.
                    If .Id = 0 Then
                        'Insert
                        saveCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(saveCommand)
                        ' Parameters are added in a different order from the placeholders in
                        ' SQL_INSERT. Reordering either side stays correct only if the command
                        ' binds by name.
                        OracleCommon.AddParamToCommand(saveCommand, "description", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description)

                        ' A ConventionId of 0 is written as NULL. When reading, the NULL column is
                        ' skipped, so the entity's ConventionId is left unset.
                        If .ConventionId = 0 Then
                            OracleCommon.AddParamToCommand(saveCommand, "idconvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(saveCommand, "idconvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .ConventionId)
                        End If

                        ' This must stay before the four audit parameters below. They read
                        ' CreerLe, CreerPar, ModifieLe and ModifiePar from the entity after this
                        ' call.
                        .ModifyDateCreeUserProperties()
                        OracleCommon.AddParamToCommand(saveCommand, "Creele", Global.Oracle.DataAccess.Client.OracleDbType.Date, .CreerLe)
                        OracleCommon.AddParamToCommand(saveCommand, "CreePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .CreerPar)
                        OracleCommon.AddParamToCommand(saveCommand, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.Date, .ModifieLe)
                        OracleCommon.AddParamToCommand(saveCommand, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .ModifiePar)
                        OracleCommon.AddParamToCommand(saveCommand, "itemorder", Global.Oracle.DataAccess.Client.OracleDbType.Int32, .ItemOrder)
                        ' HideNumReso is stored as a character. The reader turns it back with
                        ' SetBooleanFromChar, so both conversions must change together.
                        OracleCommon.AddParamToCommand(saveCommand, "hidenumreso", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.HideNumReso))
                        ' An empty or null Description2 is stored as NULL. When reading, that
                        ' column is skipped and Description2 is left unset.
                        If String.IsNullOrEmpty(.Description2) Then
                            OracleCommon.AddParamToCommand(saveCommand, "description_2", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(saveCommand, "description_2", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description2)
                        End If

                        'Ajout du parametre pour la suite
                        Dim idParam As New Global.Oracle.DataAccess.Client.OracleParameter(":Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64)
                        idParam.Direction = ParameterDirection.Output
                        saveCommand.Parameters.Add(idParam)

                        ' Id is set on the entity only after the insert succeeds. A failed insert
                        ' leaves Id at 0, so a retry still takes the insert path.
                        saveCommand.ExecuteNonQuery()

                        'Retour de l'identité
                        .Id = Long.Parse(idParam.Value.ToString())
                    Else
                        'Update
                        saveCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(saveCommand)

                        'Mise à jour obligatoire des valeurs de création et de modifiaction de l'entité
                        OracleCommon.AddParamToCommand(saveCommand, "description", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description)

                        If .ConventionId = 0 Then
                            OracleCommon.AddParamToCommand(saveCommand, "idconvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(saveCommand, "idconvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .ConventionId)
                        End If

                        ' The creation columns are not in SQL_UPDATE, so an update keeps CREELE
                        ' and CREEPAR as inserted. Only the modification pair is refreshed.
                        .ModifyDateModifUserProperties()
                        OracleCommon.AddParamToCommand(saveCommand, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.Date, .ModifieLe)
                        OracleCommon.AddParamToCommand(saveCommand, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .ModifiePar)
                        OracleCommon.AddParamToCommand(saveCommand, "itemorder", Global.Oracle.DataAccess.Client.OracleDbType.Int32, .ItemOrder)
                        OracleCommon.AddParamToCommand(saveCommand, "hidenumreso", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.HideNumReso))

                        If String.IsNullOrEmpty(.Description2) Then
                            OracleCommon.AddParamToCommand(saveCommand, "description_2", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(saveCommand, "description_2", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description2)
                        End If

                        ' The id parameter comes last and fills the WHERE clause.
                        OracleCommon.AddParamToCommand(saveCommand, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .Id)

                        saveCommand.ExecuteNonQuery()
                    End If

                End With

                ' The commit happens only for a transaction opened at the start of Save. Callers
                ' with their own transaction commit it themselves.
                If isAutoCommit Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isAutoCommit Then
                    Me.Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)

                'Envoi d'une exception spéciale
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)

            Finally
                If Not saveCommand Is Nothing Then
                    saveCommand.Dispose()
                End If
            End Try

            ' The returned entity carries the Id set by an insert and the audit values set above.
            Return entity
        End Function

        ''' <summary>
        ''' Renvoi d'une ResultVote par son  description
        ''' </summary>
        ''' <param name="description">Le nom de la ResultVote à renvoyer</param>
        ''' <returns>Une ResultVote</returns>
        Public Function GetByDescription(ByVal description As String, ByVal idConvention As Long) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.GetByDescription
            Dim entity As New CouncilSession_ResultVoteDescription
            ' Only the first matching row is read. With duplicate wordings under one agreement,
            ' the row returned is not defined, because there is no ORDER BY.
            Dim selectQuery As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 FROM CSP_RESULTVOTEDESCRIPTION WHERE " & _
                                        " Description = :description and IdConvention = :idConvention"


            Dim resultReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Dim getCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

            Try
                'Création et initialisation de la commande d'exécution
                getCommand = OracleCommon.CreateOracleTextCommand(selectQuery, Me.DataSourceConnection)

                'Ajouter la commande au scope de la transaction
                Me.Session.BindToTransaction(getCommand)

                'Ajout des arguments à la commande
                OracleCommon.AddParamToCommand(getCommand, "description", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, description)
                ' An idConvention of 0 never matches rows saved with ConventionId 0, because those
                ' hold NULL.
                OracleCommon.AddParamToCommand(getCommand, "idConvention", Global.Oracle.DataAccess.Client.OracleDbType.Int64, idConvention)

                'Passer l'ordre à la base de données pour l'exécution de la requête
                resultReader = getCommand.ExecuteReader()

                'Si le lecteur à des résultats
                If resultReader.Read Then
                    'Créer l'enregistrement de part la requete SQL
                    entity = CreateCouncilSessionResultVoteDescriptioneFromDataReader(resultReader)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to ResultVoteDescription: " & description)
                End If
            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByDescription'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByDescription'", ex)

                'Envoi d'une exception spéciale
                Throw New DALException(String.Format(ERRORMESSAGE, "GetByDescription") & ex.Message, ex)

            Finally
                If Not resultReader Is Nothing AndAlso Not resultReader.IsClosed Then
                    resultReader.Close()
                    resultReader.Dispose()
                End If
                If Not getCommand Is Nothing Then
                    getCommand.Dispose()
                End If
            End Try

            Return entity
        End Function

#End Region

#Region " PRIVATE & INTERNAL "

        ''' <summary>
        ''' Instanciation d'un ResultVoteDescription par un enregistrement renvoyé depuis la source de données
        ''' </summary>
        ''' <returns>Un ResultVoteDescription</returns>
        Private Function CreateCouncilSessionResultVoteDescriptioneFromDataReader(ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As CouncilSession_ResultVoteDescription

            ' A NULL column leaves the matching property at its default.
            Dim myEntity As New CouncilSession_ResultVoteDescription

            With objReader
                ' Id is read without a NULL check, so every row must hold an ID.
                myEntity.Id = .GetInt64(.GetOrdinal("Id"))
                If Not .IsDBNull(.GetOrdinal("IdConvention")) Then myEntity.ConventionId = .GetInt64(.GetOrdinal("IdConvention"))
                If Not .IsDBNull(.GetOrdinal("Creele")) Then myEntity.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then myEntity.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then myEntity.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then myEntity.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                If Not .IsDBNull(.GetOrdinal("Description")) Then myEntity.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
                ' ItemOrder is read as a Decimal and converted with Convert.ToInt32. Fractions
                ' round to the nearest even value (2.5 gives 2, 3.5 gives 4). Values outside the
                ' Int32 range throw OverflowException, which the caller wraps as a DALException.
                If Not .IsDBNull(.GetOrdinal("ItemOrder")) Then myEntity.ItemOrder = Convert.ToInt32(.GetDecimal(.GetOrdinal("ItemOrder")))
                If Not .IsDBNull(.GetOrdinal("HideNumReso")) Then myEntity.HideNumReso = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("HideNumReso"))))
                If Not .IsDBNull(.GetOrdinal("Description_2")) Then myEntity.Description2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description_2")))


            End With

            Return myEntity
        End Function

#End Region

    End Class
End Namespace
