' Reads and writes councillor rows of CSP_COUNCILLOR over the Oracle connection held by the
' inherited Session, and maps them to and from Councillor objects. Delete and Save begin, commit
' and roll back their own transaction only when the session has none open, so they can also run
' inside a caller's transaction; reads just bind to whatever transaction is current. The Get and
' GetAll overloads lead into one single-row query and one filtered list query. Each row read is
' turned into an object by CreateCouncillorFromDataReader. Failures are logged through one shared
' logger and rethrown as DALException, carrying the command name and the original message.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Council
''' <summary>
''' Serves both the councillor-specific interface and the generic IBaseDal GetAll shapes, several of
''' which accept a loadAllChild flag that they do not use.
''' </summary>
Public Class OracleCouncillorDAL : Inherits BaseDAL : Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL

#Region "Private Members"

    ''' <summary>
    ''' Prefix for every wrapped exception message: {0} takes the method name and the original
    ''' exception message is appended after the colon, so for Delete the text ends with "...the
    ''' 'Delete' command on the Oracle data source: " followed by the Oracle error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILLOR WHERE Id = :Id"

    ''' <summary>
    ''' Runs as an anonymous PL/SQL block so that RETURNING can hand the new row's Id back through
    ''' the :Id output parameter added in Save; CREELE and CREEPAR are written only by this
    ''' statement.
    ''' </summary>
    Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); BEGIN     INSERT INTO CSP_COUNCILLOR (COUNCILLOR_NUMBER, COUNCILLOR_NAME, COUNCILLOR_EMAIL, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION, COUNCILLOR_DENOMINATION, COUNCILLOR_FUNCTIONTITLE, INACTIVEDATE, PRESIDENT, NUMBEROFVOTES, COUNCILLOR_DENOMINATION_2, COUNCILLOR_FUNCTIONTITLE_2)      VALUES (:councillorNumber, :councillorName, :councillorEMail, :creele, :creepar, :modifiele, :modifiepar, :idconvention, :councillorDenomination, :councillorFunctionTitle, :inactiveDate, :president, :numberofvotes, :councillorDenomination_2, :councillorFunctionTitle_2)      returning id into :Id; END;"

    ''' <summary>
    ''' CREELE and CREEPAR are left out of the SET list, so an update keeps the original creation
    ''' stamp and only refreshes the modification columns; the row is chosen by :id.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILLOR SET COUNCILLOR_NUMBER=:councillorNumber, COUNCILLOR_NAME=:councillorName, COUNCILLOR_EMAIL=:councillorEMail, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, IDCONVENTION=:idconvention, COUNCILLOR_DENOMINATION=:councillorDenomination, COUNCILLOR_FUNCTIONTITLE=:councillorFunctionTitle, INACTIVEDATE=:inactiveDate, PRESIDENT=:president, NUMBEROFVOTES=:numberofvotes, COUNCILLOR_DENOMINATION_2=:councillorDenomination_2, COUNCILLOR_FUNCTIONTITLE_2=:councillorFunctionTitle_2 WHERE Id=:id "

    ''' <summary>
    ''' Shared start of the list query, with no WHERE clause, because GetAll appends its own; the
    ''' LEFT JOIN keeps councillors that have no link row for the given council session, and for
    ''' them SESSION_INACTIVEDATE comes back NULL.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT C.ID, C.COUNCILLOR_NUMBER, C.COUNCILLOR_NAME, C.COUNCILLOR_EMAIL, C.CREELE, C.CREEPAR, C.MODIFIELE, C.MODIFIEPAR, C.IDCONVENTION, C.COUNCILLOR_DENOMINATION, C.COUNCILLOR_FUNCTIONTITLE, C.INACTIVEDATE, C.PRESIDENT, C.NUMBEROFVOTES, C.COUNCILLOR_DENOMINATION_2,  C.COUNCILLOR_FUNCTIONTITLE_2, CCC.COUNCILLOR_INACTIVEDATE AS SESSION_INACTIVEDATE FROM CSP_COUNCILLOR C LEFT JOIN CSP_COUNCILCOUNCILLOR CCC ON CCC.CSP_COUNCILLORID = C.ID AND CCC.CSP_COUNCILID = :councilSessionID "

#End Region

    ''' <summary>
    ''' One logger shared by all instances; every catch block writes to it before rethrowing.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#Region "ctor"

    ''' <summary>
    ''' Nothing to set up; the session and its connection come from BaseDAL.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The cast raises an exception if the session holds a connection that is not an
    ''' OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Efface un enregistrement de Councillor
    ''' </summary>
    ''' <param name="id">pk de l'enregistrement à effacer</param>
    Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL.Delete

        ' True only when this call opened the transaction, so that only this call commits or rolls
        ' it back; inside a caller's transaction the outcome is left to the caller.
        Dim bCommitNeed As Boolean
        Dim objCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            bCommitNeed = True

            Session.BeginTransaction()

        End If

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)

            ' Binding to the session transaction makes the delete part of whichever transaction is
            ' current, either the one begun above or the caller's.
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, id)

            ' The affected row count is not checked, so an id that matches no row still ends with
            ' True.
            objCommand.ExecuteNonQuery()

            If bCommitNeed Then
                Session.CommitTransaction()
            End If
            Return True

        Catch ex As Exception
            ' Rolls back only a transaction this call began; when a caller owns the transaction,
            ' the exception is rethrown and the caller decides.
            If bCommitNeed Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            ' The original exception is kept as InnerException, and its message is appended to the
            ' ERRORMESSAGE prefix.
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            ' Disposed in Finally so the command is released on both success and failure;
            ' disposing the command does not close the session's connection.
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sélectionne un enregistement de Councillor
    ''' </summary>
    ''' <param name="id">pk de l'enregistrement à sélectionner</param>
    Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL.Get
        ' This default instance is replaced by the mapped row, and a missing row throws below, so
        ' no empty object is returned.
        Dim objReturn As New GALMEZA.Weldarex.AlroTo.GED.Council.Councillor
        ' Same text as SQL_SELECT with a WHERE on the Id, written inline instead of being built
        ' with a StringBuilder.
        Dim sqlQuery As String = "SELECT C.ID, C.COUNCILLOR_NUMBER, C.COUNCILLOR_NAME, C.COUNCILLOR_EMAIL, C.CREELE, C.CREEPAR, C.MODIFIELE, C.MODIFIEPAR, C.IDCONVENTION, C.COUNCILLOR_DENOMINATION, C.COUNCILLOR_FUNCTIONTITLE, C.INACTIVEDATE, C.PRESIDENT, C.NUMBEROFVOTES, C.COUNCILLOR_DENOMINATION_2,  C.COUNCILLOR_FUNCTIONTITLE_2, CCC.COUNCILLOR_INACTIVEDATE AS SESSION_INACTIVEDATE FROM CSP_COUNCILLOR C LEFT JOIN CSP_COUNCILCOUNCILLOR CCC ON CCC.CSP_COUNCILLORID = C.ID AND CCC.CSP_COUNCILID = :councilSessionID  WHERE C.Id = :id"
        Dim objReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing

        Try

            objCmd = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)

            Session.BindToTransaction(objCmd)

            ' The join needs a value for :councilSessionID; with 0, only a link row whose council
            ' id is 0 could match, and this method does not read SESSION_INACTIVEDATE.
            OracleCommon.AddParamToCommand(objCmd, "councilSessionID", OracleDbType.Int64, 0L)
            OracleCommon.AddParamToCommand(objCmd, "id", OracleDbType.Int64, id)

            objReader = objCmd.ExecuteReader()

            ' Only the first row is mapped; any further rows are not read.
            If objReader.Read() Then

                objReturn = CreateCouncillorFromDataReader(objReader)

            Else
                ' A missing id is reported with its own exception, not with a Nothing result, so
                ' callers must catch it.
                Throw New Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to councillor ID #" & id)

            End If
        Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
            ' This handler comes first, so this exception passes out unchanged and unlogged before
            ' the broader handlers below can log or wrap it.
            Throw
        Catch ex As Commun.DAL.DALException
            ' A DALException that is already wrapped is logged but not wrapped again.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only when it exists and is still open.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return objReturn

    End Function


    ''' <summary>
    ''' Sélectionne un enregistement de Councillor
    ''' </summary>
    ''' <param name="id">pk de l'enregistrement à sélectionner</param>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL.Get

        ' loadAllChild has no effect; the result is the same as Get(id).
        Return [Get](id)

    End Function

    ''' <summary>
    ''' Retourne tous les enregistrements de Councillor d'une convention
    ''' </summary>
    ''' <param name="idConvention">PK de la convention</param>
    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of Councillor).GetAll

        ' loadAllChild is ignored and no search text is given, so through the three-argument
        ' overload this returns the convention's councillors that are active now, meaning
        ' INACTIVEDATE is NULL or not earlier than Sysdate.
        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    ''' Retourne tous les enregistrements de Councillor d'une convention
    ''' </summary>
    ''' <param name="idConvention">PK de la convention</param>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of Councillor).GetAll

        ' Same result as the overload above: every councillor of the convention still active at
        ' the database's current time.
        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    ''' Retourne les enregistrements de Councillor correspondant aux critères de recherche
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of Councillor).GetAll

        ' Sets manageInactiveDate to True with no reference date, so inactive councillors are
        ' filtered out against Sysdate, and councilSessionID keeps its default of 0.
        Return GetAll(typeSearch, textSearch, idConvention, True, Nothing)

    End Function

    ''' <summary>
    ''' Retourne les enregistrements de Councillor correspondant aux critères de recherche
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, manageInactiveDate As Boolean, dateToValidateInactiveCoucillor As DateTime?, Optional ByVal councilSessionID As Long = Nothing) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL.GetAll
        ' councilSessionID defaults to 0 when omitted. It only feeds the LEFT JOIN, so it changes
        ' CouncilInactiveDate on the results but never which councillors are returned.
        Dim objReturn As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor)
        Dim objReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing
        ' Collects the WHERE clause, which is appended to SQL_SELECT once every condition is
        ' known.
        Dim sb As New StringBuilder()

        Try

            objCmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)

            Session.BindToTransaction(objCmd)

            ' The convention filter is always present, so each returned councillor belongs to
            ' idConvention.
            sb.Append(" WHERE C.IDCONVENTION = :idconvention ")

            ' When manageInactiveDate is False no date filter is added, and inactive councillors
            ' are returned too.
            If manageInactiveDate Then
                ' Prise de en compte d'une date d'inactivité pour vérifier si on envoi seuelement les conseiller actif
                ' ou tous
                If (dateToValidateInactiveCoucillor.HasValue AndAlso Not dateToValidateInactiveCoucillor.Value = Nothing) Then
                    ' A supplied date that is not the default DateTime value drops councillors
                    ' whose inactive date falls before it and keeps those whose inactive date is
                    ' on or after it.
                    sb.Append(" AND (C.INACTIVEDATE IS NULL OR C.INACTIVEDATE >= :inactiveDate)")
                    OracleCommon.AddParamToCommand(objCmd, "inactiveDate", OracleDbType.Date, dateToValidateInactiveCoucillor)
                Else
                    ' No date, or the default DateTime value, falls back to the database clock;
                    ' Sysdate carries a time of day, so a councillor whose inactive date is
                    ' earlier on the same day is already excluded.
                    sb.Append(" AND (C.INACTIVEDATE IS NULL OR C.INACTIVEDATE >= Sysdate)")
                End If
            End If

            ' The name filter applies only when textSearch is non-empty and typeSearch equals
            ' "name" in any casing; typeSearch is then read, so it must not be Nothing, or the
            ' call ends in a DALException.
            If Not String.IsNullOrEmpty(textSearch) AndAlso typeSearch.ToLower = "name" Then
                sb.Append(" AND LOWER(C.COUNCILLOR_NAME) LIKE :textSearch ")
                ' Turns the text into a prefix match unless it already ends with %: "Dup" becomes
                ' "dup%" after lowercasing, while "%pont%" is kept as it is; both the column and
                ' the text are lowercased, so the match ignores case.
                If textSearch(textSearch.Length - 1) <> "%" Then
                    textSearch = textSearch & "%"
                End If

                OracleCommon.AddParamToCommand(objCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
            End If

            ' Appended only after every condition is decided; the parameters are added to the
            ' command separately.
            objCmd.CommandText += sb.ToString
            OracleCommon.AddParamToCommand(objCmd, "idconvention", OracleDbType.Int64, idConvention)
            ' Supplied even when it is 0, because the join in SQL_SELECT always refers to
            ' :councilSessionID.
            OracleCommon.AddParamToCommand(objCmd, "councilSessionID", OracleDbType.Int64, councilSessionID)

            objReader = objCmd.ExecuteReader()

            While objReader.Read

                Dim objElem As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor = CreateCouncillorFromDataReader(objReader)
                ' SESSION_INACTIVEDATE comes from the optional link row; when there is no such
                ' row, CouncilInactiveDate keeps the value the new object was created with.
                If Not objReader.IsDBNull(objReader.GetOrdinal("SESSION_INACTIVEDATE")) Then
                    objElem.CouncilInactiveDate = objReader.GetDateTime(objReader.GetOrdinal("SESSION_INACTIVEDATE"))
                End If

                ' Rows are added in the order the reader returns them; the query has no ORDER BY,
                ' so that order is not fixed.
                objReturn.Add(objElem)
            End While

        Catch ex As Exception
            ' Every failure, including a DALException raised by deeper calls, is wrapped again
            ' here, unlike in Get.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        ' When no councillor matches, an empty list is returned, not Nothing.
        Return objReturn

    End Function

    ''' <summary>
    ''' Retourne les enregistrements de Councillor correspondant aux critères de recherche
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of Councillor).GetAll

        ' loadAllChild is ignored; the search goes through the three-argument overload, so only
        ' currently active councillors are returned.
        Return GetAll(typeSearch, textSearch, idConvention)

    End Function

    ''' <summary>
    ''' Sauvegarde un enregistrement de Councillor
    ''' </summary>
    ''' <param name="Councillor">objet Councillor contenant les info à sauvegarder</param>
    Public Function Save(ByVal Councillor As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncillorDAL.Save

        ' objReturn points to the same object as the parameter, so the Id and audit stamps set
        ' below are also seen by the caller and by the Return at the end.
        Dim objReturn As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor
        Dim bCommitNeed As Boolean
        Dim objCommand As OracleCommand = Nothing

        ' Same ownership rule as Delete: begin, commit and roll back only when no transaction is
        ' open yet.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            bCommitNeed = True

            Session.BeginTransaction()

        End If

        Try
            objReturn = Councillor

            ' An Id of 0 marks an object not yet stored and selects INSERT; any other value
            ' updates the row with that Id.
            If objReturn.Id = 0 Then
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)

                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "councillorNumber", OracleDbType.Varchar2, objReturn.CouncillorNumber)
                OracleCommon.AddParamToCommand(objCommand, "councillorName", OracleDbType.Varchar2, objReturn.CouncillorName)
                ' Null and empty strings are both stored as NULL, and on reading, a NULL column
                ' leaves the property at the default of a new Councillor.
                If String.IsNullOrEmpty(objReturn.CouncillorEMail) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorEMail", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorEMail", OracleDbType.Varchar2, objReturn.CouncillorEMail)
                End If
                ' Called before the audit parameters are bound, so the values read on the next
                ' lines are the ones it has just prepared.
                objReturn.ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.Date, objReturn.CreerLe)
                OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, objReturn.CreerPar)
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objReturn.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objReturn.ModifiePar)
                ' A ConventionId of 0 is stored as NULL; on reading, a NULL idconvention leaves
                ' ConventionId at its default.
                If objReturn.ConventionId = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, objReturn.ConventionId)
                End If


                If String.IsNullOrEmpty(objReturn.CouncillorDenomination) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination", OracleDbType.Varchar2, objReturn.CouncillorDenomination)
                End If
                If String.IsNullOrEmpty(objReturn.CouncillorFunctionTitle) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle", OracleDbType.Varchar2, objReturn.CouncillorFunctionTitle)
                End If
                ' Both Nothing and DateTime.MinValue mean no inactive date and are stored as NULL;
                ' any other value is bound as a timestamp.
                If (objReturn.InactiveDate Is Nothing OrElse objReturn.InactiveDate = DateTime.MinValue) Then
                    OracleCommon.AddParamToCommand(objCommand, "inactiveDate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "inactiveDate", OracleDbType.TimeStamp, objReturn.InactiveDate)
                End If
                ' The Boolean is stored as a character made by OracleCommon.GetCharFromBoolean and
                ' read back with SetBooleanFromChar.
                OracleCommon.AddParamToCommand(objCommand, "President", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objReturn.President))
                OracleCommon.AddParamToCommand(objCommand, "numberofvotes", OracleDbType.Decimal, objReturn.NumberOfVotes)


                If String.IsNullOrEmpty(objReturn.CouncillorDenomination2) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination_2", OracleDbType.Varchar2, objReturn.CouncillorDenomination2)
                End If
                If String.IsNullOrEmpty(objReturn.CouncillorFunctionTitle2) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle_2", OracleDbType.Varchar2, objReturn.CouncillorFunctionTitle2)
                End If
                ' Output parameter filled by the RETURNING clause of SQL_INSERT; it must be in the
                ' collection before ExecuteNonQuery runs.
                Dim objParam As OracleParameter = New OracleParameter(":Id", OracleDbType.Int64) With {.Direction = ParameterDirection.Output}
                objCommand.Parameters.Add(objParam)

                objCommand.ExecuteNonQuery()

                ' The returned value is converted through its string form into the new Id, so the
                ' caller's object is no longer treated as new and a second Save updates it.
                objReturn.Id = Int64.Parse(objParam.Value.ToString)
            Else
                ' The update binds the same values as the insert except the creation columns, plus
                ' the key for the WHERE clause.
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)

                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "councillorNumber", OracleDbType.Varchar2, objReturn.CouncillorNumber)
                OracleCommon.AddParamToCommand(objCommand, "councillorName", OracleDbType.Varchar2, objReturn.CouncillorName)
                If String.IsNullOrEmpty(objReturn.CouncillorEMail) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorEMail", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorEMail", OracleDbType.Varchar2, objReturn.CouncillorEMail)
                End If
                ' Refreshes only the modification stamp; CreerLe and CreerPar are not bound,
                ' matching SQL_UPDATE.
                objReturn.ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objReturn.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objReturn.ModifiePar)
                If objReturn.ConventionId = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, objReturn.ConventionId)
                End If


                If String.IsNullOrEmpty(objReturn.CouncillorDenomination) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination", OracleDbType.Varchar2, objReturn.CouncillorDenomination)
                End If
                If String.IsNullOrEmpty(objReturn.CouncillorFunctionTitle) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle", OracleDbType.Varchar2, objReturn.CouncillorFunctionTitle)
                End If
                If (objReturn.InactiveDate Is Nothing OrElse objReturn.InactiveDate = DateTime.MinValue) Then
                    OracleCommon.AddParamToCommand(objCommand, "inactiveDate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "inactiveDate", OracleDbType.TimeStamp, objReturn.InactiveDate)
                End If
                OracleCommon.AddParamToCommand(objCommand, "President", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objReturn.President))
                OracleCommon.AddParamToCommand(objCommand, "numberofvotes", OracleDbType.Decimal, objReturn.NumberOfVotes)


                If String.IsNullOrEmpty(objReturn.CouncillorDenomination2) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorDenomination_2", OracleDbType.Varchar2, objReturn.CouncillorDenomination2)
                End If
                If String.IsNullOrEmpty(objReturn.CouncillorFunctionTitle2) Then
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillorFunctionTitle_2", OracleDbType.Varchar2, objReturn.CouncillorFunctionTitle2)
                End If

                ' The update's row count is not checked, so an Id that no longer exists in the
                ' table ends without error.
                OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, objReturn.Id)

                objCommand.ExecuteNonQuery()
            End If

            ' Clearing this local does not change the result, which is the parameter object
            ' returned below.
            objReturn = Nothing

            If bCommitNeed Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' If the insert fails, the assignment of the new Id is never reached, so the object
            ' keeps Id 0 and a retry inserts again.
            If bCommitNeed Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Returns the caller's own instance, which now carries the new Id after an insert and the
        ' refreshed audit stamps.
        Return Councillor

    End Function

#End Region

#Region "Private method"
    ''' <summary>
    ''' Procedure commune de remplissage d'un objet Councillor venant à partir d'un Datareader
    ''' </summary>
    Private Function CreateCouncillorFromDataReader(ByRef objReader As OracleDataReader) As GALMEZA.Weldarex.AlroTo.GED.Council.Councillor

        ' Starts from a new object, so a column that is NULL leaves the matching property at its
        ' default value.
        Dim objReturn As New GALMEZA.Weldarex.AlroTo.GED.Council.Councillor

        ' The caller must already have positioned the reader on a row with Read; this method reads
        ' only that row and never advances the reader.
        With objReader

            ' Id is read without a NULL check; both queries that use this mapper select C.ID from
            ' the councillor table itself.
            objReturn.Id = .GetInt64(.GetOrdinal("Id"))

            If Not .IsDBNull(.GetOrdinal("Councillor_Number")) Then
                ' Text columns pass through BaseDAL.EncodeString before they are stored on the
                ' object.
                objReturn.CouncillorNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Number")))
            End If

            If Not .IsDBNull(.GetOrdinal("Councillor_Name")) Then
                objReturn.CouncillorName = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Name")))
            End If

            If Not .IsDBNull(.GetOrdinal("Councillor_EMail")) Then
                objReturn.CouncillorEMail = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_EMail")))
            End If

            If Not .IsDBNull(.GetOrdinal("Creele")) Then
                objReturn.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            End If

            If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                objReturn.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
            End If

            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                objReturn.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            End If

            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                objReturn.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            End If

            If Not .IsDBNull(.GetOrdinal("idconvention")) Then
                objReturn.ConventionId = .GetInt64(.GetOrdinal("idconvention"))
            End If

            If Not .IsDBNull(.GetOrdinal("Councillor_Denomination")) Then
                objReturn.CouncillorDenomination = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Denomination")))
            End If
            If Not .IsDBNull(.GetOrdinal("Councillor_FunctionTitle")) Then
                objReturn.CouncillorFunctionTitle = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_FunctionTitle")))
            End If

            ' A NULL column leaves InactiveDate at its default; Save turns both Nothing and
            ' DateTime.MinValue back into NULL.
            If Not .IsDBNull(.GetOrdinal("InactiveDate")) Then
                objReturn.InactiveDate = .GetDateTime(.GetOrdinal("InactiveDate"))
            End If
            If Not .IsDBNull(.GetOrdinal("President")) Then
                ' The stored character is turned back into a Boolean by the counterpart of the
                ' conversion Save uses.
                objReturn.President = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("President"))))
            End If
            ' NUMBEROFVOTES is read without a NULL check, so a row with NULL there makes the whole
            ' Get or GetAll fail; Convert.ToInt32 rounds a fractional value to the nearest even
            ' integer, for example 2.5 becomes 2 and 3.5 becomes 4.
            objReturn.NumberOfVotes = Convert.ToInt32(.GetDecimal(.GetOrdinal("NUMBEROFVOTES")))

            If Not .IsDBNull(.GetOrdinal("Councillor_Denomination_2")) Then
                objReturn.CouncillorDenomination2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Denomination_2")))
            End If
            If Not .IsDBNull(.GetOrdinal("councillor_FunctionTitle_2")) Then
                objReturn.CouncillorFunctionTitle2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("councillor_FunctionTitle_2")))
            End If

        End With

        Return objReturn
    End Function

#End Region

End Class
End Namespace
