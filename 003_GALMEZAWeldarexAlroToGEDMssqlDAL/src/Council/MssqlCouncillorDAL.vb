' Reads and writes councillor rows in the SQL Server table CSP_COUNCILLOR through the session's
' connection, implementing the ICouncillorDAL contract. Each command is created on
' DataSourceConnection and bound to the session's current transaction. Delete and Save open and
' finish their own transaction only when none is active; the reads never start one. Every read
' path turns rows into Councillor objects through CreateCouncillorFromDataReader, so the SELECT
' column lists and the column names that method looks up must stay in step. The shorter Get and
' GetAll overloads all forward to the single-id Get or to the six-argument GetAll.
Imports System
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports System.Text
Namespace Council

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Classe d'accès aux données pour Mssql. 
    ''' L'objet MssqlCouncillorDAL dérive de la classe de base BaseDAL qui contient
    ''' l'ensemble des informations communes aux objets d'accès aux données.
    ''' L'objet MssqlCouncillorDAL doit implémenter pour Mssql toutes les fonctionnalités
    ''' elémentaires définies par l'interface ICouncillorDAL. Ces fonctionnalités correspondent
    ''' aux opérations de base suivantes : 
    ''' 1) Sauvegarder un Councillor 
    ''' 2) Lire un Councillor à partir de son ID 
    ''' 3) Lire tous les Councillors 4) Effacer un Councillor 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class MssqlCouncillorDAL
        Inherits BaseDAL
        Implements ICouncillorDAL

        ''' <summary>
        ''' Format string for wrapped errors. {0} receives the command name and the inner exception
        ''' message is appended after the colon, giving for example "...execute the 'Delete' command
        ''' on the Mssql data source: " followed by the SQL error text.
        ''' </summary>
        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}'" & " command on the Mssql data source: "
        Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILLOR WHERE Id = @Id"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILLOR" & " (COUNCILLOR_NUMBER, COUNCILLOR_NAME, COUNCILLOR_EMAIL," & " CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION," & " COUNCILLOR_DENOMINATION, COUNCILLOR_FUNCTIONTITLE," & " INACTIVEDATE, PRESIDENT, NUMBEROFVOTES," & " COUNCILLOR_DENOMINATION_2, COUNCILLOR_FUNCTIONTITLE_2" & ")" _
            + " VALUES" & " (@councillorNumber," & " @councillorName," & " @councillorEMail," & " @creele," & " @creepar," & " @modifiele," & " @modifiepar," _
            + " @idconvention, @councillorDenomination, @councillorFunctionTitle," & " @inactiveDate, @president, @numberofvotes," & " @councillorDenomination_2, @councillorFunctionTitle_2" _
            + ") SET  @Id = SCOPE_IDENTITY()"

        ''' <summary>
        ''' CREELE and CREEPAR are deliberately absent, so an update leaves the original creation
        ''' date and creator in place and only the MODIFIE* audit columns change.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILLOR SET " &
                            "COUNCILLOR_NUMBER = @councillorNumber, " &
                            "COUNCILLOR_NAME=@councillorName, " &
                            "COUNCILLOR_EMAIL=@councillorEMail, " &
                            "MODIFIELE=@modifiele, " &
                            "MODIFIEPAR=@modifiepar, " &
                            "IDCONVENTION=@idconvention, " &
                            "COUNCILLOR_DENOMINATION=@councillorDenomination, " &
                            "COUNCILLOR_FUNCTIONTITLE=@councillorFunctionTitle, " &
                            "INACTIVEDATE=@inactiveDate, " &
                            "PRESIDENT=@president, " &
                            "NUMBEROFVOTES=@numberofvotes, " &
                            "COUNCILLOR_DENOMINATION_2=@councillorDenomination_2, " &
                            "COUNCILLOR_FUNCTIONTITLE_2=@councillorFunctionTitle_2 " &
                        "WHERE Id=@id "

        ''' <summary>
        ''' Has no WHERE clause. GetAll appends its filters to this text at run time, so the text
        ''' must keep ending with the FROM clause.
        ''' </summary>
        Private Const SQL_SELECT As String = "select " +
                                "CSP_COUNCILLOR.ID, " &
                                "CSP_COUNCILLOR.COUNCILLOR_NUMBER, " &
                                "CSP_COUNCILLOR.COUNCILLOR_NAME, " &
                                "CSP_COUNCILLOR.COUNCILLOR_EMAIL,  " &
                                "CSP_COUNCILLOR.CREELE, " &
                                "CSP_COUNCILLOR.CREEPAR, " &
                                "CSP_COUNCILLOR.MODIFIELE, " &
                                "CSP_COUNCILLOR.MODIFIEPAR, " &
                                "CSP_COUNCILLOR.IDCONVENTION, " &
                                "CSP_COUNCILLOR.COUNCILLOR_DENOMINATION, " &
                                "CSP_COUNCILLOR.COUNCILLOR_FUNCTIONTITLE,  " &
                                "CSP_COUNCILLOR.INACTIVEDATE, " &
                                "CSP_COUNCILLOR.PRESIDENT, " &
                                "CSP_COUNCILLOR.NUMBEROFVOTES, " &
                                "COUNCILLOR_DENOMINATION_2, " &
                                "COUNCILLOR_FUNCTIONTITLE_2  " &
                                "FROM CSP_COUNCILLOR"

        ''' <summary>
        ''' Shared by every instance of this class. Each failure path logs here before it rethrows.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Casts the session's connection to SqlConnection. If the session holds a connection from
        ''' another provider, the cast throws and that exception surfaces in the calling method's
        ''' Catch block.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                Return CType(Session.Connection, SqlConnection)
            End Get
        End Property

        ''' <summary>
        ''' Returns True whenever the statement runs without error. The affected-row count is not
        ''' checked, so an id with no matching row still yields True.
        ''' </summary>
        Function Delete(ByVal id As Long) As Boolean Implements ICouncillorDAL.Delete
            Dim objCmd As SqlCommand = Nothing
            ' True only when this call opened the transaction. In that case this method owns the
            ' commit or rollback; otherwise the caller's transaction decides the outcome.
            Dim commitInProgress As Boolean
            ' #### Begin a transaction, if necessary 
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitInProgress = True
                Session.BeginTransaction()
            End If
            ' Binding the command to the session's transaction is needed before execution, because
            ' SqlClient rejects a command on a connection that has a pending transaction unless
            ' the command is enlisted in it.
            Try
                objCmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                Session.BindToTransaction(objCmd)
                MssqlCommun.AddParamToCommand(objCmd, "Id", SqlDbType.BigInt, id)
                objCmd.ExecuteNonQuery()
                If commitInProgress Then
                    Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                ' Rolls back only a transaction this call started. A caller's transaction is left
                ' open so the caller can roll back its wider unit of work after catching the
                ' DALException.
                If commitInProgress Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                ' The original exception is kept as the inner exception, and its message is also
                ' folded into the new message.
                Throw (New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex))
            Finally
                If objCmd IsNot Nothing Then objCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Builds its own copy of the SELECT with a WHERE on Id instead of reusing SQL_SELECT. Any
        ''' column added to SQL_SELECT must also be added here, or CreateCouncillorFromDataReader
        ''' will fail on this path.
        ''' </summary>
        Function [Get](ByVal id As Long) As Councillor Implements ICouncillorDAL.Get
            Dim objCouncil As Councillor = New Councillor()
            ' The column list is identical to SQL_SELECT. Only the trailing WHERE
            ' CSP_COUNCILLOR.Id = @id differs.
            Dim CouncilQuery As String = "select " +
                                "CSP_COUNCILLOR.ID, " &
                                "CSP_COUNCILLOR.COUNCILLOR_NUMBER, " &
                                "CSP_COUNCILLOR.COUNCILLOR_NAME, " &
                                "CSP_COUNCILLOR.COUNCILLOR_EMAIL,  " &
                                "CSP_COUNCILLOR.CREELE, " &
                                "CSP_COUNCILLOR.CREEPAR, " &
                                "CSP_COUNCILLOR.MODIFIELE, " &
                                "CSP_COUNCILLOR.MODIFIEPAR, " &
                                "CSP_COUNCILLOR.IDCONVENTION, " &
                                "CSP_COUNCILLOR.COUNCILLOR_DENOMINATION, " &
                                "CSP_COUNCILLOR.COUNCILLOR_FUNCTIONTITLE,  " &
                                "CSP_COUNCILLOR.INACTIVEDATE, " &
                                "CSP_COUNCILLOR.PRESIDENT, " &
                                "CSP_COUNCILLOR.NUMBEROFVOTES, " &
                                "COUNCILLOR_DENOMINATION_2, " &
                                "COUNCILLOR_FUNCTIONTITLE_2  " &
                                "FROM CSP_COUNCILLOR" &
                                " WHERE CSP_COUNCILLOR.Id = @id"
            Dim objReader As SqlDataReader = Nothing
            Dim objCmd As SqlCommand = Nothing
            Try
                ' Create a Mssql command using the 'Get' SQL query.
                objCmd = MssqlCommun.CreateMssqlTextCommand(CouncilQuery, DataSourceConnection)
                Session.BindToTransaction(objCmd)
                MssqlCommun.AddParamToCommand(objCmd, "id", SqlDbType.BigInt, id)
                objReader = objCmd.ExecuteReader()
                ' Only the first row is read. Because Id is the filter, at most one row is
                ' expected.
                If objReader.Read Then
                    objCouncil = CreateCouncillorFromDataReader(objReader)
                Else
                    ' An unknown id is reported by exception rather than by returning Nothing or
                    ' the empty Councillor created above, so callers must catch
                    ' RecordInexistantException to handle the absence.
                    Throw (New RecordInexistantException("There is no record in the data source that corresponds to councillor ID #" & id))
                End If
            Catch ie As RecordInexistantException
                ' The not-found exception is passed through unchanged and unlogged, so callers can
                ' tell a missing record apart from a data-source failure.
                Throw
            Catch ex As DALException
                ' A DALException raised lower down is logged but not wrapped again, which avoids
                ' nesting DAL messages inside each other.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' Any other failure, such as a connection or SQL error, is logged and wrapped with
                ' the "[Get]" command name.
                Throw (New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex))
            Finally
                ' Closing the reader is required before any other command runs on the same
                ' connection, because SqlClient allows only one open reader per connection unless
                ' multiple active result sets are enabled.
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objCmd Is Nothing Then
                    objCmd.Dispose()
                End If
            End Try
            Return objCouncil
        End Function

        ''' <summary>
        ''' loadAllChild has no effect in this implementation. The call always forwards to the
        ''' single-argument Get.
        ''' </summary>
        Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As Councillor Implements ICouncillorDAL.Get
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Equivalent to the six-argument GetAll with no text search, manageInactiveDate True and
        ''' no reference date. It therefore returns the councillors of the convention who are active
        ''' as of the server's current date.
        ''' </summary>
        Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of Councillor) Implements ICouncillorDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Ignores loadAllChild and behaves exactly like GetAll(idConvention).
        ''' </summary>
        Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of Councillor) Implements ICouncillorDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Always applies the inactive-date filter using the server's current date, and passes no
        ''' council session.
        ''' </summary>
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of Councillor) Implements ICouncillorDAL.GetAll
            Return GetAll(typeSearch, textSearch, idConvention, True, Nothing)
        End Function

        ''' <summary>
        ''' Builds the WHERE clause in strBuilder, and reuses that same text for the optional second
        ''' query so both result sets use identical filters. With councilSessionID above zero, each
        ''' returned councillor also gets its CouncilInactiveDate from CSP_COUNCILCOUNCILLOR for
        ''' that session.
        ''' </summary>
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal manageInactiveDate As Boolean, ByVal dateToValidateInactiveCoucillor As Nullable(Of DateTime), Optional ByVal councilSessionID As Long = 0) As SortableBindingList(Of Councillor) Implements ICouncillorDAL.GetAll
            Dim objReader As SqlDataReader = Nothing
            Dim objReader2 As SqlDataReader = Nothing
            Dim objCmd As SqlCommand = Nothing
            Dim AllObjList As New SortableBindingList(Of Councillor)
            Dim strBuilder As New StringBuilder
            Try

                objCmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(objCmd)

                ' The convention filter is always present, so every search is confined to one
                ' convention. Passing 0 returns only rows whose IDCONVENTION equals 0, not rows
                ' where it is NULL.
                strBuilder.Append(" where CSP_COUNCILLOR.idconvention = @idconvention ")
                ' With manageInactiveDate False, councillors are returned whatever their
                ' INACTIVEDATE is.
                If (manageInactiveDate) Then
                    ' A value equal to Nothing (DateTime.MinValue) is treated like no date at all
                    ' and falls to the GetDate() branch. Otherwise a councillor counts as active
                    ' if INACTIVEDATE is NULL or on or after the given date. For example, with a
                    ' date of 2020-06-01, a councillor inactive from 2020-06-01 is kept and one
                    ' inactive from 2020-05-31 is dropped.
                    If dateToValidateInactiveCoucillor.HasValue AndAlso dateToValidateInactiveCoucillor.Value <> Nothing Then
                        strBuilder.Append(" and (CSP_COUNCILLOR.INACTIVEDATE IS NULL OR CSP_COUNCILLOR.INACTIVEDATE >= @inactiveDate)")
                        MssqlCommun.AddParamToCommand(objCmd, "inactiveDate", SqlDbType.DateTime, dateToValidateInactiveCoucillor)
                    Else
                        ' GetDate() is evaluated on the database server, so the cut-off follows
                        ' the server's clock and includes the time of day.
                        strBuilder.Append(" and (CSP_COUNCILLOR.INACTIVEDATE IS NULL OR CSP_COUNCILLOR.INACTIVEDATE >= GetDate())")
                    End If
                End If

                MssqlCommun.AddParamToCommand(objCmd, "idconvention", SqlDbType.BigInt, idConvention)

                ' typeSearch is only consulted when textSearch has text. If typeSearch is Nothing
                ' at that point, ToLower throws and the Catch below reports it as a DALException.
                If Not String.IsNullOrEmpty(textSearch) Then
                    ' The name clause is added only when typeSearch is "name", compared without
                    ' regard to case.
                    If typeSearch.ToLower() = "name" Then
                        strBuilder.Append(" and ")
                        strBuilder.Append(" lower(CSP_COUNCILLOR.COUNCILLOR_NAME) like @textSearch COLLATE French_CI_AI ")
                    End If
                    ' Appends a trailing wildcard, which turns the search into a prefix match. For
                    ' example, "Dup" becomes "dup%" and matches "Dupont", while "%ont" keeps its
                    ' form and needs no extra "%". No leading wildcard is ever added.
                    If Not textSearch(textSearch.Length - 1) = "%"c Then
                        textSearch = textSearch & "%"
                    End If

                    MssqlCommun.AddParamToCommand(objCmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
                End If

                ' The filters are appended only after all parameters are known, so the final text
                ' is SQL_SELECT followed by the WHERE clause.
                objCmd.CommandText = objCmd.CommandText + strBuilder.ToString()

                ' The second statement is sent in the same batch, so one ExecuteReader returns two
                ' result sets. Its IN subquery repeats the first query's WHERE text, so
                ' @idconvention, @inactiveDate and @textSearch apply to both.
                If councilSessionID > 0 Then
                    ' Restricts the session rows to councillors who pass the same filters, which
                    ' keeps the second result set consistent with the list built from the first.
                    objCmd.CommandText = objCmd.CommandText + ";SELECT CSP_COUNCILLORID, COUNCILLOR_INACTIVEDATE FROM CSP_COUNCILCOUNCILLOR WHERE CSP_COUNCILID = @councilSessionID AND CSP_COUNCILLORID IN (SELECT 
                    CSP_COUNCILLOR.ID FROM CSP_COUNCILLOR " & strBuilder.ToString() & ")"
                    MssqlCommun.AddParamToCommand(objCmd, "councilSessionID", SqlDbType.BigInt, councilSessionID)
                End If
                objReader = objCmd.ExecuteReader()
                ' The session result set is read only when the first set returned rows. This loses
                ' nothing, because with no councillors the IN subquery would match none either.
                If objReader.HasRows = True Then
                    While objReader.Read()
                        AllObjList.Add(CreateCouncillorFromDataReader(objReader))
                    End While
                    If councilSessionID > 0 Then
                        If objReader.NextResult() Then
                            ' Maps a councillor id to that councillor's inactive date within the
                            ' session. A DBNull column becomes a Nullable without a value.
                            Dim dico As New Dictionary(Of Long, Nullable(Of DateTime))
                            While objReader.Read()
                                Dim id As Long = objReader.GetInt64(0)
                                Dim inactiveDate As Nullable(Of DateTime)
                                If (Not objReader.IsDBNull(1)) Then
                                    inactiveDate = New Nullable(Of DateTime)(objReader.GetDateTime(1))
                                Else
                                    inactiveDate = New Nullable(Of DateTime)()
                                End If
                                ' Assigning through the indexer means a repeated councillor id
                                ' overwrites the earlier entry instead of throwing, so the last
                                ' row read for an id wins.
                                dico(id) = inactiveDate
                            End While
                            ' Councillors with no row for the session keep whatever
                            ' CouncilInactiveDate the Councillor constructor gives them.
                            For Each councillorItem As Councillor In AllObjList

                                If dico.ContainsKey(councillorItem.Id) Then
                                    councillorItem.CouncilInactiveDate = dico(councillorItem.Id)
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw (New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex))
            Finally
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objCmd Is Nothing Then
                    objCmd.Dispose()
                End If
            End Try
            Return AllObjList
        End Function

        ''' <summary>
        ''' loadAllChild is ignored. The call forwards to the three-argument GetAll, which applies
        ''' today's inactive-date filter.
        ''' </summary>
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of Councillor) Implements ICouncillorDAL.GetAll
            Return GetAll(typeSearch, textSearch, idConvention)
        End Function

        ''' <summary>
        ''' Chooses INSERT when Id is 0 and UPDATE otherwise. It returns the same instance it
        ''' received, with Id filled in after an insert and the audit properties updated in both
        ''' cases.
        ''' </summary>
        Public Function Save(ByVal Councillor As Councillor) As Councillor Implements ICouncillorDAL.Save
            Dim commitInProgress As Boolean
            Dim objCmd As SqlCommand = Nothing
            ' #### Begin a transaction, if necessary 
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitInProgress = True
                Session.BeginTransaction()
            End If
            Try
                With Councillor
                    ' An Id of 0 marks an object that has never been stored. Any other value is
                    ' assumed to match an existing row, and an UPDATE that matches no row
                    ' completes without an error.
                    If .Id = 0 Then
                        ' Create the Mssql sql command for INSERT instruction
                        objCmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(objCmd)
                        MssqlCommun.AddParamToCommand(objCmd, "councillorNumber", SqlDbType.VarChar, .CouncillorNumber)
                        MssqlCommun.AddParamToCommand(objCmd, "councillorName", SqlDbType.VarChar, .CouncillorName)

                        If String.IsNullOrEmpty(.CouncillorEMail) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorEMail", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorEMail", SqlDbType.VarChar, .CouncillorEMail)
                        End If

                        ' Must run before the four audit parameters below are added, because those
                        ' parameters read CreerLe, CreerPar, ModifieLe and ModifiePar from the
                        ' object after this call.
                        .ModifyDateCreeUserProperties()
                        MssqlCommun.AddParamToCommand(objCmd, "Creele", SqlDbType.DateTime, .CreerLe)
                        MssqlCommun.AddParamToCommand(objCmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                        ' A ConventionId of 0 is stored as NULL. Such a row is later invisible to
                        ' GetAll, which always filters on an exact convention id.
                        If .ConventionId = 0 Then
                            MssqlCommun.AddParamToCommand(objCmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "idconvention", SqlDbType.BigInt, .ConventionId)
                        End If

                        If String.IsNullOrEmpty(.CouncillorDenomination) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination", SqlDbType.VarChar, .CouncillorDenomination)
                        End If

                        If String.IsNullOrEmpty(.CouncillorFunctionTitle) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle", SqlDbType.VarChar, .CouncillorFunctionTitle)
                        End If
                        ' Both a missing date and DateTime.MinValue are stored as NULL, so the row
                        ' counts as active in every GetAll inactive-date filter.
                        If .InactiveDate Is Nothing OrElse .InactiveDate.Value = Nothing Then
                            MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, .InactiveDate)
                        End If
                        ' The Boolean is stored as a single character.
                        ' CreateCouncillorFromDataReader turns it back with SetBooleanFromChar, so
                        ' the two helpers must use the same mapping.
                        MssqlCommun.AddParamToCommand(objCmd, "President", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.President))
                        MssqlCommun.AddParamToCommand(objCmd, "numberofvotes", SqlDbType.Int, .NumberOfVotes)
                        If String.IsNullOrEmpty(.CouncillorDenomination2) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination_2", SqlDbType.VarChar, .CouncillorDenomination2)
                        End If
                        If String.IsNullOrEmpty(.CouncillorFunctionTitle2) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle_2", SqlDbType.VarChar, .CouncillorFunctionTitle2)
                        End If

                        'Return ID of record that has been inserted 
                        Dim param As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                        ' The output parameter is filled by SCOPE_IDENTITY() in SQL_INSERT. Its
                        ' value is read only after ExecuteNonQuery and then written back to .Id,
                        ' which makes a later Save of the same object take the UPDATE branch.
                        param.Direction = ParameterDirection.Output
                        objCmd.Parameters.Add(param)
                        'Execute the command 
                        objCmd.ExecuteNonQuery()
                        'Once the command is executed, we retrieve the ID generated by the INSERT and we store it in the DO 
                        .Id = CType(param.Value, Long)
                    Else
                        ' Create the the Mssql sql command for UPDATE instruction 
                        objCmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                        ' Same parameter set as the insert, minus the creation audit fields, plus
                        ' the key in @id.
                        Session.BindToTransaction(objCmd)
                        MssqlCommun.AddParamToCommand(objCmd, "councillorNumber", SqlDbType.VarChar, .CouncillorNumber)
                        MssqlCommun.AddParamToCommand(objCmd, "councillorName", SqlDbType.VarChar, .CouncillorName)
                        If String.IsNullOrEmpty(.CouncillorEMail) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorEMail", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorEMail", SqlDbType.VarChar, .CouncillorEMail)
                        End If
                        ' Refreshes only the modification date and user before they are bound, so
                        ' the creation values in the row are untouched.
                        .ModifyDateModifUserProperties()
                        MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        If .ConventionId = 0 Then
                            MssqlCommun.AddParamToCommand(objCmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "idconvention", SqlDbType.BigInt, .ConventionId)
                        End If
                        If String.IsNullOrEmpty(.CouncillorDenomination) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination", SqlDbType.VarChar, .CouncillorDenomination)
                        End If
                        If String.IsNullOrEmpty(.CouncillorFunctionTitle) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle", SqlDbType.VarChar, .CouncillorFunctionTitle)
                        End If
                        If .InactiveDate Is Nothing OrElse .InactiveDate.Value = Nothing Then
                            MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, .InactiveDate)
                        End If

                        MssqlCommun.AddParamToCommand(objCmd, "President", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.President))
                        MssqlCommun.AddParamToCommand(objCmd, "numberofvotes", SqlDbType.Int, .NumberOfVotes)
                        If String.IsNullOrEmpty(.CouncillorDenomination2) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorDenomination_2", SqlDbType.VarChar, .CouncillorDenomination2)
                        End If
                        If String.IsNullOrEmpty(.CouncillorFunctionTitle2) Then
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(objCmd, "councillorFunctionTitle_2", SqlDbType.VarChar, .CouncillorFunctionTitle2)
                        End If

                        ' The key is bound last. The WHERE Id=@id in SQL_UPDATE limits the update
                        ' to this one row.
                        MssqlCommun.AddParamToCommand(objCmd, "id", SqlDbType.BigInt, .Id)
                        'Execute the command 
                        objCmd.ExecuteNonQuery()
                    End If
                End With
                ' Commits only when this call opened the transaction. Under a caller's transaction
                ' the changes stay pending until that caller commits.
                If commitInProgress Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' If the insert fails, .Id stays 0 because it is assigned only after a successful
                ' execute, so a retry will attempt the insert again.
                If commitInProgress Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw (New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex))
            Finally
                If Not objCmd Is Nothing Then
                    objCmd.Dispose()
                End If
            End Try
            Return Councillor
        End Function

        ''' <summary>
        ''' Maps the current reader row to a new Councillor by looking up columns by name.
        ''' SqlDataReader.GetOrdinal falls back to a case-insensitive match, so "Councillor_Number"
        ''' finds COUNCILLOR_NUMBER. Any column missing from the query makes GetOrdinal throw
        ''' IndexOutOfRangeException.
        ''' </summary>
        Private Function CreateCouncillorFromDataReader(ByRef objReader As SqlDataReader) As Councillor
            Dim newCouncillor As Councillor = New Councillor

            With objReader
                ' Id is read without a DBNull check and must be a bigint column, because GetInt64
                ' does not convert other types.
                newCouncillor.Id = CType(.GetInt64(.GetOrdinal("Id")), Long)
                If Not .IsDBNull(.GetOrdinal("Councillor_Number")) Then
                    newCouncillor.CouncillorNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Number")))
                End If

                If Not .IsDBNull(.GetOrdinal("Councillor_Name")) Then
                    newCouncillor.CouncillorName = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Name")))
                End If

                If Not .IsDBNull(.GetOrdinal("Councillor_EMail")) Then
                    newCouncillor.CouncillorEMail = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_EMail")))
                End If

                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    newCouncillor.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If

                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    newCouncillor.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If

                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    newCouncillor.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If

                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    newCouncillor.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If

                If Not .IsDBNull(.GetOrdinal("IDCONVENTION")) Then
                    newCouncillor.ConventionId = CType(.GetInt64(.GetOrdinal("IDCONVENTION")), Long)
                End If
                If Not .IsDBNull(.GetOrdinal("Councillor_Denomination")) Then
                    newCouncillor.CouncillorDenomination = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Denomination")))
                End If
                If Not .IsDBNull(.GetOrdinal("councillor_FunctionTitle")) Then
                    newCouncillor.CouncillorFunctionTitle = BaseDAL.EncodeString(.GetString(.GetOrdinal("councillor_FunctionTitle")))
                End If
                If Not .IsDBNull(.GetOrdinal("InactiveDate")) Then
                    newCouncillor.InactiveDate = New Nullable(Of DateTime)(.GetDateTime(.GetOrdinal("InactiveDate")))
                End If

                If (Not .IsDBNull(.GetOrdinal("President"))) Then
                    ' The stored character is passed through EncodeString and then converted to a
                    ' Boolean, mirroring the GetCharFromBoolean call used in Save.
                    newCouncillor.President = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("President"))))
                End If

                ' Read without a DBNull check and through GetDecimal, so NUMBEROFVOTES must be a
                ' decimal or numeric column with a value. The value is then converted to Integer,
                ' for example 3.0 becomes 3, and Visual Basic rounds any fractional part to the
                ' nearest integer.
                newCouncillor.NumberOfVotes = CType(.GetDecimal(.GetOrdinal("NUMBEROFVOTES")), Integer)
                If Not .IsDBNull(.GetOrdinal("Councillor_Denomination_2")) Then
                    newCouncillor.CouncillorDenomination2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Councillor_Denomination_2")))
                End If
                If Not .IsDBNull(.GetOrdinal("councillor_FunctionTitle_2")) Then
                    newCouncillor.CouncillorFunctionTitle2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("councillor_FunctionTitle_2")))
                End If
            End With
            Return newCouncillor
        End Function

    End Class

End Namespace
