' Reads and writes key phrase rows in the Oracle table CSP_KEYPHRASE. Records can be fetched by
' id, listed for a convention, or listed for a convention and a type; Save inserts or updates them
' and Delete removes them. Each command runs on the shared Session connection and is bound to its
' transaction. Delete and Save begin and commit their own transaction only when the session has
' none open; otherwise they join the caller's. Read rows become entities through one mapping
' helper, and failures are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports System.Text


Namespace Council

    ''' <summary>
    ''' Builds on BaseDAL for the Session, CreateOracleTextCommand and AddParamToCommand, and
    ''' satisfies the council key phrase DAL interface with Oracle named binds (":name").
    ''' </summary>
    Public Class OracleCouncilSessionKeyPhraseDAL
        Inherits BaseDAL
        Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL

#Region "Constants"

        ''' <summary>
        ''' Placeholder {0} receives the method name, and callers append the original exception
        ''' message after the formatted text.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        Private Const SQL_DELETE As String = "DELETE FROM CSP_KEYPHRASE" + _
                                            " WHERE Id = :Id"

        ''' <summary>
        ''' Anonymous PL/SQL block: the RETURNING clause writes the id of the new row into the
        ''' output bind :Id, which Save reads back after ExecuteNonQuery.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE " + _
                                                "   IDRETURN NUMBER(16); " + _
                                                "BEGIN " + _
                                                 "    INSERT INTO CSP_KEYPHRASE" + _
                                                 " (IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE, TITLE, TEXTPHRASE)" + _
                                                " VALUES" + _
                                                " (:idconvention, :creele, :creepar, :modifiele, :modifiepar, :type, :title, :textphrase) " + _
                                                "     returning id into :Id; " + _
                                                "END;"
        ''' <summary>
        ''' CREELE and CREEPAR are not in the SET list, so an update keeps the original creation
        ''' stamp.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_KEYPHRASE" + _
                                          " SET" + _
                                          " IDCONVENTION = :idconvention," + _
                                          " MODIFIELE = :modifiele," + _
                                          " MODIFIEPAR = :modifiepar," + _
                                          " TYPE = :type," + _
                                          " TITLE = :title," + _
                                          " TEXTPHRASE = :textphrase" + _
                                          " WHERE" + _
                                                " Id = :id "


        ''' <summary>
        ''' Has no WHERE clause; each reader appends its own filter, and the selected column names
        ''' are the ones the mapping helper looks up by name.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, " + _
                                             "TYPE, TITLE, TEXTPHRASE" + _
                                           " FROM CSP_KEYPHRASE"

#End Region

#Region "Fields"

        ''' <summary>
        ''' Shared by all instances of this class.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Properties"

        ''' <summary>
        ''' CType throws InvalidCastException if the session holds a connection that is not an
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
        ''' Returns True once the statement runs, even when no row had that id, since the affected
        ''' row count is not checked. Any failure surfaces as DALException, never as False.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.Delete
            Dim transactionIsForced As Boolean
            Dim oCmd As OracleCommand = Nothing
            ' Only a transaction opened here is committed or rolled back here; a transaction the
            ' caller already opened is left for the caller to finish.
            If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                transactionIsForced = True
                Session.BeginTransaction()
            End If

            Try
                oCmd = CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)

                ' Binding must follow command creation and precede execution so the delete runs
                ' inside the session's current transaction.
                Session.BindToTransaction(oCmd)

                AddParamToCommand(oCmd, "Id", OracleDbType.Int64, id)

                oCmd.ExecuteNonQuery()

                If transactionIsForced Then
                    Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                ' Rolling back only when forced avoids ending a caller-owned transaction from
                ' inside this method.
                If transactionIsForced Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)

                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Returns the mapped row, or throws RecordInexistantException when no row has that id; the
        ''' initial New instance is only returned if mapping replaced it.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As CouncilSession_KeyPhrase Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.Get
            Dim KeyPhrase As New CouncilSession_KeyPhrase
            Dim strSQL As String = SQL_SELECT & " WHERE Id = :id"
            Dim oResult As OracleDataReader = Nothing
            Dim oCmd As OracleCommand = Nothing

            Try
                oCmd = CreateOracleTextCommand(strSQL, DataSourceConnection)
                Session.BindToTransaction(oCmd)
                AddParamToCommand(oCmd, "id", OracleDbType.Int64, id)
                oResult = oCmd.ExecuteReader()
                If oResult.Read() Then
                    KeyPhrase = CreateCouncilSessionKeyPhraseFromDataReader(oResult)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to KeyPhrase ID #" & id)
                End If
            Catch ex As RecordInexistantException
                ' Rethrown unchanged and unlogged so callers can tell a missing record from a data
                ' source failure.
                Throw
            Catch ex As DALException
                ' An exception that is already a DALException is logged but not wrapped a second
                ' time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The command is disposed before the reader is closed; the reader is closed only
                ' if it was opened and is still open.
                If oCmd IsNot Nothing Then oCmd.Dispose()
                If oResult IsNot Nothing AndAlso Not oResult.IsClosed Then oResult.Close()

            End Try

            Return KeyPhrase

        End Function

        ''' <summary>
        ''' loadAllChild is ignored; this gives the same result as the single-argument Get.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_KeyPhrase Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.Get
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Delegates to the three-argument GetAll with no search values, so only idConvention
        ''' filters the rows.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_KeyPhrase) Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' loadAllChild is ignored.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_KeyPhrase) Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' The search values and loadAllChild passed here are not forwarded; Nothing is sent for
        ''' both search values instead.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_KeyPhrase) Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' typeSearch and textSearch do not affect the query; the only filter is the convention id.
        ''' Rows come back in whatever order the database returns them.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_KeyPhrase) Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.GetAll
            Dim oColObjects As New SortableBindingList(Of CouncilSession_KeyPhrase)
            Dim oResult As OracleDataReader = Nothing
            Dim oCmd As OracleCommand = Nothing
            Dim Where As New StringBuilder

            Try
                oCmd = CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(oCmd)
                Where.Append(" where CSP_KEYPHRASE.idconvention = :idconvention ")
                AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, idConvention)

                ' Always true here because the clause was appended just above.
                If Where.Length > 0 Then
                    oCmd.CommandText &= Where.ToString()
                End If

                oResult = oCmd.ExecuteReader()
                ' With no matching rows the empty list is returned rather than Nothing.
                If oResult.HasRows Then
                    While oResult.Read()
                        oColObjects.Add(CreateCouncilSessionKeyPhraseFromDataReader(oResult))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                If oResult IsNot Nothing AndAlso Not oResult.IsClosed Then oResult.Close()
            End Try
            Return oColObjects
        End Function

        Public Function GetByType(ByVal type As KeyPhraseTypeEnum, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_KeyPhrase) Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.GetByType
            Dim oColObjects As New SortableBindingList(Of CouncilSession_KeyPhrase)
            Dim oResult As OracleDataReader = Nothing
            Dim oCmd As OracleCommand = Nothing
            Dim Where As New StringBuilder

            Try
                oCmd = CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(oCmd)
                ' Rows of type 0 are always included alongside the requested type; for example,
                ' type = 2 returns rows whose TYPE is 0 or 2.
                Where.Append(" where CSP_KEYPHRASE.idconvention = :idconvention and type in(0, :type)")
                AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, idConvention)
                ' The enum is bound as its underlying Int32 value.
                AddParamToCommand(oCmd, "type", OracleDbType.Int32, type)

                If Where.Length > 0 Then
                    oCmd.CommandText &= Where.ToString()
                End If

                oResult = oCmd.ExecuteReader()
                If oResult.HasRows Then
                    While oResult.Read()
                        oColObjects.Add(CreateCouncilSessionKeyPhraseFromDataReader(oResult))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                If oResult IsNot Nothing AndAlso Not oResult.IsClosed Then oResult.Close()
            End Try
            Return oColObjects
        End Function

        ''' <summary>
        ''' An Id of 0 selects INSERT and any other Id selects UPDATE. The same entity instance is
        ''' returned, with its audit stamps refreshed and, after an insert, its new Id.
        ''' </summary>
        Public Function Save(ByVal entity As CouncilSession_KeyPhrase) As CouncilSession_KeyPhrase Implements GED.DAL.Council.ICouncilSessionKeyPhraseDAL.Save
            Dim transactionIsForced As Boolean
            Dim oCmd As OracleCommand = Nothing
            If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                transactionIsForced = True
                Session.BeginTransaction()
            End If

            Try
                Dim objKeyPhrase As CouncilSession_KeyPhrase = entity
                If objKeyPhrase.Id = 0 Then
                    oCmd = CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)

                    Session.BindToTransaction(oCmd)

                    AddParamToCommand(oCmd, "title", OracleDbType.Varchar2, objKeyPhrase.Title)

                    ' A ConventionId of 0 is stored as NULL; when the mapping helper reads a NULL
                    ' back, it leaves ConventionId unassigned.
                    If (objKeyPhrase.ConventionId = 0) Then
                        AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, DBNull.Value)
                    Else
                        AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, objKeyPhrase.ConventionId)
                    End If
                    AddParamToCommand(oCmd, "type", OracleDbType.Int32, objKeyPhrase.Type)
                    AddParamToCommand(oCmd, "textphrase", OracleDbType.Varchar2, objKeyPhrase.TextPhrase)

                    ' Called before the date and user parameters are bound, so those parameters
                    ' carry the values this call sets on the entity.
                    objKeyPhrase.ModifyDateCreeUserProperties()

                    AddParamToCommand(oCmd, "Creele", OracleDbType.Date, objKeyPhrase.CreerLe)
                    AddParamToCommand(oCmd, "CreePar", OracleDbType.Varchar2, objKeyPhrase.CreerPar)

                    AddParamToCommand(oCmd, "Modifiele", OracleDbType.Date, objKeyPhrase.ModifieLe)
                    AddParamToCommand(oCmd, "ModifiePar", OracleDbType.Varchar2, objKeyPhrase.ModifiePar)

                    ' Output parameter filled by the RETURNING ... INTO :Id clause of the PL/SQL
                    ' block.
                    Dim resultOut As New OracleParameter(":Id", OracleDbType.Int64)
                    resultOut.Direction = ParameterDirection.Output
                    oCmd.Parameters.Add(resultOut)

                    oCmd.ExecuteNonQuery()

                    ' The provider value is converted through its string form; Long.Parse throws
                    ' if that string is not an integer, and the catch below then rolls back a
                    ' forced transaction.
                    objKeyPhrase.Id = Long.Parse(resultOut.Value.ToString())
                Else
                    oCmd = CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(oCmd)
                    AddParamToCommand(oCmd, "title", OracleDbType.Varchar2, objKeyPhrase.Title)

                    If (objKeyPhrase.ConventionId = 0) Then
                        AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, DBNull.Value)
                    Else
                        AddParamToCommand(oCmd, "idconvention", OracleDbType.Int64, objKeyPhrase.ConventionId)
                    End If
                    AddParamToCommand(oCmd, "type", OracleDbType.Int32, objKeyPhrase.Type)
                    AddParamToCommand(oCmd, "textphrase", OracleDbType.Varchar2, objKeyPhrase.TextPhrase)

                    AddParamToCommand(oCmd, "id", OracleDbType.Int64, objKeyPhrase.Id)

                    ' Refreshes only the modification stamp, matching the UPDATE statement, which
                    ' leaves the creation columns untouched.
                    objKeyPhrase.ModifyDateModifUserProperties()
                    AddParamToCommand(oCmd, "Modifiele", OracleDbType.Date, objKeyPhrase.ModifieLe)
                    AddParamToCommand(oCmd, "ModifiePar", OracleDbType.Varchar2, objKeyPhrase.ModifiePar)

                    oCmd.ExecuteNonQuery()

                End If

                ' Clears only the local reference; entity still points to the same object and is
                ' returned below.
                objKeyPhrase = Nothing

                If transactionIsForced Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                If transactionIsForced Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)

                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
            End Try

            ' Not reached when an exception is thrown, because the catch always rethrows.
            Return entity
        End Function

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Looks up every column by name, so column order in SQL_SELECT does not matter. A NULL
        ''' column leaves the matching property at whatever value a new instance holds. ID is read
        ''' without a NULL check, and GetInt64 throws if it is NULL.
        ''' </summary>
        Private Function CreateCouncilSessionKeyPhraseFromDataReader(ByRef objReader As OracleDataReader) As CouncilSession_KeyPhrase
            Dim KeyPhrase As New CouncilSession_KeyPhrase

            With objReader
                KeyPhrase.Id = .GetInt64(.GetOrdinal("Id"))
                If Not .IsDBNull(.GetOrdinal("IdConvention")) Then KeyPhrase.ConventionId = .GetInt64(.GetOrdinal("IdConvention"))
                If Not .IsDBNull(.GetOrdinal("Creele")) Then KeyPhrase.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then KeyPhrase.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then KeyPhrase.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then KeyPhrase.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                ' The stored integer is cast to KeyPhraseTypeEnum without a range check, so an
                ' unknown number becomes an enum value with no named member.
                If Not .IsDBNull(.GetOrdinal("Type")) Then KeyPhrase.Type = CType(.GetInt32(.GetOrdinal("Type")), KeyPhraseTypeEnum)
                ' Title and TextPhrase pass through BaseDAL.EncodeString before they reach the
                ' entity, as do the two user columns above.
                If Not .IsDBNull(.GetOrdinal("Title")) Then KeyPhrase.Title = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title")))
                If Not .IsDBNull(.GetOrdinal("TextPhrase")) Then KeyPhrase.TextPhrase = BaseDAL.EncodeString(.GetString(.GetOrdinal("TextPhrase")))
            End With

            Return KeyPhrase
        End Function

#End Region

    End Class
End Namespace
