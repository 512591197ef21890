' Reads and writes metadata group rows in ged_groupeMetadonnee, and the group-to-model links in
' ged_groupeModeleMetadonnee, over the SQL Server connection held by the inherited Session. Each
' operation builds a text command on DataSourceConnection, binds it to the session's current
' transaction with Session.BindToTransaction, adds typed parameters through
' MssqlCommun.AddParamToCommand, and executes it. Every read selects the same nine columns in the
' same order, so one shared mapper, CreateGroupeMetadonneeFromDataReader, turns each row into a
' GroupeMetadonnee. Failures are logged through the shared logger and rethrown as DALException,
' built from ERRORMESSAGE. DeleteGroupeMetadonnee and AddModelToGroup open and settle a
' transaction themselves when the session has none; the other writes join whatever transaction the
' caller may have opened.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
'''   This class implements the IMetadataGroupeDAL interface in order to perform the specific operations on the Mssql data source 
'''   related with the GroupeMetadonnee business object.
''' </summary>
Public Class MssqlMetadataGroupeDAL
    Inherits BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL

#Region "Private Constants..."

    ''' <summary>
    ''' Template for every DALException raised here. {0} receives the failing method's name and the
    ''' caller appends the original exception message, giving for example "...execute the
    ''' 'SaveGroupeMetadonnee' command on the Mssql data source: " followed by the inner message.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Base query shared by the list and search methods. Its column order, with id first and
    ''' use_in_report ninth, is the ordinal layout that CreateGroupeMetadonneeFromDataReader
    ''' expects, so any query that reads groups must keep these nine columns in this order.
    ''' </summary>
    Const SQLFETCHMETADATAGROUPE As String = "SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report FROM ged_groupeMetadonnee"

#End Region
#Region "Private Shared Variables..."

    ' The logger utility
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region
#Region "Private Properties..."

    ''' <summary>
    '''   Returns the connection object associated to the DataSession.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' The session's connection is cast to SqlConnection; if the session holds any other
            ' connection type, the cast throws InvalidCastException.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region
#Region "Methods implementing the GED.DAL.IMetadataGroupeDAL interface..."

    ''' <summary>
    '''   Gets a list of MetadataGroupe objects from the database by executing a SQL command.
    ''' </summary>
    ''' <returns>       
    '''   A GroupeMetadonneeList instance containing the requested instances.
    ''' </returns>
    Function FetchGroupeMetadonneeList(Optional ByVal checkOnlyUseInEditing As String = Nothing) As GroupeMetadonneeList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.FetchGroupeMetadonneeList

        ' Created before the Try, so a query that matches no rows returns an empty list rather
        ' than Nothing.
        Dim objGroupeMetadonneeList As New GroupeMetadonneeList

        Dim objReader As SqlDataReader = Nothing
        Dim objcommand As SqlCommand = Nothing

        Try

            ' Filter choice: Nothing or "" selects every group. Exactly "EDITING" restricts the
            ' rows to use_in_editing = 1. Any other non-empty value, such as "REPORT", restricts
            ' them to use_in_report = 1.
            If Not String.IsNullOrEmpty(checkOnlyUseInEditing) Then

                If checkOnlyUseInEditing = "EDITING" Then
                    objcommand = MssqlCommun.CreateMssqlTextCommand("SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report FROM ged_groupeMetadonnee WHERE USE_IN_EDITING = 1", Me.DataSourceConnection)
                Else
                    objcommand = MssqlCommun.CreateMssqlTextCommand("SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report FROM ged_groupeMetadonnee WHERE USE_IN_REPORT= 1", Me.DataSourceConnection)
                End If

            Else

                objcommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHMETADATAGROUPE, Me.DataSourceConnection)

            End If

            ' Binding before execution keeps the read inside the session's current transaction, if
            ' one is open.
            Session.BindToTransaction(objcommand)

            objReader = objcommand.ExecuteReader

            ' Each row is mapped independently by the shared mapper. The queries have no ORDER BY,
            ' so rows arrive in whatever order the server returns them.
            Do While objReader.Read

                objGroupeMetadonneeList.Add(CreateGroupeMetadonneeFromDataReader(objReader))

            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonneeList'", e)
            ' Any failure, including one raised while mapping a row, is wrapped so callers only
            ' see DALException; rows already added to the list are not returned.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeList") & e.Message, e)

        Finally

            ' Runs on success and on failure. The reader is closed only if it was actually opened
            ' and is still open, since ExecuteReader may have failed before assigning it.
            If Not (objcommand Is Nothing) Then objcommand.Dispose()
            If Not (objReader Is Nothing) AndAlso Not (objReader.IsClosed) Then objReader.Close()

        End Try

        Return objGroupeMetadonneeList

    End Function

    ''' <summary>
    '''   Search for a list of GroupeMetadonnee that have title or Description that match the search pattern
    ''' </summary>
    ''' <returns>       
    '''   A GroupeMetadonneeList instance containing the requested instances.
    ''' </returns>
    Function FetchGroupeMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeMetadonneeList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.FetchGroupeMetadonneeListBy


        Dim objGroupeMetadonneeList As New GroupeMetadonneeList
        ' Built directly here rather than through MssqlCommun.CreateMssqlTextCommand, then set up
        ' as a text command on the session connection.
        Dim objCommand As New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Me.Session.BindToTransaction(objCommand)

        ' Starts from the shared base query, so the column order seen by the mapper stays the same
        ' whatever filter is appended.
        objCommand.CommandText = SQLFETCHMETADATAGROUPE

        ' Only the exact strings "Titre" and "Description" add a WHERE clause. Both lowercase the
        ' column, so the match ignores case once textSearch has been lowercased below.
        If typeSearch = "Titre" Then

            objCommand.CommandText = objCommand.CommandText & " WHERE lower(Titre) like @textSearch "

        ElseIf typeSearch = "Description" Then

            objCommand.CommandText = objCommand.CommandText & " WHERE lower(Description) like @textSearch "

        End If

        ' An empty typeSearch leaves the base query untouched and adds no parameter, so every
        ' group is returned.
        If typeSearch <> "" Then

            ' Turns the text into a prefix pattern. "Weld" becomes "weld%", which matches titles
            ' starting with "weld"; "%weld%" already ends with % and stays "%weld%", which gives a
            ' contains match. Any other % or _ in the text keeps its LIKE meaning.
            If Not textSearch.EndsWith("%", StringComparison.Ordinal) Then
                MssqlCommun.AddParamToCommand(objCommand, "textSearch", SqlDbType.NVarChar, textSearch.ToLower + "%")
            Else
                MssqlCommun.AddParamToCommand(objCommand, "textSearch", SqlDbType.NVarChar, textSearch.ToLower)
            End If

        End If


        Try

            ' Execution and mapping are inside the Try, so server errors and mapping errors are
            ' both logged and wrapped as DALException.
            objReader = objCommand.ExecuteReader()

            Do While objReader.Read()

                objGroupeMetadonneeList.Add(Me.CreateGroupeMetadonneeFromDataReader(objReader))

            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction FetchGroupeMetadonneeListBy.")
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonneeListBy") & e.Message, e)

        Finally

            If Not objCommand Is Nothing Then objCommand.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()

        End Try

        Return objGroupeMetadonneeList


    End Function

    ''' <summary>
    '''   Gets a MetadataGroupe object from the database by executing a SQL command.
    ''' </summary>
    ''' <returns>       
    '''   A GroupeMetadonnee instance containing the requested data.
    ''' </returns>
    Function FetchGroupeMetadonnee(ByVal GroupeMetadonneeID As Long) As GALMEZA.Weldarex.AlroTo.GED.GroupeMetadonnee Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.FetchGroupeMetadonnee

        Dim objMetadataGroupe As New GroupeMetadonnee

        ' Despite its name, this is a plain text query and not a stored procedure. It filters on
        ' id, and only the first row read is used.
        Dim SPNAME As String = "SELECT id, titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report FROM ged_groupeMetadonnee WHERE id = @MetadataGroupeID"

        Dim objReader As SqlDataReader = Nothing
        Dim objcommand As SqlCommand = Nothing

        Try

            objcommand = MssqlCommun.CreateMssqlTextCommand(SPNAME, Me.DataSourceConnection)
            Session.BindToTransaction(objcommand)

            ' The parameter value is the Long argument, sent as bigint to match the id column that
            ' the mapper reads with GetInt64.
            MssqlCommun.AddParamToCommand(objcommand, "MetadatagroupeID", SqlDbType.BigInt, GroupeMetadonneeID)

            objReader = objcommand.ExecuteReader

            ' A missing id is reported as RecordInexistantException instead of an empty object, so
            ' the default GroupeMetadonnee created above is never returned.
            If objReader.Read Then
                objMetadataGroupe = CreateGroupeMetadonneeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Metadata group ID #" & GroupeMetadonneeID)
            End If

        Catch e As RecordInexistantException
            ' RecordInexistantException passes through unwrapped and unlogged, which lets callers
            ' tell a missing record apart from a data-access failure.
            Throw
        Catch e As DALException
            ' An existing DALException is logged and rethrown as is, so it is not wrapped a second
            ' time by the general clause below.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonnee'", e)
            Throw
        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchGroupeMetadonnee'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchGroupeMetadonnee") & e.Message, e)
        Finally
            If Not (objcommand Is Nothing) Then objcommand.Dispose()
            If Not (objReader Is Nothing) AndAlso Not (objReader.IsClosed) Then objReader.Close()
        End Try

        Return objMetadataGroupe

    End Function

    ''' <summary>
    '''   Saves a MetadataGroupe object in the database by executing a SQL command.
    ''' </summary>
    ''' <param name="objMDGroupe">       
    '''   The GroupeMetadonnee object to save.
    ''' </param>
    Function SaveGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee) As GroupeMetadonnee Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.SaveGroupeMetadonnee


        ' No transaction is opened here, unlike DeleteGroupeMetadonnee; the insert joins the
        ' session's transaction if the caller opened one.
        Dim objcommand As SqlCommand = Nothing

        Try

            With objMDGroupe

                ' The INSERT and the SET of @Id run as one batch, so SCOPE_IDENTITY() returns the
                ' identity generated by this INSERT in this scope, not one produced by a trigger.
                objcommand = MssqlCommun.CreateMssqlTextCommand("INSERT INTO ged_groupeMetadonnee (titre, description, creele, creepar, modifiele, modifiepar, use_in_editing, use_in_report) VALUES " _
                                                                & "(@titre, @description, @Creele, @CreePar, @Modifiele, @ModifiePar, @UseInEditing, @UseInReport) SET  @Id = SCOPE_IDENTITY()", Me.DataSourceConnection)
                Session.BindToTransaction(objcommand)

                MssqlCommun.AddParamToCommand(objcommand, "titre", SqlDbType.NVarChar, .Titre)

                ' A Nothing description is stored as an empty string rather than NULL.
                If .Description Is Nothing Then

                    MssqlCommun.AddParamToCommand(objcommand, "description", SqlDbType.NVarChar, "")

                Else

                    MssqlCommun.AddParamToCommand(objcommand, "description", SqlDbType.NVarChar, .Description)

                End If


                ' Called before the audit parameters are read, so CreerLe, CreerPar, ModifieLe and
                ' ModifiePar carry whatever values it sets on the object.
                .ModifyDateCreeUserProperties()

                MssqlCommun.AddParamToCommand(objcommand, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(objcommand, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(objcommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(objcommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(objcommand, "UseInEditing", SqlDbType.Bit, .UseInEditing)
                MssqlCommun.AddParamToCommand(objcommand, "UseInReport", SqlDbType.Bit, .UseInReport)

                ' The output parameter is declared with its @ prefix directly instead of through
                ' AddParamToCommand. Its Value is filled only after ExecuteNonQuery returns.
                Dim outputParameter As New SqlParameter("@Id", SqlDbType.BigInt)
                outputParameter.Direction = ParameterDirection.Output
                objcommand.Parameters.Add(outputParameter)

                objcommand.ExecuteNonQuery()

                ' The generated key is written back onto the same object, which is also the return
                ' value, so callers that hold the argument see the new Id.
                .Id = CLng(outputParameter.Value)

            End With


        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction SaveGroupeMetadonnee'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveGroupeMetadonnee") & e.Message, e)

        Finally

            If Not (objcommand Is Nothing) Then objcommand.Dispose()

        End Try

        Return objMDGroupe

    End Function


    ''' <summary>
    ''' Rewrites the title, description, modification audit fields and the two usage flags of the
    ''' row whose id equals objMDGroupe.Id; creele and creepar keep their inserted values. The
    ''' affected row count is not checked, so an unknown id completes without error.
    ''' </summary>
    Sub UpdateGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.UpdateGroupeMetadonnee

        Dim objcommand As SqlCommand = Nothing

        Try

            With objMDGroupe

                objcommand = MssqlCommun.CreateMssqlTextCommand("UPDATE ged_groupeMetadonnee SET titre =@titre, description =@description, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, USE_IN_EDITING=@UseInEditing, USE_IN_REPORT=@UseInReport WHERE id = @ID", Me.DataSourceConnection)
                Session.BindToTransaction(objcommand)

                MssqlCommun.AddParamToCommand(objcommand, "titre", SqlDbType.NVarChar, .Titre)

                ' As in SaveGroupeMetadonnee, a Nothing description is written as an empty string.
                If .Description Is Nothing Then

                    MssqlCommun.AddParamToCommand(objcommand, "description", SqlDbType.NVarChar, "")

                Else

                    MssqlCommun.AddParamToCommand(objcommand, "description", SqlDbType.NVarChar, .Description)

                End If

                MssqlCommun.AddParamToCommand(objcommand, "ID", SqlDbType.BigInt, .Id)

                ' Refreshes the modification audit values before they are read into the parameters
                ' below.
                .ModifyDateModifUserProperties()

                MssqlCommun.AddParamToCommand(objcommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(objcommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(objcommand, "UseInEditing", SqlDbType.Bit, .UseInEditing)
                MssqlCommun.AddParamToCommand(objcommand, "UseInReport", SqlDbType.Bit, .UseInReport)

                objcommand.ExecuteNonQuery()

            End With


        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateGroupeMetadonnee'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateGroupeMetadonnee") & e.Message, e)

        Finally

            If Not (objcommand Is Nothing) Then objcommand.Dispose()

        End Try

    End Sub

    ''' <summary>
    '''   Deletes the specified MetadataGroupe object from the database.
    ''' </summary>
    ''' <param name="metadataGroupeID">       
    '''   The ID of the GroupeMetadonnee to delete.
    ''' </param>
    Sub DeleteGroupeMetadonnee(ByVal metadataGroupeID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.DeleteGroupeMetadonnee

        ' Removes only the group row itself; links in GED_GROUPEMODELEMETADONNEE are handled by
        ' DeleteAllModelsToGroup.
        Const sqlcmd As String = "DELETE FROM ged_groupeMetadonnee WHERE id = @groupeMetadataID"

        Dim objcommand As SqlCommand = Nothing
        Dim mustCloseTransaction As Boolean

        ' Opens a transaction only when the session has none and records that it did. The commit
        ' or rollback below then settles only a transaction this method owns, and inside a
        ' caller's transaction the caller keeps control.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            objcommand = MssqlCommun.CreateMssqlTextCommand(sqlcmd, Me.DataSourceConnection)
            Session.BindToTransaction(objcommand)

            MssqlCommun.AddParamToCommand(objcommand, "groupeMetadataID", SqlDbType.BigInt, metadataGroupeID)

            objcommand.ExecuteNonQuery()

            ' Committed only after ExecuteNonQuery succeeds, so a failed delete never reaches the
            ' commit.
            If mustCloseTransaction Then Me.Session.CommitTransaction()

        Catch e As Exception

            ' Rolled back only when the transaction was opened here; a caller's transaction is
            ' left for the caller to roll back.
            If mustCloseTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteGroupeMetadonnee'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteGroupeMetadonnee") & e.Message, e)

        Finally

            If Not (objcommand Is Nothing) Then objcommand.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Delete All Model associated To this Group
    ''' </summary>
    Private Sub DeleteAllModelsToGroup(idGroupe As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.DeleteAllModelsToGroup

        ' Removes every link row for the group and leaves the groups and models themselves in
        ' place; zero matching rows is not an error. The method is Private, so it is reachable
        ' only through the IMetadataGroupeDAL interface, and it opens no transaction of its own.
        Const sqlcmd As String = "DELETE FROM GED_GROUPEMODELEMETADONNEE WHERE IDGROUPE = @idGroupe"

        Dim objcommand As SqlCommand = Nothing


        Try

            objcommand = MssqlCommun.CreateMssqlTextCommand(sqlcmd, Me.DataSourceConnection)
            Session.BindToTransaction(objcommand)

            MssqlCommun.AddParamToCommand(objcommand, "idGroupe", SqlDbType.BigInt, idGroupe)

            objcommand.ExecuteNonQuery()


        Catch e As Exception


            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllModelsToGroup'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllModelsToGroup") & e.Message, e)

        Finally

            If Not (objcommand Is Nothing) Then objcommand.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Add the Model To the Group
    ''' </summary>
    ''' <param name="groupeMetadonneeID">the ID of the MetadataGroupe object to save.</param>
    ''' <param name="modeleMetadonneeID">the ID du modèle de la métadonée a ajouter au groupe</param>
    Sub AddModelToGroup(groupeMetadonneeID As Long, modeleMetadonneeID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataGroupeDAL.AddModelToGroup

        Dim objcommand As SqlCommand = Nothing
        Dim mustCloseTransaction As Boolean

        Try

            ' Same opt-in transaction pattern as DeleteGroupeMetadonnee, except that here the
            ' check sits inside the Try.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                mustCloseTransaction = True
                Me.Session.BeginTransaction()
            End If


            ' Inserts one link row that pairs the group id with the model id.
            objcommand = MssqlCommun.CreateMssqlTextCommand("INSERT INTO ged_groupeModeleMetadonnee (idGroupe, idModele) VALUES (@idGroupe, @idModele)", Me.DataSourceConnection)
            Session.BindToTransaction(objcommand)

            MssqlCommun.AddParamToCommand(objcommand, "idGroupe", SqlDbType.BigInt, groupeMetadonneeID)
            MssqlCommun.AddParamToCommand(objcommand, "idModele", SqlDbType.BigInt, modeleMetadonneeID)


            objcommand.ExecuteNonQuery()

            ' Committed only after the insert succeeds and only when this method opened the
            ' transaction.
            If mustCloseTransaction Then Me.Session.CommitTransaction()

        Catch e As Exception

            If mustCloseTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction AddModelToGroup'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddModelToGroup") & e.Message, e)

        Finally

            If Not (objcommand Is Nothing) Then objcommand.Dispose()

        End Try

    End Sub

#End Region
#Region "Other private methods..."

    ''' <summary>
    '''   Populates a GroupeMetadonnee object with the data reader result.
    ''' </summary>
    ''' <returns>       
    '''   A GroupeMetadonnee instance containing the data of the current record.
    ''' </returns>
    Private Function CreateGroupeMetadonneeFromDataReader(ByRef objReader As SqlDataReader) As GroupeMetadonnee

        ' Fresh object per row, so values never carry over between rows. A NULL column leaves the
        ' object's default for that property in place.
        Dim objMetadataGroupeInfo As New GroupeMetadonnee

        'Populate the information object with the data reader result
        With objReader

            ' id is read with GetInt64 and without an IsDBNull guard, so the column must be a
            ' non-null bigint; a NULL id would throw and end up as a DALException in the calling
            ' method.
            objMetadataGroupeInfo.Id = .GetInt64(0)

            ' Text columns pass through BaseDAL.EncodeString before reaching the object, in every
            ' read path, because they all share this mapper.
            If Not .IsDBNull(1) Then objMetadataGroupeInfo.Titre = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objMetadataGroupeInfo.Description = BaseDAL.EncodeString(.GetString(2))
            ' Date columns are read with GetDateTime, so creele and modifiele must be
            ' datetime-compatible columns.
            If Not .IsDBNull(3) Then objMetadataGroupeInfo.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objMetadataGroupeInfo.CreerPar = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objMetadataGroupeInfo.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then objMetadataGroupeInfo.ModifiePar = BaseDAL.EncodeString(.GetString(6))

            ' GetBoolean requires bit columns, and a NULL flag keeps the object's default value.
            If Not .IsDBNull(7) Then objMetadataGroupeInfo.UseInEditing = .GetBoolean(7)
            If Not .IsDBNull(8) Then objMetadataGroupeInfo.UseInReport = .GetBoolean(8)

        End With

        Return objMetadataGroupeInfo

    End Function

#End Region

End Class
