' Reads and writes rows of the GED_GRPUNICITEMETADONNEE table, and links models to groups through
' ged_groupeModeleMetadonnee, using the SQL connection held by the inherited Session. Each public
' method builds a text command, binds it to the session's transaction, runs it and disposes it in
' a Finally block. Read methods map each row through CreateGroupeUniciteFromDataReader, which
' depends on the fixed column order of their SELECT statements. Failures are logged and rethrown
' as DALException carrying a command name. The delete and link methods open and close their own
' transaction only when the session has none.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlUniciteMetadonneeDAL
    Inherits BaseDAL
    Implements GED.DAL.IUniciteMetadonneeDAL

#Region "Contant"
    ''' <summary>
    ''' {0} receives the method name and the inner exception message is appended after the colon, so
    ''' one string names both the command and the cause.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "Private members"
    ''' <summary>
    ''' Shared, so every instance of this class writes to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Private properties"
    ''' <summary>
    ''' Called inside each method's Try, so a failed cast to SqlConnection is caught there and
    ''' wrapped like any other failure.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

#Region "Sql statements"
    ''' <summary>
    ''' The column order here must match the ordinals 0 to 7 read by
    ''' CreateGroupeUniciteFromDataReader. Reordering or inserting a column shifts every mapped
    ''' field.
    ''' </summary>
    Const SQLFETCHMETADATAGROUPE As String = "SELECT id, nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_GRPUNICITEMETADONNEE"

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Returns every group row in whatever order the server yields, since the query has no ORDER
    ''' BY. An empty table gives an empty list rather than Nothing.
    ''' </summary>
    Function FetchGroupUniciteMetadonneeList(Optional ByVal checkOnlyUseInEditing As String = Nothing) As SortableBindingList(Of GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.FetchGroupUniciteMetadonneeList
        Dim objModeleMetaDonneeList As New SortableBindingList(Of GroupeUniciteMetadonnee)
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHMETADATAGROUPE, Me.DataSourceConnection)
            ' Every method does this before executing: SqlClient refuses to run a command on a
            ' connection with a pending local transaction unless the command is attached to that
            ' transaction.
            Session.BindToTransaction(cmd)

            objReader = cmd.ExecuteReader()
            While objReader.Read()
                objModeleMetaDonneeList.Add(CreateGroupeUniciteFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonneeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeList") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            ' The reader is Nothing when command creation or ExecuteReader failed, so it is
            ' checked before closing.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objModeleMetaDonneeList
    End Function

    ''' <summary>
    ''' Returns the group whose id matches. Only the first row read is mapped. A missing id raises
    ''' RecordInexistantException instead of returning an empty object.
    ''' </summary>
    Function FetchUniciteMetadonnee(ByVal groupID As Long) As GroupeUniciteMetadonnee Implements IUniciteMetadonneeDAL.FetchUniciteMetadonnee
        ' Replaced on success, and never returned when no row is found.
        Dim objMD As New GroupeUniciteMetadonnee
        Dim sql As String = "SELECT id, nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_GRPUNICITEMETADONNEE WHERE id = @UniciteID"
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "UniciteID", SqlDbType.BigInt, groupID)

            objReader = cmd.ExecuteReader
            If objReader.Read() Then
                objMD = CreateGroupeUniciteFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & groupID)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchUniciteMetadonnee'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchUniciteMetadonnee") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objMD
    End Function

    ''' <summary>
    ''' Inserts a new group. The id column is not supplied, and this method does not read the
    ''' generated id back into objMDGroupe.Id.
    ''' </summary>
    Sub SaveGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.SaveGroupeUniciteMetadonnee
        Dim cmd As SqlCommand = Nothing

        Try
            With objMDGroupe

                cmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO GED_GRPUNICITEMETADONNEE (nom, avertissement, creele, creepar, modifiele, modifiepar, jsonvalue) VALUES (@nom, @avertissement, @Creele, @CreePar, @Modifiele, @ModifiePar, @jsonvalue)", Me.DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "nom", SqlDbType.NVarChar, .Nom)
                ' A Nothing warning is sent as an empty string rather than as NULL. The update
                ' method follows the same rule.
                If .Avertissement Is Nothing Then
                    MssqlCommun.AddParamToCommand(cmd, "avertissement", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "avertissement", SqlDbType.NVarChar, .Avertissement)
                End If
                ' Runs before the creation and modification fields are read for the parameters
                ' below, so those parameters take whatever values it leaves on the object.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(cmd, "jsonvalue", SqlDbType.VarChar, .JsonValue)
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveGroupeUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveGroupeUniciteMetadonnee") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Updates the row matching .Id. The creation columns are not touched. An id that matches no
    ''' row changes nothing and raises no error, because the row count from ExecuteNonQuery is
    ''' ignored.
    ''' </summary>
    Sub UpdateGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee) Implements IUniciteMetadonneeDAL.UpdateGroupeUniciteMetadonnee
        Dim cmd As SqlCommand = Nothing

        Try
            With objMDGroupe
                cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE GED_GRPUNICITEMETADONNEE SET nom =@nom, avertissement =@avertissement, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar , JSONVALUE= @JsonValue WHERE id = @ID", Me.DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "nom", SqlDbType.NVarChar, .Nom)
                If .Avertissement Is Nothing Then
                    MssqlCommun.AddParamToCommand(cmd, "avertissement", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "avertissement", SqlDbType.NVarChar, .Avertissement)
                End If
                MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, .Id)
                ' Only the modification fields are refreshed here, to match the columns in the SET
                ' clause.
                .ModifyDateModifUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(cmd, "JsonValue", SqlDbType.VarChar, .JsonValue)


                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateGroupeMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateGroupeMetadonnee") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one group by id. An id with no row deletes nothing and raises no error. This method
    ''' does not remove links in ged_groupeModeleMetadonnee.
    ''' </summary>
    Sub DeleteGroupeUniciteMetadonnee(ByVal groupID As Long) Implements IUniciteMetadonneeDAL.DeleteGroupeUniciteMetadonnee
        Dim sql As String = "DELETE FROM GED_GRPUNICITEMETADONNEE WHERE id = @groupID"
        Dim cmd As SqlCommand = Nothing
        Dim transactionStartedHere As Boolean

        ' A transaction is opened only when none is active, and only that one is committed or
        ' rolled back here. Inside a caller's transaction, the delete joins it and the caller
        ' decides the outcome.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "groupID", SqlDbType.BigInt, groupID)

            cmd.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method opened, and leaves a caller's transaction
            ' for the caller to undo.
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteGroupeUniciteMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteGroupeUniciteMetadonnee") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Links a model to a group by inserting an (idGroupe, idModele) pair, with the same
    ''' own-transaction rule as the delete. Nothing here checks whether the pair already exists
    ''' before inserting.
    ''' </summary>
    Sub AddModelToGroup(ByVal groupeMetadonneeID As Long, ByVal modeleMetadonneeID As Long) Implements IUniciteMetadonneeDAL.AddModelToGroup

        Dim cmd As SqlCommand = Nothing
        Dim transactionStartedHere As Boolean = False
        Try
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                transactionStartedHere = True
                Session.BeginTransaction()
            End If

            cmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO ged_groupeModeleMetadonnee (idGroupe, idModele) VALUES (@idGroupe, @idModele)", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "idGroupe", SqlDbType.BigInt, groupeMetadonneeID)
            MssqlCommun.AddParamToCommand(cmd, "idModele", SqlDbType.BigInt, modeleMetadonneeID)
            cmd.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction AddModelToGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddModelToGroup") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "Private methods"

    ''' <summary>
    ''' Maps the reader's current row by column position. Id at ordinal 0 has no null check and must
    ''' be a bigint, since GetInt64 does not convert other types. The text columns go through
    ''' BaseDAL.EncodeString, except jsonvalue at 7, which is kept as read. Null columns leave the
    ''' property at its default.
    ''' </summary>
    Private Function CreateGroupeUniciteFromDataReader(ByRef objReader As SqlDataReader) As GroupeUniciteMetadonnee
        Dim objGroupeUnicite = New GroupeUniciteMetadonnee
        With objReader
            objGroupeUnicite.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then objGroupeUnicite.Nom = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objGroupeUnicite.Avertissement = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objGroupeUnicite.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objGroupeUnicite.CreerPar = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objGroupeUnicite.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then objGroupeUnicite.ModifiePar = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objGroupeUnicite.JsonValue = .GetString(7)
        End With

        Return objGroupeUnicite
    End Function

#End Region

End Class
