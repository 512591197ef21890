' Stores and reads the rows of table PGDOC_USAGERFONCTIONS, one row per function held by a user,
' through the Oracle connection held by the inherited Session. The three write methods share one
' pattern. If the session has no transaction they open one, bind their command to the session, run
' it, and then either commit or roll back and wrap the failure in a DALException. A transaction
' the caller already opened is left for the caller to finish. The reading methods bind to any open
' transaction but never start one, and both fetch methods build each UsagerFonctions through
' CreateProfileFromDataReader, which depends on the fixed column order of their SELECT lists.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle
    Public Class OracleUsagerFonctionsDAL
        Inherits BaseDAL
        Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IUsagerFonctionsDAL
        ''' <summary>
        ''' Format string for the wrapped error message: {0} receives the calling method's name, and
        ''' the caller appends the inner exception's message after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "


        ''' <summary>
        ''' Id is not among the inserted columns, while the update and delete address rows by Id.
        ''' The parameters are added in the same order as these placeholders, which matters if the
        ''' command binds by position rather than by name.
        ''' </summary>
        Private Const sqlInsertFonction As String = " INSERT INTO PGDOC_USAGERFONCTIONS " &
               "(UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, " &
               "ModifieLe, ModifiePar, IdUniteAdministrative, Cd_Individu) " &
               " VALUES (:UserName, :TitreFonction, :Email, :InactiveDate, :Creele, :CreePar, " &
               ":Modifiele, :ModifiePar, :IdUniteAdministrative, :cd_individu) "

        ''' <summary>
        ''' UserName, CreeLe and CreePar are not in the SET list, so an update never changes who
        ''' owns the row or its creation stamp. The Id parameter is added last to match the WHERE
        ''' clause at the end.
        ''' </summary>
        Private Const sqlUpdateFonction As String = " UPDATE PGDOC_USAGERFONCTIONS " &
               "SET TitreFonction=:TitreFonction, Email=:Email, InactiveDate=:InactiveDate, " &
               " MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, IdUniteAdministrative=:IdUniteAdministrative, " &
               "Cd_Individu = :cd_individu " &
               " WHERE ID=:Id "

        Private Const sqlDeleteFonction As String = " DELETE PGDOC_USAGERFONCTIONS " &
          " WHERE Id = :Id "

        Private Const sqlFetchFonctions As String = " SELECT Id, UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, " &
                                                     "ModifieLe, ModifiePar, IdUniteAdministrative, Cd_Individu " &
                                                     " FROM PGDOC_USAGERFONCTIONS "
        ''' <summary>
        ''' Shared by all instances of this class, so every DAL object logs through the same logger.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' Casts whatever connection the session holds; if it is not an OracleConnection, the cast
        ''' throws InvalidCastException.
        ''' </summary>
        Private ReadOnly Property ConnexionOracle As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Same cast as ConnexionOracle; FetchUsagerFonctionsList goes through this one.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        Public Sub CreerUsagerFonctions(ByVal NewUsagerFcts As UsagerFonctions) Implements IUsagerFonctionsDAL.CreerUsagerFonctions
            ' Set only when this method opened the transaction itself, so only that case is
            ' committed or rolled back here.
            Dim blnShouldManageTransaction As Boolean
            Dim dbCommand As OracleCommand = Nothing
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                blnShouldManageTransaction = True
                Session.BeginTransaction()
            End If
            Try
                dbCommand = New OracleCommand()
                dbCommand.CommandType = CommandType.Text
                dbCommand.Connection = ConnexionOracle
                ' Enlists the command in the session's transaction, whether this method just
                ' opened it or the caller had opened it earlier.
                Session.BindToTransaction(dbCommand)

                dbCommand.CommandText = sqlInsertFonction

                With NewUsagerFcts
                    OracleCommon.AddParamToCommand(dbCommand, "UserName", OracleDbType.Varchar2, .UserName)
                    ' VB's = operator treats Nothing as equal to String.Empty, so both a null and
                    ' an empty title are stored as NULL.
                    If .TitreFonction = String.Empty Then
                        OracleCommon.AddParamToCommand(dbCommand, "TitreFonction", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "TitreFonction", OracleDbType.Varchar2, .TitreFonction)
                    End If
                    ' Because of the same Nothing-equals-empty rule, a null Email never reaches
                    ' ToLower. Non-empty addresses are stored in lower case, so "A@B" is saved as
                    ' "a@b".
                    If .Email = String.Empty Then
                        OracleCommon.AddParamToCommand(dbCommand, "Email", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "Email", OracleDbType.Varchar2, .Email.ToLower())
                    End If
                    ' Date.MinValue stands for "no inactive date" and is written as NULL.
                    ' CreateProfileFromDataReader leaves InactiveDate at its default when the
                    ' column is NULL, so the value round-trips.
                    If .InactiveDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(dbCommand, "InactiveDate", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "InactiveDate", OracleDbType.Date, .InactiveDate)
                    End If
                    ' Must run before CreerLe, CreerPar, ModifieLe and ModifiePar are read below,
                    ' so whatever it sets on the object is what gets written to the row.
                    .ModifyDateCreeUserProperties()
                    OracleCommon.AddParamToCommand(dbCommand, "Creele", OracleDbType.TimeStamp, .CreerLe)
                    OracleCommon.AddParamToCommand(dbCommand, "CreePar", OracleDbType.Varchar2, .CreerPar)
                    OracleCommon.AddParamToCommand(dbCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                    OracleCommon.AddParamToCommand(dbCommand, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                    OracleCommon.AddParamToCommand(dbCommand, "IdUniteAdministrative", OracleDbType.Int64, .IDUniteAdministrative)
                    ' Unlike the title and email checks, this uses IsNullOrEmpty explicitly; the
                    ' result is the same, since both null and "" become NULL.
                    If String.IsNullOrEmpty(.CodeIndividu) Then
                        OracleCommon.AddParamToCommand(dbCommand, "Cd_Individu", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "Cd_Individu", OracleDbType.Varchar2, .CodeIndividu)
                    End If

                End With
                ' The affected-row count is not checked.
                dbCommand.ExecuteNonQuery()

                If blnShouldManageTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' The rollback happens before logging and rethrowing. The original exception is
                ' kept as the inner exception of the DALException.
                If blnShouldManageTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'CreerUsagerFonctions'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CreerUsagerFonctions") & ex.Message, ex)
            Finally
                dbCommand?.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same transaction and NULL-mapping rules as CreerUsagerFonctions, but writes
        ''' only the modification audit fields.
        ''' </summary>
        Public Sub MettreAJourUsagerFonctions(ByVal UsagerFcts As UsagerFonctions) Implements IUsagerFonctionsDAL.MettreAJourUsagerFonctions

            Dim blnShouldManageTransaction As Boolean
            Dim dbCommand As OracleCommand = Nothing
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                blnShouldManageTransaction = True
                Session.BeginTransaction()
            End If

            Try
                dbCommand = New OracleCommand()
                dbCommand.CommandType = CommandType.Text
                dbCommand.Connection = ConnexionOracle
                Session.BindToTransaction(dbCommand)

                dbCommand.CommandText = sqlUpdateFonction

                With UsagerFcts

                    If .TitreFonction = String.Empty Then
                        OracleCommon.AddParamToCommand(dbCommand, "TitreFonction", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "TitreFonction", OracleDbType.Varchar2, .TitreFonction)
                    End If

                    If .Email = String.Empty Then
                        OracleCommon.AddParamToCommand(dbCommand, "Email", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "Email", OracleDbType.Varchar2, .Email.ToLower())
                    End If

                    If .InactiveDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(dbCommand, "InactiveDate", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "InactiveDate", OracleDbType.Date, .InactiveDate)
                    End If

                    ' Called before ModifieLe and ModifiePar are bound, so the refreshed audit
                    ' values are the ones written.
                    .ModifyDateModifUserProperties()
                    OracleCommon.AddParamToCommand(dbCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                    OracleCommon.AddParamToCommand(dbCommand, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                    OracleCommon.AddParamToCommand(dbCommand, "IdUniteAdministrative", OracleDbType.Int64, .IDUniteAdministrative)
                    If String.IsNullOrEmpty(.CodeIndividu) Then
                        OracleCommon.AddParamToCommand(dbCommand, "Cd_Individu", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(dbCommand, "Cd_Individu", OracleDbType.Varchar2, .CodeIndividu)
                    End If
                    ' If no row has this Id, ExecuteNonQuery affects zero rows and no exception is
                    ' raised.
                    OracleCommon.AddParamToCommand(dbCommand, "Id", OracleDbType.Int64, .Id)

                End With
                dbCommand.ExecuteNonQuery()
                dbCommand?.Dispose()

                If blnShouldManageTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                m_logger.Error("Impossible d'ajouter la fonction à l'usager ", ex)
                If blnShouldManageTransaction Then Session.RollbackTransaction()
                Throw New DALException("Impossible d'ajouter la fonction à l'usager ", ex)
            Finally
                dbCommand?.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' A missing Id deletes nothing and still commits without error when this method owns the
        ''' transaction.
        ''' </summary>
        Public Sub DeleteUsagerFonction(ByVal Id As Long) Implements IUsagerFonctionsDAL.DeleteUsagerFonction
            Dim blnShouldManageTransaction As Boolean
            Dim dbCommand As OracleCommand = Nothing
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                blnShouldManageTransaction = True
                Session.BeginTransaction()
            End If
            Try

                dbCommand = New OracleCommand()
                dbCommand.CommandType = CommandType.Text
                dbCommand.Connection = ConnexionOracle
                Session.BindToTransaction(dbCommand)

                dbCommand.CommandText = sqlDeleteFonction
                OracleCommon.AddParamToCommand(dbCommand, "Id", OracleDbType.Int64, Id)

                dbCommand.ExecuteNonQuery()
                dbCommand?.Dispose()

                If blnShouldManageTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                m_logger.Error("Impossible de supprimer la fonction. ", ex)
                If blnShouldManageTransaction Then Session.RollbackTransaction()
                Throw New DALException("Impossible de supprimer la fonction. ", ex)
            Finally
                dbCommand?.Dispose()
            End Try

        End Sub

        ''' <summary>
        ''' Returns its answer through the ByRef canDelete, not through a return value. canDelete is
        ''' reset to False first, so any failure leaves it False before the exception propagates.
        ''' </summary>
        Public Sub CanDeleteUsagerFonction(ByVal Id As Long, ByRef canDelete As Boolean) Implements IUsagerFonctionsDAL.CanDeleteUsagerFonction

            canDelete = False
            ' Counts all rows sharing the UserName of the row with this Id. For example, a user
            ' with two function rows gives a count of 2, so canDelete becomes True, while a user
            ' with one row gives 1 and stays False. For an unknown Id the subquery yields no
            ' UserName, the comparison matches nothing, the count is 0 and the result is False.
            Dim sqlString As String = " SELECT COUNT(*) " &
                                                     " FROM PGDOC_USAGERFONCTIONS " &
                                                     " WHERE UserName = (SELECT UserName FROM PGDOC_USAGERFONCTIONS WHERE Id = :Id) "

            Dim dbCommand As OracleCommand = Nothing
            Try
                dbCommand = New OracleCommand()
                dbCommand.Connection = ConnexionOracle
                Session.BindToTransaction(dbCommand)

                dbCommand.CommandText = sqlString
                OracleCommon.AddParamToCommand(dbCommand, "Id", OracleDbType.Int64, Id)
                dbCommand.ExecuteNonQuery()

                ' ExecuteScalar returns the COUNT as an object, and CInt converts it; the test
                ' needs strictly more than one row.
                If CInt(dbCommand.ExecuteScalar()) > 1 Then

                    canDelete = True

                End If

                dbCommand?.Dispose()

            Catch ex As Exception
                m_logger.Error("Impossible de lire la liste des fonctions de l'usager ", ex)
                Throw New DALException("Impossible de lire la liste des fonctions de l'usager", ex)
            Finally
                dbCommand?.Dispose()
            End Try

        End Sub

        ''' <summary>
        ''' Returns every function row of one user. When validInactiveDate is True, only rows with
        ''' no inactive date or one not yet reached are kept.
        ''' </summary>
        Public Function FetchUsagerFonctionsList(ByVal UserName As String, ByVal validInactiveDate As Boolean) As SortableBindingList(Of UsagerFonctions) Implements IUsagerFonctionsDAL.FetchUsagerFonctionsList

            Dim lstUsagerFcts As UsagerFonctionsList = New UsagerFonctionsList()
            Dim strSQLQuery As String = " SELECT Id, UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, " &
                                        "ModifieLe, ModifiePar, IdUniteAdministrative, Cd_Individu " &
                                        " FROM PGDOC_USAGERFONCTIONS " &
                                        " WHERE UserName = :UserName "


            Dim dbCommand As OracleCommand = Nothing
            Dim dr As OracleDataReader = Nothing
            Try
                ' The command comes from OracleCommon.CreateOracleTextCommand instead of being
                ' built inline as in the other methods.
                dbCommand = OracleCommon.CreateOracleTextCommand(strSQLQuery, DataSourceConnection)
                Session.BindToTransaction(dbCommand)

                ' The parameter is bound before the filter is appended; this still works because
                ' the appended text adds no new placeholder.
                OracleCommon.AddParamToCommand(dbCommand, "UserName", OracleDbType.Varchar2, UserName)
                If validInactiveDate Then
                    ' SYSDATE carries the time of day. An InactiveDate stored as midnight of the
                    ' current day is already below SYSDATE once the day has begun, so that row is
                    ' dropped.
                    dbCommand.CommandText = dbCommand.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"
                End If

                dr = dbCommand.ExecuteReader()

                While dr.Read()
                    Dim user As UsagerFonctions = CreateProfileFromDataReader(dr)
                    lstUsagerFcts.Add(user)
                End While

                ' The finally block still runs after this Return, closing the reader and disposing
                ' the command.
                Return lstUsagerFcts

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FetchUsagerFonctionsList'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FetchUsagerFonctionsList") & ex.Message, ex)
            Finally
                ' The reader is closed and disposed only if it was opened and is still open.
                If dr IsNot Nothing AndAlso (Not dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
                dbCommand?.Dispose()
            End Try



        End Function

        ''' <summary>
        ''' Returns one row by Id. A missing row raises RecordInexistantException; any other failure
        ''' raises DALException.
        ''' </summary>
        Public Function FetchUsagerFonction(ByVal Id As Long) As UsagerFonctions Implements IUsagerFonctionsDAL.FetchUsagerFonction
            Dim uFcts As UsagerFonctions = Nothing
            ' The command is built and bound outside the Try, so an exception here propagates
            ' unwrapped, and no finally disposes the command.
            Dim dbCommand As OracleCommand = New OracleCommand()
            Dim dr As OracleDataReader = Nothing
            dbCommand.CommandType = CommandType.Text
            dbCommand.Connection = ConnexionOracle
            Session.BindToTransaction(dbCommand)

            dbCommand.CommandText = " SELECT Id, UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, " &
                                                    "ModifieLe, ModifiePar, IdUniteAdministrative, Cd_Individu " &
                                                    " FROM PGDOC_USAGERFONCTIONS " &
                                                    " WHERE Id = :Id "

            OracleCommon.AddParamToCommand(dbCommand, "Id", OracleDbType.Int64, Id)
            Try
                ' SingleRow lets the provider fetch just the first row.
                dr = dbCommand.ExecuteReader(CommandBehavior.SingleRow)

                If dr.Read() Then
                    uFcts = CreateProfileFromDataReader(dr)
                Else

                    ' Thrown inside the Try but caught by the more specific handler below, so it
                    ' is not logged or wrapped.
                    Throw New RecordInexistantException("Aucun enregistrement ne correspond à la fonction Usager ID #" & Id.ToString())
                End If


            Catch ex As RecordInexistantException

                ' Rethrown as is, so callers can tell a missing record apart from a database
                ' failure.
                Throw
            Catch ex As Exception
                m_logger.Error("Impossible de lire la liste la fonction de l'usager ", ex)
                Throw New DALException("Impossible de lire la fonction de l'usager", ex)
            Finally
                If dr IsNot Nothing AndAlso (Not dr.IsClosed) Then
                    dr.Close()
                    dr.Dispose()
                End If
                dbCommand?.Dispose()
            End Try
            ' Reached only when a row was read, so uFcts is never Nothing here.
            Return uFcts

        End Function

        ''' <summary>
        ''' Ordinals 0 to 10 match the column order of the SELECT lists in both fetch methods;
        ''' reordering those columns would misassign fields.
        ''' </summary>
        Private Function CreateProfileFromDataReader(ByRef objReader As OracleDataReader) As UsagerFonctions

            Dim uFct As New UsagerFonctions
            With objReader

                ' Id is read without a NULL check, so a NULL Id would make GetInt64 throw.
                uFct.Id = .GetInt64(0)

                ' Each nullable column is read only when not NULL, so a NULL leaves the property
                ' at its default. Text values pass through EncodeString before assignment.
                If Not .IsDBNull(1) Then uFct.UserName = EncodeString(.GetString(1))
                If Not .IsDBNull(2) Then uFct.TitreFonction = EncodeString(.GetString(2))

                If Not .IsDBNull(3) Then uFct.Email = EncodeString(.GetString(3))
                If Not .IsDBNull(4) Then uFct.InactiveDate = .GetDateTime(4)

                If Not .IsDBNull(5) Then uFct.CreerLe = .GetDateTime(5)
                If Not .IsDBNull(6) Then uFct.CreerPar = EncodeString(.GetString(6))
                If Not .IsDBNull(7) Then uFct.ModifieLe = .GetDateTime(7)
                If Not .IsDBNull(8) Then uFct.ModifiePar = EncodeString(.GetString(8))

                ' Read as Int64 to match the Int64 parameter used when writing
                ' IdUniteAdministrative.
                If Not .IsDBNull(9) Then uFct.IDUniteAdministrative = .GetInt64(9)

                If Not .IsDBNull(10) Then uFct.CodeIndividu = EncodeString(.GetString(10))

            End With
            Return uFct
        End Function

    End Class

End Namespace
