' Lists, fetches, inserts, updates and deletes rows of AURORA_ALROTO_LIEN, using the Oracle
' connection held by the inherited Session. Each method builds a text command with named bind
' parameters, runs it and disposes the command in a Finally block. Every method except
' FetchAuroraAlroToLienList enlists its command in the session transaction through
' BindToTransaction. Reads go through CreateAuroraAlroToLienFromDataReader, which maps columns by
' position, so every SELECT here lists IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS,
' IDMODELEDECLASSEMENT in that order. Failures are logged and wrapped in a DALException with the
' formatted ERRORMESSAGE plus the original message; the two single-row fetches let
' RecordInexistantException and DALException pass through unwrapped.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleAuroraAlroToLienDAL
    Inherits BaseDAL
    Implements IAuroraAlroToLienDAL

#Region "Constantes"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQLFETCHAuroraAlroToLien As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN"
#End Region

#Region "Variables"
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region

#Region "Proprietes"
    ''' <summary>
    ''' Casts the session's connection to OracleConnection. If the session holds another connection
    ''' type, CType throws InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns every row in whatever order the database yields, since the query has no ORDER BY. An
    ''' empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Function FetchAuroraAlroToLienList() As SortableBindingList(Of AuroraAlroToLien) Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLienList
        Dim oAuroraAlroToLienList As New SortableBindingList(Of AuroraAlroToLien)
        Dim dr As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHAuroraAlroToLien, DataSourceConnection)
            dr = cmd.ExecuteReader()

            While dr.Read()
                oAuroraAlroToLienList.Add(CreateAuroraAlroToLienFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToLienList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLienList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return oAuroraAlroToLienList
    End Function

    ''' <summary>
    ''' Three catch blocks keep the exception types apart. A missing row raises
    ''' RecordInexistantException, which is rethrown without logging. A DALException is logged and
    ''' rethrown as it is. Anything else is logged and wrapped. The default object created first is
    ''' returned only when a row is found, because the other path throws.
    ''' </summary>
    Public Function FetchAuroraAlroToLien(Id As Long) As AuroraAlroToLien Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLien
        Dim oAuroraAlroToLien = New AuroraAlroToLien
        Dim sQuery As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN WHERE IDLIEN = :Id"
        Dim dr As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, Id)
            dr = cmd.ExecuteReader()

            ' Only the first row read is mapped.
            If dr.Read Then
                oAuroraAlroToLien = CreateAuroraAlroToLienFromDataReader(dr)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLien") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return oAuroraAlroToLien
    End Function

    ''' <summary>
    ''' Follows the same flow as FetchAuroraAlroToLien but filters on NOLIEN, bound as Varchar2
    ''' text. If several rows share the number, only the first row read is returned. The log and
    ''' error messages reuse the FetchAuroraAlroToLien name.
    ''' </summary>
    Public Function FetchAuroraAlroToLienByNumber(number As String) As AuroraAlroToLien Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLienByNumber
        Dim oAuroraAlroToLien = New AuroraAlroToLien
        Dim sQuery As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN WHERE NOLIEN = :NOLIEN"
        Dim dr As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "NOLIEN", OracleDbType.Varchar2, number)
            dr = cmd.ExecuteReader()

            If dr.Read Then
                oAuroraAlroToLien = CreateAuroraAlroToLienFromDataReader(dr)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to NOLIEN #" & number)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLien") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return oAuroraAlroToLien
    End Function

    ''' <summary>
    ''' IDLIEN is not part of the insert, and obj.Id is not changed afterwards. A caller that needs
    ''' the stored identifier can read the row back, for example with FetchAuroraAlroToLienByNumber.
    ''' </summary>
    Public Sub SaveLAuroraAlroToLien(obj As AuroraAlroToLien) Implements IAuroraAlroToLienDAL.SaveLAuroraAlroToLien
        Dim cmd As OracleCommand = Nothing

        Try
            With obj
                cmd = OracleCommon.CreateOracleTextCommand("INSERT INTO AURORA_ALROTO_LIEN (NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT) VALUES (:NOLIEN, :DESCRIPTIONLIEN, :IDCODECLASS, :IDMODELEDECLASSEMENT)", DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "NOLIEN", OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(cmd, "DESCRIPTIONLIEN", OracleDbType.Varchar2, .DescriptionLien)
                OracleCommon.AddParamToCommand(cmd, "IDCODECLASS", OracleDbType.Int64, .IdCodeClass)
                OracleCommon.AddParamToCommand(cmd, "IDMODELEDECLASSEMENT", OracleDbType.Int64, .IdModeleDeclassement)
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToLien") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites all four data columns of the row whose IDLIEN equals obj.Id. An Id that matches
    ''' no row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateLAuroraAlroToLien(obj As AuroraAlroToLien) Implements IAuroraAlroToLienDAL.UpdateLAuroraAlroToLien
        Dim cmd As OracleCommand = Nothing

        Try
            With obj
                cmd = OracleCommon.CreateOracleTextCommand("UPDATE AURORA_ALROTO_LIEN SET NOLIEN=:NOLIEN, DESCRIPTIONLIEN=:DESCRIPTIONLIEN, IDCODECLASS=:IDCODECLASS, IDMODELEDECLASSEMENT=:IDMODELEDECLASSEMENT WHERE IDLIEN = :ID", DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "NOLIEN", OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(cmd, "DESCRIPTIONLIEN", OracleDbType.Varchar2, .DescriptionLien)
                OracleCommon.AddParamToCommand(cmd, "IDCODECLASS", OracleDbType.Int64, .IdCodeClass)
                OracleCommon.AddParamToCommand(cmd, "IDMODELEDECLASSEMENT", OracleDbType.Int64, .IdModeleDeclassement)
                OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, .Id)
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToLien") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Manages its own transaction only when the session has none: it begins one, commits after the
    ''' delete and rolls back on failure. When the caller already has a transaction, committing or
    ''' rolling back is left to the caller.
    ''' </summary>
    Public Sub DeleteAuroraAlroToLien(Id As Long) Implements IAuroraAlroToLienDAL.DeleteAuroraAlroToLien
        Dim sQuery As String = "DELETE FROM AURORA_ALROTO_LIEN WHERE IDLIEN = :ID"
        Dim cmd As OracleCommand = Nothing
        Dim bInnerTrans As Boolean

        ' BeginTransaction runs outside the Try, so a failure to start the transaction is neither
        ' logged nor wrapped in a DALException.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then ' No transcation was passed to the function
            bInnerTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, Id)
            cmd.ExecuteNonQuery()
            If bInnerTrans Then Session.CommitTransaction()
        Catch ex As Exception
            If bInnerTrans Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToLien") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' IDLIEN is read without a null check. Each of the other four columns is copied only when it
    ''' is not null; otherwise the property keeps the new object's initial value. NOLIEN is read as
    ''' a decimal and turned into text with CStr. The description passes through EncodeString before
    ''' it is stored.
    ''' </summary>
    Private Function CreateAuroraAlroToLienFromDataReader(ByRef objReader As OracleDataReader) As AuroraAlroToLien
        Dim oAuroraAlroToLien = New AuroraAlroToLien()

        With objReader
            oAuroraAlroToLien.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then oAuroraAlroToLien.NoLien = CStr(.GetDecimal(1))
            If Not .IsDBNull(2) Then oAuroraAlroToLien.DescriptionLien = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then oAuroraAlroToLien.IdCodeClass = .GetInt64(3)
            If Not .IsDBNull(4) Then oAuroraAlroToLien.IdModeleDeclassement = .GetInt64(4)

            Return oAuroraAlroToLien
        End With
    End Function

End Class
