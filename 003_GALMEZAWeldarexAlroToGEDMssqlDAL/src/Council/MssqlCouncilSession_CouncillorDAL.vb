' Keeps the link rows between a council session and its councillors in the CSP_COUNCILCOUNCILLOR
' table of a SQL Server database. SaveAll drives the write path: DeleteAll clears the session's
' rows (by default only the active ones), GetAll re-reads what survived, and Save inserts one row
' per councillor not already stored. GetAll rebuilds each councillor through a second DAL obtained
' lazily from the factory, then overlays the stored inactive date. Each write joins the session's
' open transaction or, if none is open, starts and ends its own; each failure is logged and
' rethrown as a DALException naming the command.
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports System.Linq

Namespace Council
Public Class MssqlCouncilSession_CouncillorDAL
    Inherits Commun.DAL.BaseDAL
    Implements ICouncilSession_CouncillorDAL

#Region "Requêtes SQL"

    ''' <summary>
    ''' The {0} slot receives the method name, and the caught exception's message is appended after
    ''' the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILCOUNCILLOR"
    Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILCOUNCILLOR (CSP_COUNCILID, CSP_COUNCILLORID, COUNCILLOR_INACTIVEDATE) VALUES (@csp_councilid, @csp_councillorid ,@COUNCILLOR_INACTIVEDATE) "

    ''' <summary>
    ''' Has no WHERE clause; GetAll appends the council filter, so this text must keep ending with
    ''' the table name and a space.
    ''' </summary>
    Private Const SQL_SELECT As String = "select CSP_COUNCILCOUNCILLOR.CSP_COUNCILID, CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID , COUNCILLOR_INACTIVEDATE FROM CSP_COUNCILCOUNCILLOR "
#End Region

    ''' <summary>
    ''' Cached councillor DAL, filled on first use by the CouncillorDAL property and reused for
    ''' every row read afterwards.
    ''' </summary>
    Private m_MssqlCouncillorDAL As GED.DAL.Council.ICouncillorDAL


    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' The session's connection must be a SqlConnection; any other type makes CType throw
            ' an InvalidCastException.
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

    Private ReadOnly Property CouncillorDAL() As GED.DAL.Council.ICouncillorDAL
        Get
            If (m_MssqlCouncillorDAL Is Nothing) Then
                ' Built from the same session, so councillor lookups run on the same connection
                ' and can see uncommitted rows of the current transaction.
                m_MssqlCouncillorDAL = CType(MyBase.Factory.GetDAL(MyBase.Session, "councillor"), GED.DAL.Council.ICouncillorDAL)
            End If
            Return m_MssqlCouncillorDAL
        End Get
    End Property

    ''' <summary>
    ''' Supprime toutes les associations d'une même session
    ''' </summary>
    Private Function DeleteAll(councilId As Long, Optional keepInactive As Boolean = True) As Boolean

        Dim objCmd As SqlCommand = Nothing

        Dim blnIsLocalTransaction As Boolean = False

        ' début de transaction or vérification statut transaction
        If (MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
            ' Only the method that opened the transaction commits or rolls it back; a transaction
            ' opened by a caller is left for the caller to finish.
            blnIsLocalTransaction = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            Dim deleteQuery As String = "DELETE FROM CSP_COUNCILCOUNCILLOR WHERE CSP_COUNCILID = @CSP_COUNCILID "
            ' With keepInactive True, rows that carry an inactive date are kept and only active
            ' rows are deleted; with False, every row of the council is removed.
            If (keepInactive) Then
                deleteQuery += " AND COUNCILLOR_INACTIVEDATE is NULL "
            End If

            objCmd = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(deleteQuery, Me.DataSourceConnection)

            ' rattachement à la transaction
            MyBase.Session.BindToTransaction(objCmd)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CSP_COUNCILID", SqlDbType.BigInt, councilId)
            objCmd.ExecuteNonQuery()

            ' commit or rollback
            If (blnIsLocalTransaction) Then MyBase.Session.CommitTransaction()
            ' The only result is True, because any failure leaves through the Throw below.
            Return True

        Catch ex As Exception
            If (blnIsLocalTransaction) Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()

        End Try
    End Function

    Public Function GetAll(councilSessionId As Long) As Commun.SortableBindingList(Of GED.Council.Councillor) Implements ICouncilSession_CouncillorDAL.GetAll
        Dim objResult = New Commun.SortableBindingList(Of GED.Council.Councillor)
        Dim objReader As SqlDataReader = Nothing
        Dim objCmd As SqlCommand = Nothing
        Dim sqlSelectMaxVersion As New StringBuilder

        Try

            ' Returns both active and inactive links of the session, since no date filter is
            ' applied.
            objCmd = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(SQL_SELECT & " where CSP_COUNCILCOUNCILLOR.CSP_COUNCILID = @councilid ", Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(objCmd)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "councilid", SqlDbType.BigInt, councilSessionId)

            objReader = objCmd.ExecuteReader
            ' When no rows match, the empty list is returned rather than Nothing.
            If objReader.HasRows Then
                Do While objReader.Read
                    objResult.Add(CreateCouncilSessionFromDataReader(objReader))
                Loop
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then objCmd.Dispose()
            If Not objReader Is Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        Return objResult
    End Function



    ''' <summary>
    ''' Inserts a single link row for the given session and returns the same entity object it
    ''' received.
    ''' </summary>
    Private Function Save(entity As GED.Council.Councillor, councilSessionId As Long) As GED.Council.Councillor
        Dim objCmd As SqlCommand = Nothing

        Dim blnIsLocalTransaction As Boolean = False

        ' début de transaction or vérification statut transaction
        If (MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
            blnIsLocalTransaction = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            Dim entityToSave As GED.Council.Councillor = entity

            objCmd = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
            ' rattachement à la transaction
            MyBase.Session.BindToTransaction(objCmd)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CSP_COUNCILID", SqlDbType.BigInt, councilSessionId)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CSP_COUNCILLORID", SqlDbType.BigInt, entityToSave.Id)

            ' Both Nothing and DateTime.MinValue are stored as NULL, so such a councillor counts
            ' as active and is deleted by a later DeleteAll even when keepInactive is True.
            If entityToSave.CouncilInactiveDate Is Nothing OrElse entityToSave.CouncilInactiveDate = DateTime.MinValue Then
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "COUNCILLOR_INACTIVEDATE", SqlDbType.DateTime, DBNull.Value)
            Else
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "COUNCILLOR_INACTIVEDATE", SqlDbType.DateTime, entityToSave.CouncilInactiveDate)
            End If

            objCmd.ExecuteNonQuery()

            ' Clears only the local variable; the caller's object, returned below, is untouched.
            entityToSave = Nothing

            ' commit or rollback
            If (blnIsLocalTransaction) Then MyBase.Session.CommitTransaction()

        Catch ex As Exception
            If (blnIsLocalTransaction) Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()

        End Try

        Return entity
    End Function



    Public Sub SaveAll(entities As Commun.SortableBindingList(Of GED.Council.Councillor), councilSessionId As Long, Optional keepInactive As Boolean = True) Implements ICouncilSession_CouncillorDAL.SaveAll
        ' The delete must run before the read and the inserts. Without a caller transaction, the
        ' delete and each insert commit on their own, so a failing Save leaves the earlier steps
        ' in place.
        DeleteAll(councilSessionId, keepInactive)
        ' With keepInactive True, inactive rows survive the delete, so councillors that still
        ' have a stored row are not inserted again.
        Dim kept As Commun.SortableBindingList(Of GED.Council.Councillor) = If(keepInactive, GetAll(councilSessionId), Nothing)
        For Each entity In entities
            ' Example: entities hold ids 5 and 7 and a stored inactive row for 7 survived, so kept
            ' holds 7 and only 5 is inserted; 7 keeps its stored date. Because kept is read once
            ' before the loop, an id listed twice in entities is inserted twice.
            If kept IsNot Nothing AndAlso kept.Any(Function(k) k.Id = entity.Id) Then Continue For
            Save(entity, councilSessionId)
        Next
    End Sub

    ''' <summary>
    ''' Starts from an empty Councillor, which is returned as is when the councillor id is NULL.
    ''' Otherwise the full councillor is loaded through CouncillorDAL, and the link's inactive date,
    ''' when present, overwrites its CouncilInactiveDate.
    ''' </summary>
    Private Function CreateCouncilSessionFromDataReader(ByRef objReader As SqlDataReader) As GED.Council.Councillor
        Dim councillorSession = New GED.Council.Councillor
        With objReader

            If Not .IsDBNull(.GetOrdinal("CSP_COUNCILLORID")) Then
                councillorSession = CouncillorDAL.Get(.GetInt64(.GetOrdinal("CSP_COUNCILLORID")))
            End If
            If Not .IsDBNull(.GetOrdinal("COUNCILLOR_INACTIVEDATE")) Then
                councillorSession.CouncilInactiveDate = .GetDateTime(.GetOrdinal("COUNCILLOR_INACTIVEDATE"))
            End If
        End With
        Return councillorSession
    End Function
End Class
End Namespace
