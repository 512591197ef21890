' Maps AURORA_ALROTO_METADONNEE rows to AuroraAlroToMetadonnee objects and back, using
' parameterised Oracle text commands that OracleCommon builds on the connection held by the
' inherited session. The three fetch methods run a SELECT with the same five columns. Each passes
' every row to CreateAuroraSyGEDMEtadonneeFromDataReader, which relies on that column order. Save,
' Update and Delete each run a single statement, and five of the six commands are enlisted in the
' session's current transaction through BindToTransaction. Only Delete opens and closes a
' transaction of its own, and only when none is active; each method that creates a command
' disposes it in Finally.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

''' <summary>
''' Reads and writes AURORA_ALROTO_METADONNEE rows over the session's connection. Failures inside
''' each command block are logged and surface as DALException, except a missing record in
''' FetchAuroraAlroToMetadonnee.
''' </summary>
Public Class OracleAuroraAlroToMetadonneeeDAL
    Inherits BaseDAL
    Implements IAuroraAlroToMetadonneeDAL

#Region "Constants"

    ''' <summary>
    ''' {0} takes the name of the failing operation, and the caught exception's message is appended
    ''' after the formatted text when the DALException is built.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#End Region

#Region "Properties"

    ''' <summary>
    ''' Shared, so one logger serves every instance of this DAL; each catch block writes the
    ''' exception to it before throwing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Private Members"

    Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
        Get
            ' Casts the base session's connection to the Oracle client type; CType raises
            ' InvalidCastException if the session holds another kind of connection, and the
            ' calling method's Try wraps that into DALException.
            Return CType(MyBase.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        End Get
    End Property

#End Region

#Region " Fetch "

    ''' <summary>
    ''' Column order here is the order CreateAuroraSyGEDMEtadonneeFromDataReader reads by ordinal,
    ''' so adding or moving a column means changing both.
    ''' </summary>
    Private Const SQLFETCHSAURORASYGEDMETADONNEE As String = "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN FROM AURORA_ALROTO_METADONNEE"

    ''' <summary>
    ''' Returns every row of the table, unfiltered; an empty table yields an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonneeList() As SortableBindingList(Of AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonneeList

        Dim result As New SortableBindingList(Of AuroraAlroToMetadonnee)

        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSAURORASYGEDMETADONNEE, Me.DataSourceConnection)
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                result.Add(Me.CreateAuroraSyGEDMEtadonneeFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToMetadonneeeList'", ex)
            ' Any failure, including one while mapping a row, discards the rows already read and
            ' surfaces as DALException with the original as inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "AuroraAlroToMetadonneeeList") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
            ' The reader is still Nothing when command creation or ExecuteReader failed, so both
            ' checks guard the Close call.
            If (objReader IsNot Nothing AndAlso Not (objReader.IsClosed)) Then
                objReader.Close()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Looks up one row by its IDMETADONNEE value; only the first row read is mapped, and a missing
    ''' row raises RecordInexistantException instead of returning an empty object.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonnee(Id As Long) As AuroraAlroToMetadonnee Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonnee

        Const strRequete As String = "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN FROM AURORA_ALROTO_METADONNEE WHERE IDMETADONNEE = :Id"

        ' This default instance is either replaced by the mapped row or abandoned by the throw, so
        ' callers never receive it as is.
        Dim objAuroraAlroToMetadonnee As New AuroraAlroToMetadonnee
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strRequete, Me.DataSourceConnection)
            ' Enlists the command in whatever transaction the session currently holds, as the
            ' write methods do.
            MyBase.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, Id)
            objReader = objCommand.ExecuteReader()
            If objReader.Read() Then
                objAuroraAlroToMetadonnee = Me.CreateAuroraSyGEDMEtadonneeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If
        Catch ex As RecordInexistantException
            ' Rethrown untouched and unlogged so callers can tell a missing record apart from a
            ' data-source failure.
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToMetadonnee'", ex)
            ' Already a DALException, so it is logged and rethrown as is rather than wrapped a
            ' second time.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToMetadonnee") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
            If (objReader IsNot Nothing AndAlso Not (objReader.IsClosed)) Then
                objReader.Close()
            End If
        End Try

        Return objAuroraAlroToMetadonnee

    End Function

    ''' <summary>
    ''' Same mapping as the full list, filtered on IDLIEN; here :Id binds the link id, not a
    ''' metadata id, and no match gives an empty list.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonneeListByLien(idLien As Long) As SortableBindingList(Of AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonneeListByLien

        Dim result As New SortableBindingList(Of AuroraAlroToMetadonnee)

        Dim sql As String = "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN FROM AURORA_ALROTO_METADONNEE WHERE IDLIEN = :Id"

        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, idLien)
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                result.Add(Me.CreateAuroraSyGEDMEtadonneeFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToMetadonneeeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AuroraAlroToMetadonneeeList") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
            If (objReader IsNot Nothing AndAlso Not (objReader.IsClosed)) Then
                objReader.Close()
            End If
        End Try

        Return result

    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' Inserts a new row from obj; IDMETADONNEE is neither supplied nor read back, so obj.Id is
    ''' left unchanged after the call.
    ''' </summary>
    Public Sub SaveAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.SaveAuroraAlroToMetadonnee

        Const strRequete As String = "INSERT INTO AURORA_ALROTO_METADONNEE (NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN) VALUES (:NOLIEN, :IDMODELEMETADONNEE, :OBLIGATOIRE, :IDLIEN)"

        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            With obj
                objCommand = OracleCommon.CreateOracleTextCommand(strRequete, Me.DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "NOLIEN", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(objCommand, "IDMODELEMETADONNEE", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .IdModeleMetadonnee)
                ' The Boolean is stored as a character through GetCharFromBoolean, and the reader
                ' turns it back with SetBooleanFromChar, so both helpers must stay in step.
                OracleCommon.AddParamToCommand(objCommand, "OBLIGATOIRE", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.Obligatoire))
                OracleCommon.AddParamToCommand(objCommand, "IDLIEN", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .IdLien)
                ' Runs inside the caller's transaction when one is bound; this method neither
                ' commits nor rolls back, leaving that to whoever began the transaction.
                objCommand.ExecuteNonQuery()

            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToMetadonnee") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' Overwrites all four data columns of the row whose IDMETADONNEE equals obj.Id; the row count
    ''' from ExecuteNonQuery is not checked, so an Id with no row completes without error.
    ''' </summary>
    Public Sub UpdateAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.UpdateAuroraAlroToMetadonnee

        Const strRequete As String = "UPDATE AURORA_ALROTO_METADONNEE SET NOLIEN=:NOLIEN, IDMODELEMETADONNEE=:IDMODELEMETADONNEE, OBLIGATOIRE=:OBLIGATOIRE, IDLIEN=:IDLIEN WHERE IDMETADONNEE = :ID"

        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            With obj
                objCommand = OracleCommon.CreateOracleTextCommand(strRequete, Me.DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "NOLIEN", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(objCommand, "IDMODELEMETADONNEE", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .IdModeleMetadonnee)
                OracleCommon.AddParamToCommand(objCommand, "OBLIGATOIRE", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.Obligatoire))
                OracleCommon.AddParamToCommand(objCommand, "IDLIEN", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .IdLien)
                ' ID is bound last for the WHERE clause, while the other four values come from obj
                ' exactly as in the insert.
                OracleCommon.AddParamToCommand(objCommand, "ID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .Id)
                objCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToMetadonnee") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " Delete "

    Public Sub DeleteAuroraAlroToMetadonnee(Id As Long) Implements IAuroraAlroToMetadonneeDAL.DeleteAuroraAlroToMetadonnee

        Const strRequete As String = "DELETE FROM AURORA_ALROTO_METADONNEE WHERE IDMETADONNEE = :ID"

        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        ' True only when this call opened the transaction, so the commit and rollback below touch
        ' only a transaction this method owns.
        Dim useTransaction As Boolean

        ' With a transaction already active, the delete joins it and the caller remains
        ' responsible for committing or rolling back.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strRequete, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "ID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, Id)
            ' Deleting an Id that has no row affects zero rows and raises no error.
            objCommand.ExecuteNonQuery()

            If useTransaction Then
                MyBase.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If useTransaction Then
                ' Undoes the delete before the exception is wrapped; a transaction owned by the
                ' caller is left for the caller to roll back.
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToMetadonnee'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToMetadonnee") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " CreateFromDataReader "

    ''' <summary>
    ''' Builds one object from the reader's current row by ordinal position, matching the
    ''' five-column SELECT lists above; nullable columns holding DBNull leave the property at its
    ''' default.
    ''' </summary>
    Private Function CreateAuroraSyGEDMEtadonneeFromDataReader(ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As AuroraAlroToMetadonnee

        Dim objAuroraAlroToMetadonnee As New AuroraAlroToMetadonnee

        With objReader
            ' IDMETADONNEE is read without a DBNull check, so a null there makes GetInt64 throw,
            ' and the calling fetch wraps that as DALException.
            objAuroraAlroToMetadonnee.Id = .GetInt64(0)
            If (Not .IsDBNull(1)) Then objAuroraAlroToMetadonnee.NoLien = .GetDecimal(1)
            If (Not .IsDBNull(2)) Then objAuroraAlroToMetadonnee.IdModeleMetadonnee = .GetInt64(2)
            ' The stored character goes through EncodeString before SetBooleanFromChar converts it
            ' back into the Boolean that GetCharFromBoolean wrote.
            If (Not .IsDBNull(3)) Then objAuroraAlroToMetadonnee.Obligatoire = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(3)))
            If (Not .IsDBNull(4)) Then objAuroraAlroToMetadonnee.IdLien = .GetInt64(4)

        End With

        Return objAuroraAlroToMetadonnee

    End Function

#End Region

End Class
