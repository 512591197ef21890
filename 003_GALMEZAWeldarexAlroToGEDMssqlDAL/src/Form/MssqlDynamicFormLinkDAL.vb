' Reads and writes rows of the CSP_DYNAMICFORMLINK table over the SQL Server connection held by
' the inherited Session, turning each row into a DynamicFormLink and back. Each query method
' builds a text command, binds it to the session's current transaction, adds parameters, runs it,
' and disposes the reader and command in a Finally block. Unexpected errors are logged and wrapped
' in DALException using the ERRORMESSAGE prefix. Row reads go through
' CreateDynamicFormLinkFromDataReader, which also loads the linked form template through the
' DynamicForm DAL built on the same session. Save chooses between UPDATE and INSERT by first
' counting rows with LinkExist, and starts and ends its own transaction only when the session has
' none open.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data.SqlClient

Namespace Form
    ''' <summary>
    ''' Classe métier d'accès aux données des liaisons vers les formulaires dynamiques
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MssqlDynamicFormLinkDAL
        Inherits BaseDAL
        Implements IDynamicFormLinkDAL

#Region " Attributes "

        ''' <summary>
        ''' Format for wrapped errors: {0} receives the failing method's label and the inner
        ''' exception message is appended after the colon. For example, String.Format(ERRORMESSAGE,
        ''' "[Get]") &amp; ex.Message gives "...execute the '[Get]' command on the Mssql data
        ''' source: " followed by that message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to " & _
                                               "execute the '{0}' command on the Mssql data source: "
        Private Const SQL_SELECT_LINK As String = "SELECT OBJECTID, OBJECTID_TEMPLATE, HTML,TITLEITEM," +
                                                                  " VALUEFIELDS, GENERATERESOLUTION, RESOFOLDERIDGD, TITLEITEM_2, HASPROPOSEDBY, HASSUPPORTEDBY, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP," +
                                                                  " TITRERTF, TITRERTF2" & _
                                                                  " FROM CSP_DYNAMICFORMLINK "
        Private Const SQL_INSERT_LINK As String = "INSERT INTO CSP_DYNAMICFORMLINK " +
                                                                    "(OBJECTID, OBJECTID_TEMPLATE, HTML,TITLEITEM," +
                                                                    " VALUEFIELDS, GENERATERESOLUTION, RESOFOLDERIDGD, TITLEITEM_2, HASPROPOSEDBY, HASSUPPORTEDBY, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP," +
                                                                    " TITRERTF, TITRERTF2)" & _
                                                                    " VALUES (@objectid, @objectid_template, @html,@titleitem, @valuefields, @generateresolution, @resofolderidgd, @titleitem_2, @hasproposedby, @hassupportedby, @includedetailformindiary, @codeclassidcsp, @titrertf, @titrertf2)"
        Private Const SQL_UPDATE_LINK As String = "UPDATE CSP_DYNAMICFORMLINK " +
                                                                      " SET HTML=@html,TITLEITEM=@titleitem, VALUEFIELDS=@valuefields, GENERATERESOLUTION=@generateresolution," +
                                                                      " RESOFOLDERIDGD=@resofolderidgd, TITLEITEM_2=@titleitem_2, HASPROPOSEDBY=@hasproposedby, HASSUPPORTEDBY=@hassupportedby, INCLUDEDETAILFORMINDIARY=@includedetailformindiary, CODECLASSIDCSP=@codeclassidcsp, TITRERTF=@titrertf, TITRERTF2=@titrertf2" & _
                                                                      " WHERE OBJECTID=@objectid"

        ''' <summary>
        ''' Columns are qualified with the table name so the join with OBJET cannot make them
        ''' ambiguous. The result still exposes plain column names, so the same by-name reads in
        ''' CreateDynamicFormLinkFromDataReader work for both selects. The inner join keeps only
        ''' links whose OBJECTID has a matching OBJET.ID, which is what lets GetAll filter on
        ''' OBJET.IDCONVENTION.
        ''' </summary>
        Private Const SQL_SELECT_ALL_LINK As String = "SELECT CSP_DYNAMICFORMLINK.OBJECTID, CSP_DYNAMICFORMLINK.OBJECTID_TEMPLATE, CSP_DYNAMICFORMLINK.HTML, CSP_DYNAMICFORMLINK.TITLEITEM, CSP_DYNAMICFORMLINK.VALUEFIELDS, CSP_DYNAMICFORMLINK.GENERATERESOLUTION, CSP_DYNAMICFORMLINK.RESOFOLDERIDGD, CSP_DYNAMICFORMLINK.TITLEITEM_2, CSP_DYNAMICFORMLINK.HASPROPOSEDBY, CSP_DYNAMICFORMLINK.HASSUPPORTEDBY, CSP_DYNAMICFORMLINK.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORMLINK.CODECLASSIDCSP, CSP_DYNAMICFORMLINK.TITRERTF, CSP_DYNAMICFORMLINK.TITRERTF2" & _
                                                                       " FROM CSP_DYNAMICFORMLINK INNER JOIN OBJET ON CSP_DYNAMICFORMLINK.OBJECTID = OBJET.ID"

#End Region

        ''' <summary>
        ''' Shared by all instances, so every DAL object writes to the one logger obtained when the
        ''' class is first used.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

#Region " Properties "

        ''' <summary>
        ''' Gets the connection to work on.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An SqlConnection object.</returns>
        ''' <remarks></remarks>
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' Commands are created on the session's connection cast to SqlConnection. CType
                ' throws InvalidCastException if the session holds any other kind of connection.
                Return CType(Session.Connection, SqlConnection)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes an identified entity.
        ''' </summary>
        ''' <param name="id">The entity's identifier.</param>
        ''' <returns>True if the delete has been operated, False otherwise.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------

        Public Function Delete(ByVal id As Long) As Boolean Implements Commun.DAL.IBaseDal(Of GED.Form.DynamicFormLink).Delete
            Throw New NotSupportedException("Delete")
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' create a complete dynamic form link from a datareader
        ''' </summary>
        ''' <param name="objReader">The data reader to create form from.</param>
        ''' <returns>A dynamic form link object.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function CreateDynamicFormLinkFromDataReader(ByRef objReader As SqlDataReader) As DynamicFormLink
            ' Columns that are NULL in the row are skipped below, so the matching properties keep
            ' whatever value a new DynamicFormLink starts with.
            Dim objDynamicFormLink As New DynamicFormLink

            ' The template lookup uses the same Session, so it runs on the same connection and
            ' inside the same transaction as the current read.
            Dim daoDynamicForm As IDynamicFormDAL = Factory.GetDAL(Session, "DynamicForm")

            With objReader
                ' A RecordInexistantException raised by any read below, such as the template
                ' lookup, is wrapped here in a DALException, so no partly filled link is
                ' returned to the caller.
                Try
                    ' GetOrdinal looks the column up by name and falls back to a case-insensitive
                    ' match, so "Objectid" finds OBJECTID.
                    objDynamicFormLink.Id = .GetInt64(.GetOrdinal("Objectid"))
                    ' IdObjet is set to the same OBJECTID value because Save uses IdObjet, not Id,
                    ' as the key for both the existence check and the UPDATE/INSERT.
                    objDynamicFormLink.IdObjet = objDynamicFormLink.Id
                    If Not .IsDBNull(.GetOrdinal("HTML")) Then objDynamicFormLink.HTML = .GetString(.GetOrdinal("HTML"))
                    ' The two title columns are passed through EncodeString before they are
                    ' stored, while HTML, VALUEFIELDS and the RTF titles are stored exactly as
                    ' read.
                    If Not .IsDBNull(.GetOrdinal("TITLEITEM")) Then objDynamicFormLink.TitleItem = EncodeString(.GetString(.GetOrdinal("TITLEITEM")))
                    If Not .IsDBNull(.GetOrdinal("VALUEFIELDS")) Then
                        objDynamicFormLink.Valuefields = .GetString(.GetOrdinal("VALUEFIELDS"))
                        m_logger.Debug("Valeur des champs du formulaire ( " + objDynamicFormLink.TitleItem + " ) après la lecture dans la BD dans la fonction CreateDynamicFormLinkFromDataReader de MssqlDynamicFormLinkDAL : " + objDynamicFormLink.Valuefields)
                    End If
                    ' The flag columns are read as strings and turned into Booleans by
                    ' SetBooleanFromChar. Save writes them back through GetCharFromBoolean, so the
                    ' property and column stay a matching pair on the round trip.
                    If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then objDynamicFormLink.GenerateNoResolution = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))

                    ' Loads the full template with its children through the DynamicForm DAL's
                    ' Get(id, True). A template id with no matching record raises
                    ' RecordInexistantException, which the Catch below turns into a DALException.
                    If Not .IsDBNull(.GetOrdinal("OBJECTID_TEMPLATE")) Then objDynamicFormLink.DynamicFormTemplate = daoDynamicForm.Get(.GetInt64(.GetOrdinal("OBJECTID_TEMPLATE")), True)

                    ' The reference ids are read as 64-bit integers. Save writes a value of 0 back
                    ' as NULL, so NULL and 0 mean the same thing across a save and a reload.
                    If Not .IsDBNull(.GetOrdinal("RESOFOLDERIDGD")) Then objDynamicFormLink.ResoFolderIdGD = .GetInt64(.GetOrdinal("RESOFOLDERIDGD"))
                    If Not .IsDBNull(.GetOrdinal("TITLEITEM_2")) Then objDynamicFormLink.TitleItem2 = EncodeString(.GetString(.GetOrdinal("TITLEITEM_2")))
                    If Not .IsDBNull(.GetOrdinal("HASPROPOSEDBY")) Then objDynamicFormLink.HasProposedBy = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HASPROPOSEDBY"))))
                    If Not .IsDBNull(.GetOrdinal("HASSUPPORTEDBY")) Then objDynamicFormLink.HasSupportedBy = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HASSUPPORTEDBY"))))
                    If Not .IsDBNull(.GetOrdinal("INCLUDEDETAILFORMINDIARY")) Then objDynamicFormLink.IncludeDetailFormInDiary = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("INCLUDEDETAILFORMINDIARY"))))

                    If Not .IsDBNull(.GetOrdinal("CODECLASSIDCSP")) Then objDynamicFormLink.CodeClassIdCSP = .GetInt64(.GetOrdinal("CODECLASSIDCSP"))

                    ' The RTF titles are stored exactly as read. Save passes them to the command
                    ' without converting empty strings to NULL.
                    If Not .IsDBNull(.GetOrdinal("TITRERTF")) Then objDynamicFormLink.TitreRTF = .GetString(.GetOrdinal("TITRERTF"))
                    If Not .IsDBNull(.GetOrdinal("TITRERTF2")) Then objDynamicFormLink.TitreRTF2 = .GetString(.GetOrdinal("TITRERTF2"))

                Catch ex As RecordInexistantException
                    Throw New DALException(String.Format(ERRORMESSAGE, "CreateDynamicFormLinkFromDataReader") & ex.Message, ex)
                End Try
            End With

            ' Only reached when every read succeeded. The reader is left on the current row, and
            ' the caller decides whether to call Read again.
            Return objDynamicFormLink

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a complete dynamic form link from the data source.
        ''' </summary>
        ''' <param name="id">The dynamic form link ID.</param>
        ''' <returns>A dynamic form link object.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function [Get](ByVal id As Long) As DynamicFormLink Implements IBaseDal(Of DynamicFormLink).Get
            ' The new instance is never returned when no row matches, because that case throws. It
            ' is returned only if the row read replaces it.
            Dim form As DynamicFormLink = New DynamicFormLink()
            ' Filters on the link's own OBJECTID, so at most one row is expected. Only the first
            ' row read is used.
            Dim sqlQuery As String = SQL_SELECT_LINK & " WHERE OBJECTID = @objectid"
            Dim reader As SqlDataReader = Nothing
            Dim command As SqlCommand = Nothing

            Try
                ' Spécification de la commande
                command = CreateMssqlTextCommand(sqlQuery, DataSourceConnection)
                ' Enlists the command in the session's open transaction, if any, so reads see rows
                ' written earlier in the same transaction by Save.
                Session.BindToTransaction(command)

                AddParamToCommand(command, "objectid", SqlDbType.BigInt, id)
                reader = command.ExecuteReader()
                If reader.Read() Then
                    form = CreateDynamicFormLinkFromDataReader(reader)
                Else
                    ' An id that matches no row is reported as RecordInexistantException instead
                    ' of an empty object. For example, Get(42) on an empty table throws with the
                    ' message ending "ID #42".
                    Throw New RecordInexistantException( _
                          "There is no record in the data source that corresponds to dynanmic form link ID #" & CStr(id))
                End If

            Catch ex As RecordInexistantException
                ' Passed up unchanged and not logged, so callers can tell a missing row apart from
                ' a data-source failure.
                Throw
            Catch ex As DALException
                ' Reaches here when CreateDynamicFormLinkFromDataReader has already wrapped an
                ' error. It is logged and rethrown as is, so it is not wrapped a second time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' Any other error, such as a SQL or cast failure, is logged and wrapped with the
                ' "[Get]" label. The original is kept as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' Closes the reader before disposing the command. This runs on both the success
                ' path and the throwing path, so the connection is left free for the next command
                ' on the session.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not command Is Nothing Then command.Dispose()
            End Try

            Return form
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a list of dynamic form link from the data source.
        ''' </summary>
        ''' <param name="typeSearch">The type of search to operate.</param>
        ''' <param name="textSearch">The string to use to search through the data source.</param>
        ''' <param name="loadAllInfos">Indicate if all child informations must be loaded.</param>
        ''' <param name="idConvention">Convention's ID.</param>
        ''' <returns>A list of dynamic form link objects.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, _
                                ByVal loadAllInfos As Boolean, ByVal idConvention As Long) As SortableBindingList(Of DynamicFormLink) Implements IBaseDal(Of DynamicFormLink).GetAll
            ' Stays empty and is still returned when the convention has no links.
            Dim forms As New SortableBindingList(Of DynamicFormLink)
            ' The convention filter goes through the OBJET join; the link table itself is matched
            ' only on OBJECTID = OBJET.ID.
            Dim sqlQuery As String = SQL_SELECT_ALL_LINK & " WHERE " & _
                                     " OBJET.IDCONVENTION= @idconvention"
            Dim reader As SqlDataReader = Nothing
            Dim command As SqlCommand = Nothing

            Try
                ' Spécification de la commande
                command = CreateMssqlTextCommand(sqlQuery, DataSourceConnection)
                Session.BindToTransaction(command)

                AddParamToCommand(command, "idconvention", SqlDbType.BigInt, idConvention)
                reader = command.ExecuteReader()
                ' Builds one DynamicFormLink per row. Each one also runs a template lookup, so a
                ' convention with N links issues N extra template reads during this loop.
                While reader.Read()
                    forms.Add(CreateDynamicFormLinkFromDataReader(reader))
                End While

            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[GetAll]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[GetAll]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[GetAll]") & ex.Message, ex)
            Finally
                ' Same cleanup order as Get: close the open reader first, then dispose the
                ' command.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not command Is Nothing Then command.Dispose()
            End Try

            Return forms
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a complete dynamic form link from the data source.
        ''' </summary>
        ''' <param name="id">The dynamic form link ID.</param>
        ''' <param name="loadAllChild">Indicate if all child informations must be loaded.</param>
        ''' <returns>A dynamic form link object.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As DynamicFormLink Implements IBaseDal(Of DynamicFormLink).Get
            ' Delegates to the single-argument Get, so it returns the same fully loaded link,
            ' template included, and throws the same exceptions.
            Return [Get](id)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a list of all existing dynamic form link.
        ''' </summary>
        ''' <param name="idConvention">Convention's ID.</param>
        ''' <returns>A list of dynamic form link objects.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of DynamicFormLink) Implements IDynamicFormLinkDAL.GetAll
            ' Convenience overload that forwards to the four-argument GetAll with no search type
            ' or text. The convention id alone selects the rows.
            Return GetAll(Nothing, Nothing, True, idConvention)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a list of dynamic form link from the data source.
        ''' </summary>
        ''' <param name="idConvention">Convention's ID.</param>
        ''' <param name="loadAllChild">Indicate if all child informations must be loaded.</param>
        ''' <returns>A list of dynamic form link objects.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of DynamicFormLink) Implements IDynamicFormLinkDAL.GetAll
            ' Forwards to the four-argument GetAll with the caller's loadAllChild flag, while the
            ' convention id still selects the rows.
            Return GetAll(Nothing, Nothing, loadAllChild, idConvention)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retreives a list of dynamic form link from the data source.
        ''' </summary>
        ''' <param name="typeSearch">The type of search to operate.</param>
        ''' <param name="textSearch">The string to use to search through the data source.</param>
        ''' <param name="idConvention">Convention's ID.</param>
        ''' <returns>A list of dynamic form link objects.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of DynamicFormLink) Implements IDynamicFormLinkDAL.GetAll
            ' Forwards the search arguments to the four-argument GetAll with loadAllInfos set to
            ' True.
            Return GetAll(typeSearch, textSearch, True, idConvention)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Check if a link exist with the specified link ID.
        ''' </summary>
        ''' <param name="id">Link' ID.</param>
        ''' <returns>True if link exist, false otherwise.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function LinkExist(ByVal id As Long) As Boolean
            ' Used by Save to choose between UPDATE and INSERT. It is bound to the same
            ' transaction, so it sees a row inserted earlier in that transaction.
            Dim command As SqlCommand = Nothing

            Try
                ' Spécification de la commande
                command = CreateMssqlTextCommand("SELECT COUNT(*) FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = @objectid", DataSourceConnection)
                Session.BindToTransaction(command)

                AddParamToCommand(command, "objectid", SqlDbType.BigInt, id)
                ' COUNT(*) always returns one row, so ExecuteScalar does not return Nothing here.
                ' A count of 0 means the link must be inserted; 1 or more means it must be
                ' updated.
                Return CLng(command.ExecuteScalar()) > 0

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'LinkExist'", ex)
                ' Any failure is wrapped with the "LinkExist" label. Inside Save this lands in
                ' Save's own Catch and is wrapped again with the "SaveLink" label.
                Throw New DALException(String.Format(ERRORMESSAGE, "LinkExist") & ex.Message, ex)
            Finally
                If Not command Is Nothing Then command.Dispose()
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates or updates a dynamic form link in the data source.
        ''' </summary>
        ''' <param name="entity">The dynamic form link object to persist.</param>
        ''' <returns>The saved dynamic form link object.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function Save(ByVal entity As DynamicFormLink) As DynamicFormLink Implements IBaseDal(Of DynamicFormLink).Save
            ' The command is assigned in whichever branch runs, so the Finally block disposes the
            ' UPDATE or the INSERT command.
            Dim command As SqlCommand = Nothing
            ' True only when this call opened the transaction. It decides whether this method, or
            ' the caller, commits or rolls back.
            Dim myTransaction As Boolean

            ' When the caller already has a transaction open, the save joins it and leaves commit
            ' or rollback to the caller. Otherwise the existence check and the write run in a
            ' transaction owned by this call.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                myTransaction = True
                Session.BeginTransaction()
            End If
            Try
                With entity
                    ' Existence is checked on IdObjet. For example, an entity with IdObjet 42
                    ' updates the row with OBJECTID 42 if one exists, and inserts a new row with
                    ' OBJECTID 42 if not.
                    If LinkExist(entity.IdObjet) Then
                        'Update
                        command = CreateMssqlTextCommand(SQL_UPDATE_LINK, DataSourceConnection)
                        Session.BindToTransaction(command)

                        ' Empty or Nothing text values are written as SQL NULL, so they come back
                        ' from CreateDynamicFormLinkFromDataReader as unset properties rather than
                        ' empty strings.
                        If String.IsNullOrEmpty(.HTML) Then
                            AddParamToCommand(command, "html", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "html", SqlDbType.VarChar, .HTML)
                        End If

                        If String.IsNullOrEmpty(.TitleItem) Then
                            AddParamToCommand(command, "titleitem", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "titleitem", SqlDbType.VarChar, .TitleItem)
                        End If

                        If String.IsNullOrEmpty(.Valuefields) Then
                            AddParamToCommand(command, "valuefields", SqlDbType.VarChar, DBNull.Value)
                        Else
                            m_logger.Debug("Valeur des champs du formulaire ( " + .TitleItem + ") lors de l'enregistrement dans la BD dans la fonction Save de MssqlDynamicFormLinkDAL : " + .Valuefields)

                            AddParamToCommand(command, "valuefields", SqlDbType.VarChar, .Valuefields)
                        End If

                        ' Boolean flags are always written, never NULL, using GetCharFromBoolean,
                        ' the counterpart of the SetBooleanFromChar call used when reading.
                        AddParamToCommand(command, "generateresolution", SqlDbType.Char, GetCharFromBoolean(.GenerateNoResolution))


                        ' 0 is treated as "no folder" and stored as NULL. Any other value, for
                        ' example 15, is written as is.
                        If .ResoFolderIdGD = 0 Then
                            AddParamToCommand(command, "resofolderidgd", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(command, "resofolderidgd", SqlDbType.BigInt, .ResoFolderIdGD)
                        End If

                        If String.IsNullOrEmpty(.TitleItem2) Then
                            AddParamToCommand(command, "titleitem_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "titleitem_2", SqlDbType.VarChar, .TitleItem2)
                        End If

                        AddParamToCommand(command, "hasproposedby", SqlDbType.Char, GetCharFromBoolean(.HasProposedBy))
                        AddParamToCommand(command, "hassupportedby", SqlDbType.Char, GetCharFromBoolean(.HasSupportedBy))
                        AddParamToCommand(command, "includedetailformindiary", SqlDbType.Char, GetCharFromBoolean(.IncludeDetailFormInDiary))

                        ' Same rule as the folder id: 0 becomes NULL, and any non-zero class id is
                        ' stored.
                        If .CodeClassIdCSP = 0 Then
                            AddParamToCommand(command, "codeclassidcsp", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(command, "codeclassidcsp", SqlDbType.BigInt, .CodeClassIdCSP)
                        End If

                        ' The RTF titles are passed through without the empty-to-NULL check the
                        ' other text fields get.
                        AddParamToCommand(command, "titrertf", SqlDbType.VarChar, .TitreRTF)
                        AddParamToCommand(command, "titrertf2", SqlDbType.VarChar, .TitreRTF2)
                        ' Bound last because it appears only in the WHERE clause of
                        ' SQL_UPDATE_LINK. Parameters are matched by name, so their order here
                        ' does not affect the statement.
                        AddParamToCommand(command, "objectid", SqlDbType.BigInt, .IdObjet)

                        command.ExecuteNonQuery()
                    Else
                        'Insert
                        command = CreateMssqlTextCommand(SQL_INSERT_LINK, DataSourceConnection)
                        Session.BindToTransaction(command)

                        AddParamToCommand(command, "objectid", SqlDbType.BigInt, .IdObjet)
                        ' Read only on insert. An entity with no DynamicFormTemplate fails here
                        ' with a NullReferenceException, which the Catch rolls back (when this
                        ' call owns the transaction) and wraps in DALException.
                        AddParamToCommand(command, "objectid_template", SqlDbType.BigInt, .DynamicFormTemplate.Id)

                        If String.IsNullOrEmpty(.HTML) Then
                            AddParamToCommand(command, "html", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "html", SqlDbType.VarChar, .HTML)
                        End If


                        If String.IsNullOrEmpty(.TitleItem) Then
                            AddParamToCommand(command, "titleitem", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "titleitem", SqlDbType.VarChar, .TitleItem)
                        End If

                        If String.IsNullOrEmpty(.Valuefields) Then
                            AddParamToCommand(command, "valuefields", SqlDbType.VarChar, DBNull.Value)
                        Else
                            m_logger.Debug("Valeur des champs du formulaire ( " + .TitleItem + ") lors de l'enregistrement dans la BD dans la fonction Save de MssqlDynamicFormLinkDAL : " + .Valuefields)
                            AddParamToCommand(command, "valuefields", SqlDbType.VarChar, .Valuefields)
                        End If

                        AddParamToCommand(command, "generateresolution", SqlDbType.Char, GetCharFromBoolean(.GenerateNoResolution))

                        If .ResoFolderIdGD = 0 Then
                            AddParamToCommand(command, "resofolderidgd", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(command, "resofolderidgd", SqlDbType.BigInt, .ResoFolderIdGD)
                        End If

                        If String.IsNullOrEmpty(.TitleItem2) Then
                            AddParamToCommand(command, "titleitem_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(command, "titleitem_2", SqlDbType.VarChar, .TitleItem2)
                        End If

                        AddParamToCommand(command, "hasproposedby", SqlDbType.Char, GetCharFromBoolean(.HasProposedBy))
                        AddParamToCommand(command, "hassupportedby", SqlDbType.Char, GetCharFromBoolean(.HasSupportedBy))
                        AddParamToCommand(command, "includedetailformindiary", SqlDbType.Char, GetCharFromBoolean(.IncludeDetailFormInDiary))

                        If .CodeClassIdCSP = 0 Then
                            AddParamToCommand(command, "codeclassidcsp", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(command, "codeclassidcsp", SqlDbType.BigInt, .CodeClassIdCSP)
                        End If

                        AddParamToCommand(command, "titrertf", SqlDbType.VarChar, .TitreRTF)
                        AddParamToCommand(command, "titrertf2", SqlDbType.VarChar, .TitreRTF2)

                        command.ExecuteNonQuery()
                    End If
                End With
                ' Commits only a transaction this call began. With a caller-owned transaction,
                ' nothing is made final here.
                If myTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                ' Rolls back only its own transaction. A caller-owned transaction is left for the
                ' caller to handle after the DALException arrives.
                If myTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction SaveLink'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveLink") & ex.Message, ex)
            Finally
                If Not command Is Nothing Then command.Dispose()
            End Try
            ' Returns the same instance it received, unchanged, since the keys come from the
            ' entity and no value is read back from the database.
            Return entity
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Indique si le formulaire lié génère une résolution
        ''' </summary>
        ''' <param name="idObject"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsGenerateResolutionForm(ByVal idObject As Long) As Boolean Implements IDynamicFormLinkDAL.IsGenerateResolutionForm
            ' Starts as True, so both an unknown object id and a NULL GENERATERESOLUTION column
            ' report True.
            Dim result As Boolean = True
            Dim dr As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing
            Try
                ' Declared Private yet implementing IDynamicFormLinkDAL.IsGenerateResolutionForm,
                ' so it can be called only through the interface.
                cmd = CreateMssqlTextCommand("SELECT GENERATERESOLUTION FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = @objectid", DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, idObject)

                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    With dr
                        If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then
                            ' Uses the same EncodeString and SetBooleanFromChar conversion as
                            ' CreateDynamicFormLinkFromDataReader, so it agrees with the
                            ' GenerateNoResolution value a full load would give.
                            result = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))
                        End If
                    End With
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'IsGenerateResolutionForm'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "IsGenerateResolutionForm") & ex.Message, ex)
            Finally
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
            Return result
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retourne l'identifiant du gabarit du formulaire lié
        ''' </summary>
        ''' <param name="idObject"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetIDTemplate(ByVal idObject As Long) As Long Implements IDynamicFormLinkDAL.GetIDTemplate
            ' Left at its default of 0 when no row matches, so 0 is the answer for an unknown
            ' object id.
            Dim idTemplate As Long
            Dim dr As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = CreateMssqlTextCommand("SELECT OBJECTID_TEMPLATE FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = @objectid", DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, idObject)

                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    ' Reads the single selected column by position. A NULL OBJECTID_TEMPLATE makes
                    ' GetInt64 throw, and the Catch below wraps that in DALException instead of
                    ' returning 0.
                    idTemplate = dr.GetInt64(0)
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetIDTemplate'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetIDTemplate") & ex.Message, ex)
            Finally
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
            Return idTemplate
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Indique si le type de formulaire est ProposePar ou AppuyePar
        ''' </summary>
        ''' <param name="code"></param>
        ''' <param name="idObject"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsDynamicFormLinkPresent(ByVal code As String, ByVal idObject As Long) As Boolean Implements IDynamicFormLinkDAL.IsDynamicFormLinkPresent
            Dim cmd As SqlCommand = Nothing
            ' The trailing space lets an "and ..." condition be appended directly. For code
            ' "ProposePar" and id 42 the query becomes "... where objectid = @idObject and
            ' hasproposedby = 1" with 42 bound to @idObject.
            Dim requete As String = "select count(*) from csp_dynamicformlink where objectid = @idObject "

            ' Only these two codes add a flag condition. Any other code, including Nothing, leaves
            ' the plain existence count, so the result is True whenever a link row exists.
            If code = "ProposePar" Then
                requete = requete & "and hasproposedby = 1"
            ElseIf code = "AppuyePar" Then
                requete = requete & "and hassupportedby = 1"
            End If

            Try
                cmd = CreateMssqlTextCommand(requete, DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "idObject", SqlDbType.BigInt, idObject)
                ' COUNT(*) returns one row, so the scalar can be converted to Long. The result is
                ' True when at least one matching row exists.
                Return CType(cmd.ExecuteScalar, Long) > 0

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormLinkPresent'", ex)
                ' Wrapped with the "IsDynamicFormLinkPresent" label and logged. The command is
                ' disposed in the Finally block whether the count succeeds or not.
                Throw New DALException(String.Format(ERRORMESSAGE, "IsDynamicFormLinkPresent") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        End Function

#End Region

    End Class

End Namespace
