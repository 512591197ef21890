' Reads and writes rows of GED_INSTANCEGRPUNICITE, where each row pairs an owner id with a text
' list of model ids, using the SqlConnection held by the inherited session. Every command is bound
' to the session's current transaction before it runs, so these calls join any transaction the
' caller has opened. Both read methods map rows through CreateInstanceFromDataReader, which
' depends on the column order Id, IdProprietaire, ListIdsModeles in their select lists. Failures
' are logged and rethrown as DALException, and only the delete method opens and ends a transaction
' of its own when none is active.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class MssqlGrpUniciteInstanceDAL
    Inherits BaseDAL
    Implements IGrpUniciteInstanceDAL

    ''' <summary>
    ''' Format template: {0} takes the method name and the caller appends the inner exception
    ''' message. A failing update therefore reads "...execute the 'UpdatInstanceGrpUnicite' command
    ''' on the Mssql data source: " followed by the SQL Server text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' commande sqL : INSERT
    ''' </summary>
    Const INSERER_SQL As String = "insert into GED_INSTANCEGRPUNICITE (IdProprietaire, ListIdsModeles) values (@IdProprietaire, @ListIdsModeles)"

    ''' <summary>
    ''' commande sqL : UPDATE
    ''' </summary>
    Const UPDATE_SQL As String = "update GED_INSTANCEGRPUNICITE set ListIdsModeles=@ListIdsModeles where IdProprietaire = @IdProprietaire"

    ''' <summary>
    ''' commande sqL : SELECT
    ''' </summary>
    Const FETCH_SQL As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE"

    ''' <summary>
    ''' commande sqL : DELETE
    ''' </summary>
    Const DELETE_SQL As String = "delete from GED_INSTANCEGRPUNICITE where Id = @Id"

    ''' <summary>
    ''' Shared across all instances, so every DAL object of this class logs to the same logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection from another
            ' provider, so this class needs a SQL Server session.
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

#Region "ModeleEcran"
    ''' <summary>
    ''' récupére un InstanceGrpUniciteMetadonnee 
    ''' </summary>
    ''' <param name="ownerId">Identifiant du propriétaire</param>
    ''' <returns>InstanceGrpUniciteMetadonnee</returns>
    Function FetchInstanceGrpUnicite(ownerId As Long) As InstanceGrpUniciteMetadonnee Implements IGrpUniciteInstanceDAL.FetchInstanceGrpUnicite
        ' This object is returned only on the success path, where the mapped row replaces it. A
        ' missing row returns Nothing instead.
        Dim o As New InstanceGrpUniciteMetadonnee
        Dim cmdText As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE WHERE IdProprietaire = @ownerId"
        Dim Reader As SqlDataReader = Nothing
        Dim command As SqlClient.SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
            Me.Session.BindToTransaction(command)

            'Parametres
            AddParamToCommand(command, "ownerId", SqlDbType.BigInt, ownerId)

            Reader = command.ExecuteReader()

            ' Only the first row is mapped. The query has no ORDER BY, so if an owner had several
            ' rows, the one used is whichever SQL Server returns first.
            If (Reader.Read()) Then
                o = CreateInstanceFromDataReader(Reader)
            Else
                'Aucune donnée
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
            ' The reader must be closed before the session's connection can run another command.
            ' This also runs when the mapping throws.
            If (Reader IsNot Nothing AndAlso Not Reader.IsClosed) Then
                Reader.Close()
            End If
        End Try

        Return o
    End Function

    ''' <summary>
    ''' met à jour l'instance
    ''' </summary>
    ''' <param name="objInstance">instance à mettre à jour</param>
    Public Sub UpdatInstanceGrpUnicite(ByVal objInstance As InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.UpdatInstanceGrpUnicite
        Dim command As SqlClient.SqlCommand = Nothing

        Try
            ' The row is matched on IdProprietaire, not Id, so every row of that owner gets the
            ' new list. An owner with no row changes zero rows and raises no error; creating the
            ' row takes SaveInstanceGrpUnicite.
            With objInstance
                command = CreateMssqlTextCommand(UPDATE_SQL, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)

                AddParamToCommand(command, "IdProprietaire", SqlDbType.BigInt, .IdProprietaire)

                AddParamToCommand(command, "ListIdsModeles", SqlDbType.VarChar, .ListIdsModeles)

                command.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' permet De sauvegarder l'instance
    ''' </summary>
    ''' <param name="objInstance">instance à sauvegarder</param>
    Public Sub SaveInstanceGrpUnicite(ByVal objInstance As InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.SaveInstanceGrpUnicite
        Dim command As SqlClient.SqlCommand = Nothing

        Try
            With objInstance
                ' Inserts a new row without checking whether the owner already has one. The
                ' generated Id is not read back, so the passed object keeps whatever ID it had.
                command = CreateMssqlTextCommand(INSERER_SQL, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                '/*****GED_INSTANCEGRPUNICITE*****/
                AddParamToCommand(command, "IdProprietaire", SqlDbType.BigInt, .IdProprietaire)

                AddParamToCommand(command, "ListIdsModeles", SqlDbType.VarChar, .ListIdsModeles)

                command.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' permet De supprimer l'instance
    ''' </summary>
    ''' <param name="Id">Identifiant de l'instance</param>
    Public Sub DeleteInstanceGrpUnicite(ByVal Id As Long) Implements IGrpUniciteInstanceDAL.DeleteInstanceGrpUnicite
        Dim command As SqlClient.SqlCommand = Nothing
        Dim mustCommitTransaction As Boolean

        ' Starts a transaction only when the caller has none. mustCommitTransaction records that
        ' this call owns it, so the commit and rollback below touch only a transaction started
        ' here and leave a caller's transaction for the caller to end.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            'Pas de transaction on en démarre une 
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            'Suppression de l'instance
            command = CreateMssqlTextCommand(DELETE_SQL, Me.DataSourceConnection)

            Me.Session.BindToTransaction(command)

            AddParamToCommand(command, "Id", SqlDbType.BigInt, Id)
            ' An Id that does not exist deletes zero rows and is not reported.
            command.ExecuteNonQuery()

            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rolls back only the transaction this call opened. A caller's transaction stays open,
            ' and the caller receives the DALException.
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' récupére une liste d'InstanceGrpUnicite 
    ''' </summary>
    ''' <param name="idModele">identifiant du modele</param>
    ''' <returns>List(Of InstanceGrpUnicite)</returns>
    Function FetchInstancecGrpUniciteListByModel(idModele As Long) As List(Of InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.FetchInstancecGrpUniciteListByModel
        Dim colInstance As New List(Of InstanceGrpUniciteMetadonnee)()
        Dim cmdText As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE WHERE LISTIDSMODELES like @idModele"
        Dim Reader As SqlDataReader = Nothing
        Dim command As SqlClient.SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
            Me.Session.BindToTransaction(command)
            ' The id is matched as a substring. For idModele 12 the pattern is "%12%", so a
            ' list containing 112 or 120 is read too, but only rows where the id stands as a
            ' whole number are kept. An empty result returns an empty list, never Nothing.
            AddParamToCommand(command, "idModele", SqlDbType.VarChar, "%" & idModele.ToString & "%")
            Reader = command.ExecuteReader()

            While Reader.Read()
                ' The lookarounds forbid a digit directly before or after the id. For 12, "5;12;7"
                ' matches, while "5;112;7" and "120" do not. A NULL list is skipped before the
                ' regex runs. Regex.Escape keeps the id text literal in the pattern.
                If Not Reader.IsDBNull(2) AndAlso Regex.IsMatch(Reader.GetString(2), "(?<![0-9])" & Regex.Escape(idModele.ToString) & "(?![0-9])") Then
                    colInstance.Add(CreateInstanceFromDataReader(Reader))
                End If
            End While
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstancecGrpUniciteListByModel'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstancecGrpUniciteListByModel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstancecGrpUniciteListByModel") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
            If (Reader IsNot Nothing AndAlso Not Reader.IsClosed) Then
                Reader.Close()
            End If
        End Try

        Return colInstance
    End Function

    ''' <summary>
    ''' permet de remplir un objet InstanceGrpUniciteMetadonnee par rapport à un enregistrement présent dans la base
    ''' </summary>
    ''' <param name="objReader"></param>
    Private Function CreateInstanceFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader) As InstanceGrpUniciteMetadonnee
        Dim objInstance As New InstanceGrpUniciteMetadonnee()

        'Récupération des champs potentiellement NULL
        With objReader
            ' Id is read without a null check, so that column must never be NULL. GetInt64 does no
            ' type conversion, so Id and IdProprietaire must be bigint columns.
            objInstance.ID = .GetInt64(0)
            ' NULL columns are skipped and keep the defaults of the new object.
            If Not .IsDBNull(1) Then objInstance.IdProprietaire = .GetInt64(1)
            ' The list passes through BaseDAL.EncodeString before reaching the object, whereas the
            ' model filter tests the raw column text.
            If Not .IsDBNull(2) Then objInstance.ListIdsModeles = BaseDAL.EncodeString(.GetString(2))
        End With

        Return objInstance
    End Function

#End Region
End Class
