' Reads and writes rows of the CSP_RESULTVOTEDESCRIPTION table on SQL Server and maps them to
' CouncilSession_ResultVoteDescription entities. Every command is created on the connection of the
' inherited Session and bound to that session's transaction, so these calls join whatever unit of
' work the caller opened. Delete and Save open, commit and roll back their own transaction only
' when the session has none, while the read methods never start one. Every row is turned into an
' entity by the private mapper at the end. Failures other than a missing record are logged through
' the shared logger and surface as a DALException built from ERRORMESSAGE.
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council


Namespace Council

''' <summary>
''' Implements ICouncilSessionResultVoteDescriptionDAL on top of BaseDAL, whose Session supplies the
''' connection, the transaction state and the binding of commands to the transaction.
''' </summary>
Public Class MssqlCouncilSessionResultVoteDescriptionDAL
    Inherits BaseDAL
    Implements ICouncilSessionResultVoteDescriptionDAL

    ''' <summary>
    ''' Template for wrapped errors. {0} receives the method name and the caught exception's message
    ''' is appended after the colon, so Delete produces "...execute the 'Delete' command on the
    ''' Mssql data source: " followed by that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_RESULTVOTEDESCRIPTION WHERE Id = @Id"
    Private Const SQL_INSERT As String = "INSERT INTO CSP_RESULTVOTEDESCRIPTION (IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2) VALUES (@idconvention, @creele, @creepar, @modifiele, @modifiepar, @description, @itemorder, @hidenumreso, @description_2) SET  @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so an update keeps the creation stamp written by
    ''' the insert.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_RESULTVOTEDESCRIPTION SET IDCONVENTION=@idconvention, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, DESCRIPTION=@description, ITEMORDER=@itemorder, HIDENUMRESO=@hidenumreso, DESCRIPTION_2=@description_2 WHERE Id = @id "
    ''' <summary>
    ''' Has no WHERE clause; GetAll appends its own filter to this text.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 FROM CSP_RESULTVOTEDESCRIPTION"

    ''' <summary>
    ''' Shared by all instances and used only to log failures before they are rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' CType throws InvalidCastException if the session holds any connection other than a
    ''' SqlConnection, so every method here needs a SQL Server session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#Region " Delete "

    ''' <summary>
    ''' Returns True once the DELETE has run. The affected-row count is not read, so an id that
    ''' matches no row also yields True. Any failure raises a DALException rather than returning
    ''' False.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionResultVoteDescriptionDAL.Delete
        Dim internalBeginTrans As Boolean
        Dim mssqlCmd As SqlCommand = Nothing

        ' internalBeginTrans records that this call owns the transaction. Commit and rollback
        ' below therefore touch only a transaction started here and leave an outer one to whoever
        ' opened it.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            internalBeginTrans = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            mssqlCmd = MssqlCommun.CreateMssqlTextCommand(MssqlCouncilSessionResultVoteDescriptionDAL.SQL_DELETE, Me.DataSourceConnection)
            ' Attaches the command to the session's transaction before execution so that the
            ' delete runs inside it.
            MyBase.Session.BindToTransaction(mssqlCmd)

            MssqlCommun.AddParamToCommand(mssqlCmd, "Id", SqlDbType.BigInt, id)
            mssqlCmd.ExecuteNonQuery()

            If internalBeginTrans Then
                MyBase.Session.CommitTransaction()
            End If
        Catch sqlEx As Exception
            If internalBeginTrans Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", sqlEx)
            Throw New DALException(String.Format(MssqlCouncilSessionResultVoteDescriptionDAL.ERRORMESSAGE, "Delete") & sqlEx.Message, sqlEx)
        Finally
            ' Runs on success and failure alike. mssqlCmd is still Nothing if creating the command
            ' threw.
            If mssqlCmd IsNot Nothing Then mssqlCmd.Dispose()
        End Try

        Return True
    End Function

#End Region

#Region " Get "

    ''' <summary>
    ''' Loads one entity by Id. A missing row raises RecordInexistantException, so an empty entity
    ''' is never returned.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Get
        Dim councilSessionResultVoteDescription As New CouncilSession_ResultVoteDescription
        Dim selectClause As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 " & _
                                     "FROM CSP_RESULTVOTEDESCRIPTION" & _
                                     " WHERE Id = @id"

        Dim dataReader As SqlDataReader = Nothing
        Dim mssqlCmd As SqlCommand = Nothing

        Try
            mssqlCmd = MssqlCommun.CreateMssqlTextCommand(selectClause, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(mssqlCmd)

            MssqlCommun.AddParamToCommand(mssqlCmd, "id", SqlDbType.BigInt, id)
            dataReader = mssqlCmd.ExecuteReader()
            ' Only the first row read is mapped.
            If dataReader.Read() Then
                councilSessionResultVoteDescription = CreateCouncilSessionResultVoteDescriptioneFromDataReader(dataReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ResultVoteDescription ID #" & id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch sqlEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", sqlEx)
            Throw New DALException(String.Format(MssqlCouncilSessionResultVoteDescriptionDAL.ERRORMESSAGE, "[Get]") & sqlEx.Message, sqlEx)
        Finally
            ' The reader is closed before the command is disposed. IsClosed skips a reader that is
            ' already closed.
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If mssqlCmd IsNot Nothing Then mssqlCmd.Dispose()
        End Try

        Return councilSessionResultVoteDescription
    End Function

    ''' <summary>
    ''' Returns exactly what Get(id) returns.
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Get
        Return [Get](id)
    End Function


    ''' <summary>
    ''' Forwards to the three-argument GetAll with Nothing for both search arguments.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function
    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function
    ''' <summary>
    ''' Lists the rows of one convention in whatever order the server returns them, because no ORDER
    ''' BY is added. An empty result gives an empty list, not an exception.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
        Dim councilSessionResultVoteDescriptions As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription)
        Dim dataReader As SqlDataReader = Nothing
        Dim mssqlCmd As SqlCommand = Nothing
        Dim str As New StringBuilder

        Try
            mssqlCmd = MssqlCommun.CreateMssqlTextCommand(MssqlCouncilSessionResultVoteDescriptionDAL.SQL_SELECT, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(mssqlCmd)
            ' Appended to SQL_SELECT, giving "...FROM CSP_RESULTVOTEDESCRIPTION where
            ' CSP_RESULTVOTEDESCRIPTION.idconvention = @idconvention". Save writes a ConventionId
            ' of 0 as NULL, and NULL = 0 is not true in SQL, so passing 0 matches none of those
            ' rows.
            str.Append(" where CSP_RESULTVOTEDESCRIPTION.idconvention = @idconvention ")
            MssqlCommun.AddParamToCommand(mssqlCmd, "idconvention", SqlDbType.BigInt, idConvention)
            If str.Length > 0 Then
                mssqlCmd.CommandText &= str.ToString
            End If
            dataReader = mssqlCmd.ExecuteReader()

            ' When there are no rows the loop is skipped and the list stays empty.
            If dataReader.HasRows Then
                While dataReader.Read()
                    councilSessionResultVoteDescriptions.Add(CreateCouncilSessionResultVoteDescriptioneFromDataReader(dataReader))
                End While
            End If
        Catch sqlEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", sqlEx)
            Throw New DALException(String.Format(MssqlCouncilSessionResultVoteDescriptionDAL.ERRORMESSAGE, "GetAll") & sqlEx.Message, sqlEx)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If mssqlCmd IsNot Nothing Then mssqlCmd.Dispose()
        End Try

        Return councilSessionResultVoteDescriptions
    End Function
    ''' <summary>
    ''' Forwards to the three-argument GetAll with Nothing for both search arguments.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ResultVoteDescription) Implements ICouncilSessionResultVoteDescriptionDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

#End Region

#Region " Save & Update "

    ''' <summary>
    ''' Inserts when Id is 0 and updates otherwise, then returns the same entity instance. On the
    ''' insert path that instance now carries the new identity.
    ''' </summary>
    Public Function Save(ByVal entity As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.Save
        Dim internalBeginTrans As Boolean
        Dim mssqlCmd As SqlCommand = Nothing

        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            internalBeginTrans = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            With entity
                ' An Id of 0 marks an entity that is not yet stored. Any other value, negative
                ' included, takes the UPDATE path, which changes nothing if no row has that id.
                If .Id = 0 Then
                    mssqlCmd = MssqlCommun.CreateMssqlTextCommand(MssqlCouncilSessionResultVoteDescriptionDAL.SQL_INSERT, Me.DataSourceConnection)
                    MyBase.Session.BindToTransaction(mssqlCmd)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "description", SqlDbType.VarChar, .Description)
                    ' A ConventionId of 0 is written as NULL rather than 0.
                    If .ConventionId = 0 Then
                        MssqlCommun.AddParamToCommand(mssqlCmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(mssqlCmd, "idconvention", SqlDbType.BigInt, .ConventionId)
                    End If

                    ' Must run before the parameters below, which read CreerLe, CreerPar,
                    ' ModifieLe and ModifiePar from the entity after this call has had its chance
                    ' to set them.
                    .ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(mssqlCmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "CreePar", SqlDbType.VarChar, .CreerPar)

                    MssqlCommun.AddParamToCommand(mssqlCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "itemorder", SqlDbType.Int, .ItemOrder)
                    ' The Boolean is stored through GetCharFromBoolean, and the mapper reads it
                    ' back with SetBooleanFromChar, so both helpers must agree on the encoding.
                    MssqlCommun.AddParamToCommand(mssqlCmd, "hidenumreso", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.HideNumReso))

                    ' Both Nothing and "" are stored as NULL, never as an empty string.
                    If String.IsNullOrEmpty(.Description2) Then
                        MssqlCommun.AddParamToCommand(mssqlCmd, "description_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(mssqlCmd, "description_2", SqlDbType.VarChar, .Description2)
                    End If

                    ' Filled by the SET @Id = SCOPE_IDENTITY() part of SQL_INSERT.
                    Dim pId As New SqlParameter("@Id", SqlDbType.BigInt)
                    pId.Direction = ParameterDirection.Output
                    mssqlCmd.Parameters.Add(pId)

                    mssqlCmd.ExecuteNonQuery()

                    ' Read only after ExecuteNonQuery. For example, if the server assigns 42, .Id
                    ' becomes 42, and a second Save of the same instance then updates the row
                    ' instead of inserting another.
                    .Id = Long.Parse(pId.Value.ToString)
                Else
                    mssqlCmd = MssqlCommun.CreateMssqlTextCommand(MssqlCouncilSessionResultVoteDescriptionDAL.SQL_UPDATE, Me.DataSourceConnection)
                    MyBase.Session.BindToTransaction(mssqlCmd)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "description", SqlDbType.VarChar, .Description)
                    If .ConventionId = 0 Then
                        MssqlCommun.AddParamToCommand(mssqlCmd, "idconvention", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(mssqlCmd, "idconvention", SqlDbType.BigInt, .ConventionId)
                    End If

                    ' Called before ModifieLe and ModifiePar are read into parameters; no creation
                    ' parameters are added on this path.
                    .ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(mssqlCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "itemorder", SqlDbType.Int, .ItemOrder)
                    MssqlCommun.AddParamToCommand(mssqlCmd, "hidenumreso", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.HideNumReso))

                    If String.IsNullOrEmpty(.Description2) Then
                        MssqlCommun.AddParamToCommand(mssqlCmd, "description_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(mssqlCmd, "description_2", SqlDbType.VarChar, .Description2)
                    End If

                    ' Added last, but SqlClient matches parameters by name, so its position in the
                    ' collection does not matter.
                    MssqlCommun.AddParamToCommand(mssqlCmd, "id", SqlDbType.BigInt, .Id)

                    mssqlCmd.ExecuteNonQuery()
                End If
            End With

            If internalBeginTrans Then
                MyBase.Session.CommitTransaction()
            End If
        Catch sqlEx As Exception
            If internalBeginTrans Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", sqlEx)
            Throw New DALException(String.Format(MssqlCouncilSessionResultVoteDescriptionDAL.ERRORMESSAGE, "Save") & sqlEx.Message, sqlEx)
        Finally
            If mssqlCmd IsNot Nothing Then mssqlCmd.Dispose()
        End Try

        Return entity
    End Function

#End Region

#Region " Misc. "


#Region " GetByDescription "
    ''' <summary>
    ''' Returns the first row of the given convention whose Description equals the text under SQL
    ''' equality. When several rows match, the others are not read. When no row matches,
    ''' RecordInexistantException is raised.
    ''' </summary>
    Public Function GetByDescription(ByVal description As String, ByVal idConvention As Long) As CouncilSession_ResultVoteDescription Implements ICouncilSessionResultVoteDescriptionDAL.GetByDescription
        Dim councilSessionResultVoteDescription As New CouncilSession_ResultVoteDescription
        Dim selectClause As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DESCRIPTION, ITEMORDER, HIDENUMRESO, DESCRIPTION_2 " & _
                                     "FROM CSP_RESULTVOTEDESCRIPTION" & _
                                     " WHERE  Description = @description and IdConvention = @idConvention"

        Dim dataReader As SqlDataReader = Nothing
        Dim mssqlCmd As SqlCommand = Nothing

        Try
            mssqlCmd = MssqlCommun.CreateMssqlTextCommand(selectClause, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(mssqlCmd)

            MssqlCommun.AddParamToCommand(mssqlCmd, "description", SqlDbType.VarChar, description)
            MssqlCommun.AddParamToCommand(mssqlCmd, "idConvention", SqlDbType.BigInt, idConvention)
            dataReader = mssqlCmd.ExecuteReader()
            If dataReader.Read() Then
                councilSessionResultVoteDescription = CreateCouncilSessionResultVoteDescriptioneFromDataReader(dataReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ResultVoteDescription: " & description)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByDescription'", ex)
            Throw
        Catch sqlEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByDescription'", sqlEx)
            Throw New DALException(String.Format(MssqlCouncilSessionResultVoteDescriptionDAL.ERRORMESSAGE, "GetByDescription") & sqlEx.Message, sqlEx)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If mssqlCmd IsNot Nothing Then mssqlCmd.Dispose()
        End Try


        Return councilSessionResultVoteDescription
    End Function

#End Region



#End Region

#Region " Private methods "

    ''' <summary>
    ''' Maps the row the reader currently points at, so callers must have called Read and received
    ''' True. Columns are looked up by name through GetOrdinal, so their order in the SELECT is
    ''' irrelevant, but a missing column makes GetOrdinal throw IndexOutOfRangeException.
    ''' </summary>
    Private Function CreateCouncilSessionResultVoteDescriptioneFromDataReader(ByRef objReader As SqlDataReader) As CouncilSession_ResultVoteDescription
        Dim councilSessionResultVoteDescription As New CouncilSession_ResultVoteDescription

#Region " Entity "
        With objReader
            ' Only Id is read without an IsDBNull check. For every other column, a NULL leaves the
            ' property as the newly created entity holds it.
            councilSessionResultVoteDescription.Id = .GetInt64(.GetOrdinal("Id"))

            If Not .IsDBNull(.GetOrdinal("IdConvention")) Then
                councilSessionResultVoteDescription.ConventionId = .GetInt64(.GetOrdinal("IdConvention"))
            End If

#Region " CreerLe "
            If Not .IsDBNull(.GetOrdinal("Creele")) Then
                councilSessionResultVoteDescription.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            End If
#End Region

#Region " CreerPar "
            If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                ' Text columns pass through BaseDAL.EncodeString before reaching the entity.
                councilSessionResultVoteDescription.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
            End If
#End Region

#Region " ModifieLe "
            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                councilSessionResultVoteDescription.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            End If
#End Region

#Region " ModifiePar "
            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                ' On encode la chaîne
                councilSessionResultVoteDescription.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            End If
#End Region

            If Not .IsDBNull(.GetOrdinal("Description")) Then
                councilSessionResultVoteDescription.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("ItemOrder")) Then
                ' GetDecimal requires a decimal column. Convert.ToInt32 then rounds to the nearest
                ' integer and picks the even one on a tie, so 2.5 gives 2 and 3.5 gives 4. A value
                ' outside the Int32 range throws OverflowException.
                councilSessionResultVoteDescription.ItemOrder = Convert.ToInt32(.GetDecimal(.GetOrdinal("ItemOrder")))
            End If

            If Not .IsDBNull(.GetOrdinal("HideNumReso")) Then
                ' The stored text goes through EncodeString and then SetBooleanFromChar, the
                ' reverse of the GetCharFromBoolean call in Save.
                councilSessionResultVoteDescription.HideNumReso = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("HideNumReso"))))
            End If

            If Not .IsDBNull(.GetOrdinal("Description_2")) Then
                councilSessionResultVoteDescription.Description2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description_2")))
            End If


        End With
#End Region

        Return councilSessionResultVoteDescription
    End Function

#End Region
End Class
End Namespace
