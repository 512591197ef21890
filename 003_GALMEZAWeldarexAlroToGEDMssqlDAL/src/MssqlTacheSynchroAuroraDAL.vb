' Manages the TACHESYNCHROAURORA table of queued synchronisation tasks on SQL Server: it inserts
' one task, deletes one task by ID, clears the table and reads every task back. Each method builds
' a text command on the session's connection and binds it to the session's transaction. No method
' here commits, so the writes stand or fall with the caller's transaction. Errors are logged
' through the shared logger and rethrown as DALException carrying the method name.
Option Explicit On
Option Infer On

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTacheSynchroAuroraDAL
    Inherits BaseDAL
    Implements ITacheSynchroAurora

#Region "Private members"

    Private Const ERRORMESSAGE As String = _
    "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Public interface"

    ''' <summary>
    ''' Copies the task's fields into a new row. The Tache property fills ACTIONTACHE and
    ''' StructureDossier fills STRUCTURE. No ID is supplied, so the object's ID is neither written
    ''' nor updated with a new key.
    ''' </summary>
    Public Sub AddTacheSynchroAurora(ByVal objTache As TacheSynchroAurora) Implements ITacheSynchroAurora.AddTacheSynchroAurora

        Dim command As SqlCommand = Nothing

        Try

            With objTache

                command = CreateMssqlTextCommand("INSERT INTO TACHESYNCHROAURORA (IDOBJET, UTILISATEUR, DATETACHE, ACTIONTACHE, NOLIEN, STRUCTURE, METADONNEES) VALUES (@IdObjet, @Utilisateur, @DateTache, @Tache, @NoLien, @StructureDossier, @Metadonnees)", DataSourceConnection)
                MyBase.Session.BindToTransaction(command)

                AddParamToCommand(command, "IdObjet", SqlDbType.BigInt, .IdObjet)
                AddParamToCommand(command, "Utilisateur", SqlDbType.VarChar, .Utilisateur)
                AddParamToCommand(command, "DateTache", SqlDbType.DateTime, .DateTache)
                AddParamToCommand(command, "Tache", SqlDbType.VarChar, .Tache)
                AddParamToCommand(command, "NoLien", SqlDbType.VarChar, .NoLien)
                AddParamToCommand(command, "StructureDossier", SqlDbType.VarChar, .StructureDossier)
                AddParamToCommand(command, "Metadonnees", SqlDbType.VarChar, .Metadonnees)

                command.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'AddTacheSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddTacheSynchroAurora") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the task whose ID matches. An ID that matches no row is not reported, because the
    ''' affected-row count is ignored.
    ''' </summary>
    Public Sub DeleteTacheSynchroAurora(ByVal tacheId As Long) Implements ITacheSynchroAurora.DeleteTacheSynchroAurora

        Dim command As SqlCommand = Nothing

        Try

            command = CreateMssqlTextCommand("DELETE FROM TACHESYNCHROAURORA WHERE ID = @tacheId", DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            AddParamToCommand(command, "tacheId", SqlDbType.BigInt, tacheId)

            command.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTacheSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTacheSynchroAurora") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Has no WHERE clause, so every queued task is removed within the session's transaction.
    ''' </summary>
    Public Sub DeleteAllTachesSynchroAurora() Implements ITacheSynchroAurora.DeleteAllTachesSynchroAurora

        Dim command As SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand("DELETE FROM TACHESYNCHROAURORA", DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            command.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllTachesSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllTachesSynchroAurora") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads every task in ascending ID order; an empty table gives an empty list.
    ''' </summary>
    Public Function FetcTacheSynchroAuroraList() As TacheSynchroAuroraList Implements ITacheSynchroAurora.FetcTacheSynchroAuroraList

        Dim tachesList As New TacheSynchroAuroraList
        Const SQLFETCHTACHES As String = "SELECT ID, IDOBJET, UTILISATEUR, DATETACHE, ACTIONTACHE, NOLIEN, STRUCTURE, METADONNEES FROM TACHESYNCHROAURORA ORDER BY ID ASC"
        Dim databaseReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(SQLFETCHTACHES, DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            databaseReader = command.ExecuteReader()

            While (databaseReader.Read())
                Dim tache As New TacheSynchroAurora
                With tache

                    ' ID and columns 2 to 6 are read without null checks, so a NULL in any of them
                    ' throws SqlNullValueException, and the method rethrows it as a DALException,
                    ' discarding the list.
                    .ID = databaseReader.GetInt64(0)

                    ' IDOBJET and METADONNEES are the only nullable reads; a NULL leaves the
                    ' property at its default.
                    If (Not databaseReader.IsDBNull(1)) Then
                        .IdObjet = databaseReader.GetInt64(1)
                    End If

                    .Utilisateur = databaseReader.GetString(2)
                    .DateTache = databaseReader.GetDateTime(3)
                    .Tache = databaseReader.GetString(4)
                    .NoLien = databaseReader.GetString(5)
                    .StructureDossier = databaseReader.GetString(6)

                    If (Not databaseReader.IsDBNull(7)) Then
                        .Metadonnees = databaseReader.GetString(7)
                    End If

                End With
                ' Each row gets its own TacheSynchroAurora instance, so list entries never share
                ' state.
                tachesList.Add(tache)

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetcTacheSynchroAuroraList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetcTacheSynchroAuroraList") & ex.Message, ex)
        Finally

            If (Not command Is Nothing) Then command.Dispose()
            If (Not databaseReader Is Nothing) AndAlso (Not databaseReader.IsClosed) Then databaseReader.Close()
        End Try

        Return tachesList
    End Function

#End Region

End Class
