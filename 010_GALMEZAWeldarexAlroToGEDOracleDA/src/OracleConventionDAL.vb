' Reads and writes convention records in Oracle through the session's shared connection and
' transaction. The fetch methods select the Convention columns in one fixed order and map each row
' through CreateConventionObjectFromDataReader, which also passes the object to the inherited
' FetchObjet. Save and update call the inherited SaveObjet or UpdateObjet first, then write the
' convention-specific columns with a second command. Each write starts its own transaction only
' when the session has none, and commits or rolls back only a transaction it started. Errors
' caught inside each Try block, other than a missing record, are logged and rethrown as
' DALException with the command name.
Option Explicit On
Option Strict On

Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class OracleConventionDAL
    Inherits OracleObjetDAL
    Implements IConventionDAL

#Region "Private Constants"
    ''' <summary>
    ''' Format template: {0} receives the public method name, and the caught exception's message is
    ''' appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order here is the contract for CreateConventionObjectFromDataReader, which reads
    ''' by ordinal 0 to 9. Adding, removing or reordering a column means updating both places
    ''' together. Callers append their own WHERE or ORDER BY clause to this text.
    ''' </summary>
    Private Const SQLFETCHCONVENTION As String = "SELECT objetID, maxversion, code, dossierid, conserverhistconsultation, delaisuppr, typedelaisuppr, imagelogo, manageDuplicate, allownorulefolderaddin FROM Convention"
#End Region

#Region " Private members "
    ''' <summary>
    ''' Shared by every instance of this class.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region


#Region " Private Properties "
    ''' <summary>
    ''' Casts the session connection with CType, so a session whose connection is not an
    ''' OracleConnection fails here with an InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

#Region " Public Methods "

    ''' --------------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Fetches all information into the database for a single convention 
    ''' by a unique convention id
    ''' </summary>
    ''' <param name="conventionID"></param>
    ''' <returns>The Convention object data linked to this id</returns>
    ''' --------------------------------------------------------------------------------
    Public Function FetchConvention(ByVal conventionID As Long) As Convention Implements IConventionDAL.FetchConvention
        ' This default object is replaced on success. It is never returned empty, because a
        ' missing row throws below.
        Dim convention As New Convention
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        ' The command is created and bound before the Try block, so an exception raised here
        ' reaches the caller as is rather than as a DALException.
        objCmd = OracleCommon.CreateOracleTextCommand( _
            SQLFETCHCONVENTION + " WHERE objetID = :dataId", DataSourceConnection)
        ' Enlists the command in the session's current transaction, if there is one, so the read
        ' sees uncommitted work made through the same session.
        Session.BindToTransaction(objCmd)

        Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "dataId", OracleDbType.Int64, conventionID)

        Try
            ' SingleRow suits a lookup on objetID, which is expected to match at most one row.
            ' Only the first row is read either way.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

            ' An ID with no matching row leads to RecordInexistantException instead of an empty
            ' Convention.
            If (objReader.Read()) Then
                convention = CreateConventionObjectFromDataReader(objReader)
            Else
                Throw New Commun.DAL.RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & conventionID)
            End If

        Catch rne As Commun.DAL.RecordInexistantException
            ' Rethrows the not-found exception unchanged, so the general handler below does not
            ' log it or wrap it in DALException. Callers can still catch it by its own type.
            Throw

        Catch objEx As Exception
            m_logger.Error("Erreur à la lecture de la convention ID #" & conventionID)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchConvention") + objEx.Message, objEx)
        Finally
            ' The reader is closed before the command is disposed. The IsClosed test skips a
            ' reader that is already closed.
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return convention

    End Function

    ''' <summary>
    ''' Returns every convention sorted by code. An empty table yields an empty list, not an error.
    ''' </summary>
    Public Function FetchConventionList() As ConventionsList Implements IConventionDAL.FetchConventionList
        Dim objConventionsList As New ConventionsList
        Dim objReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing

        Try
            objCmd = OracleCommon.CreateOracleTextCommand( _
                SQLFETCHCONVENTION + " ORDER BY CODE", DataSourceConnection)
            Session.BindToTransaction(objCmd)
            objReader = objCmd.ExecuteReader()

            While (objReader.Read)
                ' For each row, CreateConventionObjectFromDataReader also calls FetchObjet while
                ' this reader is still open. A list of N conventions therefore makes N such calls
                ' during the loop.
                objConventionsList.Add(CreateConventionObjectFromDataReader(objReader))
            End While

        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConventionList'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchConventionList") + objEx.Message, objEx)
        Finally
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return objConventionsList
    End Function

    ''' --------------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Save the values of the convention in database.
    ''' </summary>
    ''' <param name="newConvention">Object Convention to save.</param>
    ''' <remarks>
    ''' This method call the 'SaveObjet' method inherited to save the generic properties of the convention.
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Function SaveConvention(ByVal newConvention As Convention) As Convention Implements IConventionDAL.SaveConvention
        Dim objCmd As OracleCommand = Nothing
        ' Set to True only when this method begins the transaction. It decides whether this
        ' method, or the caller, commits or rolls back.
        Dim bInTransaction As Boolean

        Dim sql As String
        sql = "INSERT INTO convention (objetid, maxversion, code, dossierid, conserverhistconsultation, delaisuppr, typedelaisuppr,imagelogo,manageduplicate,allownorulefolderaddin) " + _
            "VALUES (:DataId, :MaxVersion, :Code, :dossierid, :conserverhistconsultation, :delaisuppr, :typedelaisuppr,:imagelogo,:manageduplicate,:allownorulefolderaddin)"

        ' if there is no transaction start one specificaly for this exectution
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' With a caller-owned transaction, this flag stays False. Commit and rollback are then
            ' left to the caller, and this method only rethrows.
            bInTransaction = True
            Session.BeginTransaction()
        End If

        ' SaveObjet runs first, inside the same transaction. A failure of the convention INSERT
        ' therefore also rolls back SaveObjet's work when this method owns the transaction.
        Try
            ' Save generic properties
            SaveObjet(newConvention)

            ' Save specific properties
            objCmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(objCmd)
            ' The ID is read from newConvention after SaveObjet has run.
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "dataId", OracleDbType.Int64, newConvention.ID)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "MaxVersion", OracleDbType.Int32, newConvention.nbVersionMax)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "Code", OracleDbType.Varchar2, newConvention.Code)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "dossierid", OracleDbType.Int64, newConvention.DossierId)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "conserverhistconsultation", OracleDbType.Varchar2, newConvention.ConserverHistConsultation)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "delaisuppr", OracleDbType.Int32, newConvention.DelaiSuppr)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "typedelaisuppr", OracleDbType.Int32, newConvention.TypeDelaiSuppr)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "imagelogo", OracleDbType.Varchar2, newConvention.LogoConvention)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "manageduplicate", OracleDbType.Varchar2, newConvention.ManageDuplicate)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "allownorulefolderaddin", OracleDbType.Varchar2, newConvention.AllowNoRuleFolderAddin)
            objCmd.ExecuteNonQuery()

            ' If we start the transaction, commit it.
            If bInTransaction Then
                Session.CommitTransaction()
            End If

        Catch objEx As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveConvention'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveConvention") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

        ' Returns the same instance it received, not a newly read copy.
        Return newConvention
    End Function

    ''' --------------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Updates properties of a convention object
    ''' </summary>
    ''' <param name="objConvention">The convention to be updated</param>
    ''' --------------------------------------------------------------------------------
    Public Sub UpdateConvention(ByVal objConvention As Convention) Implements IConventionDAL.UpdateConvention
        ' Follows the same transaction rule as SaveConvention: the method commits or rolls back
        ' only a transaction it began itself.
        Dim objCmd As OracleCommand = Nothing
        Dim bInTransaction As Boolean

        ' if there is no transaction start one specifically for this exectution
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        ' UpdateObjet runs before the convention UPDATE, so both changes fall inside one
        ' transaction. The two True arguments are passed through to the inherited method
        ' unchanged.
        Try
            ' Update generic properties
            UpdateObjet(objConvention, True, True)

            ' Update specific properties
            objCmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand("UPDATE convention " + _
                    "SET maxversion = :MaxVersion " + _
                    ",code = :Code, dossierid = :dossierid, conserverhistconsultation = :conserverhistconsultation, delaisuppr = :delaisuppr, typedelaisuppr = :typedelaisuppr, imagelogo = :imagelogo, manageDuplicate= :manageduplicate, allownorulefolderaddin=:allownorulefolderaddin " + _
                    "WHERE objetid = :dataId", DataSourceConnection)
            Session.BindToTransaction(objCmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "MaxVersion", OracleDbType.Int32, objConvention.nbVersionMax)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "Code", OracleDbType.Varchar2, objConvention.Code)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "dossierid", OracleDbType.Int64, objConvention.DossierId)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "conserverhistconsultation", OracleDbType.Varchar2, objConvention.ConserverHistConsultation)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "delaisuppr", OracleDbType.Int32, objConvention.DelaiSuppr)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "typedelaisuppr", OracleDbType.Int32, objConvention.TypeDelaiSuppr)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "dataId", OracleDbType.Int64, objConvention.ID)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "imagelogo", OracleDbType.Varchar2, objConvention.LogoConvention)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "manageduplicate", OracleDbType.Varchar2, objConvention.ManageDuplicate)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "allownorulefolderaddin", OracleDbType.Varchar2, objConvention.AllowNoRuleFolderAddin)

            ' An ID with no matching convention row updates zero rows without raising an error
            ' here.
            objCmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If

        Catch objEx As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateConvention'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateConvention") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' --------------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Deletes a convention from the database 
    ''' with a unique convention id
    ''' </summary>
    ''' <param name="conventionId">The convention ID</param>
    ''' --------------------------------------------------------------------------------
    Public Sub DeleteConvention(ByVal conventionId As Long) Implements IConventionDAL.DeleteConvention
        ' Removal is delegated to the prc_delete_convention stored procedure. Which related rows
        ' it removes is decided in the database, not here.
        Dim objCmd As OracleCommand = Nothing
        Dim bInTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand

            objCmd.CommandType = CommandType.StoredProcedure
            objCmd.CommandText = "prc_delete_convention"
            ' The CommandTimeout value is in seconds, so this allows the procedure up to an hour
            ' before the call fails.
            objCmd.CommandTimeout = 3600
            objCmd.Connection = DataSourceConnection
            ' This command is built by hand rather than through CreateOracleTextCommand, so
            ' connection and transaction binding are set explicitly here.
            Session.BindToTransaction(objCmd)

            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "a_idconvention", OracleDbType.Int64, conventionId)
            objCmd.ExecuteNonQuery()

            If bInTransaction Then
                Session.CommitTransaction()
            End If

        Catch objEx As Exception
            If bInTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteConvention'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteConvention") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region " Private Methods "
    ''' --------------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Create a business object from 
    ''' the data of a 'Convention'.
    ''' </summary>
    ''' <param name="objReader">Oracle DataReader (position on the record to read).</param>
    ''' <returns>Business object of type Convention got from data source.</returns>
    ''' --------------------------------------------------------------------------------
    Private Function CreateConventionObjectFromDataReader(ByRef objReader As OracleDataReader) As Convention
        ' Expects the reader to be positioned on a row whose columns follow SQLFETCHCONVENTION.
        Dim convention As New Convention

        With objReader

            ' Ordinals 0 and 2 (objetID and code) are read without a null check. A NULL in either
            ' column makes the Get call throw, which the callers wrap in DALException.
            convention.ID = .GetInt64(0)
            ' Each nullable column is skipped when NULL, so the matching property keeps whatever
            ' default Convention gives it.
            If Not .IsDBNull(1) Then convention.nbVersionMax = .GetInt32(1)
            convention.Code = Commun.DAL.BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then convention.DossierId = .GetInt64(3)
            If Not .IsDBNull(4) Then convention.ConserverHistConsultation = Commun.DAL.BaseDAL.EncodeString(.GetString(4))
            ' These two columns are read as Decimal and narrowed with CInt. CInt rounds to the
            ' nearest integer, with halves going to the even value: 2.5 becomes 2 and 3.5 becomes
            ' 4.
            If Not .IsDBNull(5) Then convention.DelaiSuppr = CInt(.GetDecimal(5))
            If Not .IsDBNull(6) Then convention.TypeDelaiSuppr = CInt(.GetDecimal(6))
            If Not .IsDBNull(7) Then convention.LogoConvention = Commun.DAL.BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then convention.ManageDuplicate = Commun.DAL.BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then convention.AllowNoRuleFolderAddin = Commun.DAL.BaseDAL.EncodeString(.GetString(9))
        End With

        ' Called only after ID is set from column 0, so FetchObjet receives the object with its
        ' identifier already filled in.
        FetchObjet(convention)

        Return convention
    End Function

#End Region

End Class
