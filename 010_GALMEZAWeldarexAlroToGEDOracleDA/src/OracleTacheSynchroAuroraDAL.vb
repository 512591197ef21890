' Reads and writes the TACHESYNCHROAURORA table of TacheSynchroAurora tasks through the inherited
' Session, implementing ITacheSynchroAurora. Tasks are added one per call, read back as a whole
' list in ascending ID order, and removed either singly by ID or all at once. Every command joins
' the Session's transaction through BindToTransaction. Every failure is logged and rethrown as a
' DALException that carries the original exception as InnerException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports Oracle.DataAccess.Client

''' <summary>
''' Keeps no state of its own apart from the shared logger; each call creates and disposes its own
''' command.
''' </summary>
Public Class OracleTacheSynchroAuroraDAL
    Inherits BaseDAL
    Implements ITacheSynchroAurora

#Region "Private Constants"

    ''' <summary>
    ''' Format template: {0} receives the method name, and the caught exception's Message is
    ''' appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#End Region

#Region "Private Fields"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Private Properties"

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Inserts one task. ID is not in the column list, so objTache.ID is neither written nor
    ''' updated afterwards.
    ''' </summary>
    Public Sub AddTacheSynchroAurora(objTache As TacheSynchroAurora) Implements ITacheSynchroAurora.AddTacheSynchroAurora
        Dim objCommand As OracleCommand = Nothing

        Try

            ' Placeholder names differ from the column names: :Tache fills ACTIONTACHE and
            ' :StructureDossier fills STRUCTURE.
            objCommand = OracleCommon.CreateOracleTextCommand("INSERT INTO TACHESYNCHROAURORA (IDOBJET, UTILISATEUR, DATETACHE, ACTIONTACHE, NOLIEN, STRUCTURE, METADONNEES) VALUES (:IdObjet, :Utilisateur, :DateTache, :Tache, :NoLien, :StructureDossier, :Metadonnees)", DataSourceConnection)
            Session.BindToTransaction(objCommand)

            With objTache
                ' Parameters follow the placeholder order. Unless OracleCommon enables binding by
                ' name, ODP.NET binds by position, so this order must match the statement.
                OracleCommon.AddParamToCommand(objCommand, "IdObjet", OracleDbType.Int64, .IdObjet)
                OracleCommon.AddParamToCommand(objCommand, "Utilisateur", OracleDbType.Varchar2, .Utilisateur)
                ' Sent as an Oracle Date, which keeps seconds but drops fractions of a second.
                OracleCommon.AddParamToCommand(objCommand, "DateTache", OracleDbType.Date, .DateTache)
                OracleCommon.AddParamToCommand(objCommand, "Tache", OracleDbType.Varchar2, .Tache)
                OracleCommon.AddParamToCommand(objCommand, "NoLien", OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(objCommand, "StructureDossier", OracleDbType.Varchar2, .StructureDossier)
                OracleCommon.AddParamToCommand(objCommand, "Metadonnees", OracleDbType.Varchar2, .Metadonnees)
            End With


            objCommand.ExecuteNonQuery()


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'AddTacheSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddTacheSynchroAurora") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the task whose ID equals tacheId; an unknown ID deletes nothing and raises no error.
    ''' </summary>
    Public Sub DeleteTacheSynchroAurora(tacheId As Long) Implements ITacheSynchroAurora.DeleteTacheSynchroAurora
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand("DELETE FROM TACHESYNCHROAURORA WHERE ID = :tacheId", DataSourceConnection)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "tacheId", OracleDbType.Int64, tacheId)

            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTacheSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTacheSynchroAurora") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes every task in one statement, with no WHERE clause to limit it.
    ''' </summary>
    Public Sub DeleteAllTachesSynchroAurora() Implements ITacheSynchroAurora.DeleteAllTachesSynchroAurora
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand("DELETE FROM TACHESYNCHROAURORA", DataSourceConnection)
            Session.BindToTransaction(objCommand)

            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllTachesSynchroAurora'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllTachesSynchroAurora") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Returns the whole table as a TacheSynchroAuroraList in ascending ID order; an empty table
    ''' gives an empty list.
    ''' </summary>
    Public Function FetcTacheSynchroAuroraList() As TacheSynchroAuroraList Implements ITacheSynchroAurora.FetcTacheSynchroAuroraList
        Dim objResults As New TacheSynchroAuroraList
        Dim sqlText As String = "SELECT ID, IDOBJET, UTILISATEUR, DATETACHE, ACTIONTACHE, NOLIEN, STRUCTURE, METADONNEES FROM TACHESYNCHROAURORA ORDER BY ID ASC"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)

            Session.BindToTransaction(objCommand)
            objReader = objCommand.ExecuteReader()


            While objReader.Read()
                Dim objTacheSynchro As New TacheSynchroAurora

                With objTacheSynchro
                    ' ID, UTILISATEUR, DATETACHE, ACTIONTACHE, NOLIEN and STRUCTURE are read
                    ' without null checks, so a NULL in any of them throws and the whole fetch
                    ' fails as a DALException. Only IDOBJET and METADONNEES may be NULL.
                    .ID = objReader.GetInt64(0)

                    If Not objReader.IsDBNull(1) Then
                        .IdObjet = objReader.GetInt64(1)
                    End If

                    .Utilisateur = objReader.GetString(2)
                    .DateTache = objReader.GetDateTime(3)
                    .Tache = objReader.GetString(4)
                    .NoLien = objReader.GetString(5)
                    .StructureDossier = objReader.GetString(6)

                    If Not objReader.IsDBNull(7) Then
                        .Metadonnees = objReader.GetString(7)
                    End If
                End With

                ' Rows are appended in reader order, which keeps the ORDER BY ID sequence.
                objResults.Add(objTacheSynchro)
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetcTacheSynchroAuroraList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetcTacheSynchroAuroraList") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objResults
    End Function


#End Region

End Class
