' Stores and reads the links between a council session and its councillors in the Oracle table
' CSP_COUNCILCOUNCILLOR. SaveAll replaces a session's links by calling DeleteAll, then GetAll when
' inactive rows are kept, then Save once per councillor to insert. GetAll turns each row into a
' full Councillor by loading it through a councillor DAL obtained lazily from the factory, then
' sets its inactive date from the row. Every command runs on the shared Session connection and is
' bound to its transaction; DeleteAll and Save begin and commit their own transaction only when
' the session has none open.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Council


Namespace Council
    Public Class OracleCouncilSession_CouncillorDAL
        Inherits BaseDAL
        Implements ICouncilSession_CouncillorDAL

#Region "Members"
        ''' <summary>
        ''' Composite format string: {0} receives the failing method name, and the caught
        ''' exception's message is appended after it.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        Private Const SQL_DELETE = "DELETE FROM CSP_COUNCILCOUNCILLOR"
        Private Const SQL_INSERT = "   INSERT INTO CSP_COUNCILCOUNCILLOR " & _
                                   "   (CSP_COUNCILID, CSP_COUNCILLORID , COUNCILLOR_INACTIVEDATE)  " & _
                                   "  VALUES (:csp_councilid, :csp_councillorid , :councillor_inactivedate) "
        Private Const SQL_SELECT = "select CSP_COUNCILCOUNCILLOR.CSP_COUNCILID," & _
                   " CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID," & _
                   " COUNCILLOR_INACTIVEDATE" & _
                   " FROM CSP_COUNCILCOUNCILLOR "

        ''' <summary>
        ''' Cached councillor DAL; it stays Nothing until the CouncillorDAL property first creates
        ''' it.
        ''' </summary>
        Private m_OracleCouncillorDAL As ICouncillorDAL
#End Region
#Region "Properties"
        ' Store a copy of the logger for use within the class
        Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                ' The cast throws if the session's connection is not an OracleConnection.
                Return CType(Me.Session.Connection, OracleConnection)
            End Get
        End Property

        Private ReadOnly Property CouncillorDAL() As ICouncillorDAL
            Get
                If Me.m_OracleCouncillorDAL Is Nothing Then
                    ' Created once per instance through the factory under the key "councillor", so
                    ' every row read reuses the same DAL.
                    Me.m_OracleCouncillorDAL = CType(Me.Factory.GetDAL(Me.Session, "councillor"), ICouncillorDAL)
                End If
                Return Me.m_OracleCouncillorDAL
            End Get
        End Property

#End Region


        Private Function DeleteAll(ByVal councilId As Int64, Optional ByVal keepInactive As Boolean = True) As Boolean
            Dim strSQL As String
            Dim objCommand As OracleCommand = Nothing
            Dim mustCommitChange As Boolean
            ' The method owns the transaction only if none was open. It then commits or rolls back
            ' itself; otherwise the caller's transaction decides the outcome.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                mustCommitChange = True
                Me.Session.BeginTransaction()
            End If

            Try

                strSQL = "DELETE FROM CSP_COUNCILCOUNCILLOR WHERE CSP_COUNCILID = :CSP_COUNCILID "
                ' With keepInactive True, the final SQL only removes rows whose
                ' COUNCILLOR_INACTIVEDATE is NULL, so rows carrying an inactive date remain.
                If keepInactive Then
                    strSQL += " AND COUNCILLOR_INACTIVEDATE is NULL "
                End If

                objCommand = OracleCommon.CreateOracleTextCommand(strSQL, Me.DataSourceConnection)
                ' Attaches the command to the session's current transaction, so the delete commits
                ' or rolls back with it.
                Me.Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "CSP_COUNCILID", OracleDbType.Int64, councilId)
                objCommand.ExecuteNonQuery()
                If mustCommitChange Then
                    Me.Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                If mustCommitChange Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                ' The original exception is logged, then rethrown as a DALException that keeps it
                ' as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") + ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then objCommand.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty list, never Nothing, when the session has no rows.
        ''' </summary>
        Public Function GetAll(councilSessionId As Int64) As Commun.SortableBindingList(Of GED.Council.Councillor) Implements ICouncilSession_CouncillorDAL.GetAll
            Dim objUserCollect As New Commun.SortableBindingList(Of GED.Council.Councillor)
            Dim objReader As OracleDataReader = Nothing
            Dim strSQL As New System.Text.StringBuilder
            Dim objCommand As OracleCommand = Nothing

            Try
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT &
             " where CSP_COUNCILCOUNCILLOR.CSP_COUNCILID = :councilid ", Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "councilid", OracleDbType.Int64, councilSessionId)

                ' The reader stays open while CreateCouncilSessionFromDataReader runs a further
                ' lookup per row through the councillor DAL on the same session.
                objReader = objCommand.ExecuteReader
                If objReader.HasRows() Then
                    While objReader.Read
                        objUserCollect.Add(CreateCouncilSessionFromDataReader(objReader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
            Finally
                ' The reader is closed only if still open, and always before the command that
                ' produced it is disposed.
                If (Not objReader Is Nothing) AndAlso (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If

            End Try
            Return objUserCollect
        End Function

        ''' <summary>
        ''' Inserts one link row. With no open transaction, each call commits on its own, so a
        ''' caller needing all-or-nothing must begin a transaction first.
        ''' </summary>
        Private Function Save(entity As GED.Council.Councillor, councilSessionId As Long) As GED.Council.Councillor
            Dim objCommand As OracleCommand = Nothing
            Dim mustCommitChange As Boolean

            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                mustCommitChange = True
                Me.Session.BeginTransaction()
            End If


            Try
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "CSP_COUNCILID", OracleDbType.Int64, councilSessionId)
                OracleCommon.AddParamToCommand(objCommand, "CSP_COUNCILLORID", OracleDbType.Int64, entity.Id)
                ' A missing date and DateTime.MinValue are both stored as NULL, which marks the
                ' councillor as active for DeleteAll's filter.
                If entity.CouncilInactiveDate Is Nothing OrElse entity.CouncilInactiveDate = DateTime.MinValue Then
                    OracleCommon.AddParamToCommand(objCommand, "councillor_inactivedate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councillor_inactivedate", OracleDbType.TimeStamp, entity.CouncilInactiveDate)
                End If
                objCommand.ExecuteNonQuery()
                If mustCommitChange Then
                    Me.Session.CommitTransaction()
                End If

            Catch ex As Exception
                If mustCommitChange Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then objCommand.Dispose()
            End Try

            Return entity
        End Function

        Public Sub SaveAll(ByVal entities As Commun.SortableBindingList(Of GED.Council.Councillor), ByVal councilSessionId As Long, Optional ByVal keepInactive As Boolean = True) Implements ICouncilSession_CouncillorDAL.SaveAll
            ' With keepInactive True, inactive rows survive this delete, so councillors that
            ' still have a stored row are not inserted again.
            DeleteAll(councilSessionId, keepInactive)
            ' After the delete, GetAll with keepInactive True returns only the surviving inactive
            ' rows. With keepInactive False, kept is Nothing and every entity is inserted.
            Dim kept As Commun.SortableBindingList(Of GED.Council.Councillor) = If(keepInactive, GetAll(councilSessionId), Nothing)
            For Each entity In entities
                ' Example: a stored inactive row for councillor 7, with entities 7 and 9 passed
                ' in, inserts only 9. The inactive date held on entity 7 is not written.
                If kept IsNot Nothing AndAlso kept.Any(Function(k) k.Id = entity.Id) Then Continue For
                Me.Save(entity, councilSessionId)
            Next
        End Sub
        ''' <summary>
        ''' Reads only the reader's current row. It does not advance the reader.
        ''' </summary>
        Private Function CreateCouncilSessionFromDataReader(ByRef objReader As OracleDataReader) As GED.Council.Councillor
            Dim objCouncilSession As New GED.Council.Councillor()
            With objReader
                ' A NULL councillor id leaves a new, empty Councillor. Otherwise the object comes
                ' from CouncillorDAL.Get, replacing the one created above.
                If Not .IsDBNull(.GetOrdinal("CSP_COUNCILLORID")) Then
                    objCouncilSession = CouncillorDAL.Get(.GetInt64(.GetOrdinal("CSP_COUNCILLORID")))
                End If
                If Not .IsDBNull(.GetOrdinal("COUNCILLOR_INACTIVEDATE")) Then
                    ' The link row's inactive date overrides whatever the loaded councillor
                    ' carried.
                    objCouncilSession.CouncilInactiveDate = .GetDateTime(.GetOrdinal("COUNCILLOR_INACTIVEDATE"))
                End If

            End With

            Return objCouncilSession
        End Function

    End Class

End Namespace
