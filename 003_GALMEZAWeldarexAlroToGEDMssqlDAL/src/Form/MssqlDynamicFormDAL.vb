' Reads and writes dynamic form records in CSP_DYNAMICFORM on SQL Server, using the connection and
' transaction held by the inherited Session. Get and the GetAll overloads run a select that joins
' OBJET, CALENDRIER, CODECLASSIFICATION and CSP_TRUSTMODEL, and pass each row to
' CreateDynamicFormFromDataReader. That method can also load the form's controls through
' MssqlDynamicFormControlDAL. Save and Delete open a transaction only when the session has none,
' so they can join a caller's unit of work. Save chooses INSERT or UPDATE from IdOriginal and then
' saves the controls in the same transaction. Failures are logged and rethrown as DALException,
' except a missing record in Get, which surfaces as RecordInexistantException.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient

Namespace Form
    ''' <summary>
    ''' Inherits Session from BaseDAL and works only with SqlClient types, so the session's
    ''' connection must be a SqlConnection for any member to run.
    ''' </summary>
    Public Class MssqlDynamicFormDAL : Inherits BaseDAL : Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IDynamicFormDAL

#Region "Constantes"
        ''' <summary>
        ''' Prefix for wrapped exception messages. {0} receives the operation name, and the inner
        ''' exception's Message is appended after the trailing colon, e.g. 'Delete' gives
        ''' "...execute the 'Delete' command on the Mssql data source: " followed by that message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
        ''' <summary>
        ''' Touches only CSP_DYNAMICFORM. Rows in OBJET or in the controls table that share this id
        ''' are not deleted by this statement.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_DYNAMICFORM WHERE OBJECTID = @objectid"
        ''' <summary>
        ''' OBJECTID is supplied by the caller, not generated, so the form row shares its id with
        ''' the OBJET row it joins to on reads. There are fourteen columns and fourteen parameters,
        ''' matched by name.
        ''' </summary>
        Private Const SQL_INSERT As String = "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TRUSTMODELID, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITLEITEM, GENERATERESOLUTION, REPLACETITLEBYFORM, RESOFOLDERIDGD, TITLEITEM_2, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP, HIDEFORM) VALUES " &
                                                           "(@objectid, @trustmodelid, @creele, @creepar, @modifiele, @modifiepar, @titleitem, @generateresolution, @replacetitlebyform, @resofolderidgd, @titleitem_2, @includedetailformindiary, @codeclassidcsp, @hideform)"
        ''' <summary>
        ''' Leaves CREELE and CREEPAR alone, so the creation stamp survives every update. If no row
        ''' has this OBJECTID, nothing is changed and no error is raised.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_DYNAMICFORM SET TRUSTMODELID=@trustmodelid, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, TITLEITEM=@titleitem, GENERATERESOLUTION=@generateresolution, REPLACETITLEBYFORM=@replacetitlebyform, RESOFOLDERIDGD=@resofolderidgd, TITLEITEM_2=@titleitem_2, INCLUDEDETAILFORMINDIARY=@includedetailformindiary, CODECLASSIDCSP=@codeclassidcsp, HIDEFORM=@hideform WHERE OBJECTID = @objectid "

        ''' <summary>
        ''' Base query for GetAll, which appends its own WHERE clause. Get builds the same text
        ''' inline with its filter, so a column change here must be repeated there. The INNER JOINs
        ''' drop a form that has no OBJET or no CALENDRIER row, and yield one row per matching
        ''' CALENDRIER row. The LEFT JOIN keeps forms without a trust model and leaves TITREMODELE
        ''' null for them.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT    CSP_DYNAMICFORM.OBJECTID, CSP_DYNAMICFORM.TRUSTMODELID, CSP_DYNAMICFORM.CREELE, CSP_DYNAMICFORM.CREEPAR," &
                                                        "    CSP_DYNAMICFORM.MODIFIELE, CSP_DYNAMICFORM.MODIFIEPAR, CSP_DYNAMICFORM.TITLEITEM, CSP_DYNAMICFORM.GENERATERESOLUTION, CSP_DYNAMICFORM.REPLACETITLEBYFORM," &
                                                        " CSP_DYNAMICFORM.RESOFOLDERIDGD, CSP_DYNAMICFORM.TITLEITEM_2, CSP_DYNAMICFORM.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORM.CODECLASSIDCSP, CSP_DYNAMICFORM.HIDEFORM," &
                                                        "    OBJET.TITRE AS OBJECTTITLE," &
                                                        "    CODECLASSIFICATION.ID as IDCODECLASS, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE AS TITRECODE," &
                                                        "    CSP_TRUSTMODEL.MODELTITLE AS TITREMODELE" &
                                                    " from CSP_DYNAMICFORM INNER JOIN OBJET ON CSP_DYNAMICFORM.OBJECTID = OBJET.ID" &
                                                        " INNER JOIN CALENDRIER ON CALENDRIER.IDOBJET = CSP_DYNAMICFORM.OBJECTID" &
                                                        " INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" &
                                                        " LEFT OUTER JOIN CSP_TRUSTMODEL ON CSP_DYNAMICFORM.TRUSTMODELID = CSP_TRUSTMODEL.IDMODEL"

#End Region

        ''' <summary>
        ''' Shared by all instances; each catch block in this class logs here before rethrowing.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Propriétés"
        ''' <summary>
        ''' CType on the session's connection throws InvalidCastException if it is not a
        ''' SqlConnection. Every command in this class is created on this connection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection As SqlConnection
            Get
                Return CType(Me.Session.Connection, SqlConnection)
            End Get
        End Property
#End Region

#Region "Méthodes Pubics"

        ''' <summary>
        ''' Returns True whenever the statement executes without error, including when no row
        ''' matched, because the affected row count is ignored. A local transaction is opened only
        ''' when the session has none; otherwise the caller's transaction governs commit and
        ''' rollback.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements Ged.DAL.Form.IDynamicFormDAL.Delete
            Dim local_transaction As Boolean, local_command As SqlClient.SqlCommand = Nothing
            'Démarre une transaction local si nécessaire uniquement
            If (Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
                local_transaction = True
                Me.Session.BeginTransaction()
            End If


            Try
                local_command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
                ' Binding puts the command inside the session's transaction, whether it was opened
                ' locally or inherited from the caller.
                Me.Session.BindToTransaction(local_command)

                'Assigne les paramètres
                MssqlCommun.AddParamToCommand(local_command, "objectid", SqlDbType.BigInt, id)

                local_command.ExecuteNonQuery()

                If (local_transaction) Then
                    ' Commits only what this call opened; an outer transaction stays open for its
                    ' owner.
                    Me.Session.CommitTransaction()
                End If
                Return True
            Catch local_exp As Exception
                If (local_transaction) Then
                    ' Rollback is likewise limited to a local transaction. Under an outer
                    ' transaction, the caller receives the DALException and decides what to do.
                    Me.Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", local_exp)
                ' Wrapping keeps the original exception as InnerException and adds its message to
                ' the text.
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") & local_exp.Message, local_exp)
            Finally
                ' local_command is still Nothing if command creation itself failed, hence the
                ' check.
                If Not local_command Is Nothing Then
                    local_command.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Maps the current row to a DynamicForm. The reader must already be positioned by Read and
        ''' is not advanced here. Columns are looked up by name, and each NULL column leaves its
        ''' property untouched.
        ''' </summary>
        Private Function CreateDynamicFormFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean) As Ged.Form.DynamicForm
            Dim result As New Ged.Form.DynamicForm

            With objReader
                result.Id = .GetInt64(.GetOrdinal("Objectid"))
                ' Setting IdOriginal equal to Id marks the object as already stored, so a later
                ' Save takes the UPDATE branch instead of INSERT.
                result.IdOriginal = result.Id

                If Not .IsDBNull(.GetOrdinal("Creele")) Then result.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then result.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then result.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then result.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))

                If Not .IsDBNull(.GetOrdinal("OBJECTTITLE")) Then result.TitleModelForm = BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJECTTITLE")))

                If Not .IsDBNull(.GetOrdinal("IDCODECLASS")) Then result.IdCodeClass = .GetInt64(.GetOrdinal("IDCODECLASS"))
                If Not .IsDBNull(.GetOrdinal("TRUSTMODELID")) Then result.IdTrustModel = .GetInt64(.GetOrdinal("TRUSTMODELID"))
                If Not .IsDBNull(.GetOrdinal("TITREMODELE")) Then result.ModelTitle = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITREMODELE")))

                If Not .IsDBNull(.GetOrdinal("TITLEITEM")) Then result.TitleItem = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITLEITEM")))
                ' The GENERATERESOLUTION column feeds GenerateNoResolution, and Save writes that
                ' same property back to the same column, so the value round-trips as stored.
                If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then result.GenerateNoResolution = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))
                If Not .IsDBNull(.GetOrdinal("REPLACETITLEBYFORM")) Then result.ReplaceSectionTitleByForm = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("REPLACETITLEBYFORM"))))
                If Not .IsDBNull(.GetOrdinal("RESOFOLDERIDGD")) Then result.ResoFolderIdGD = .GetInt64(.GetOrdinal("RESOFOLDERIDGD"))
                If Not .IsDBNull(.GetOrdinal("TITLEITEM_2")) Then result.TitleItem2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITLEITEM_2")))
                If Not .IsDBNull(.GetOrdinal("INCLUDEDETAILFORMINDIARY")) Then result.IncludeDetailFormInDiary = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("INCLUDEDETAILFORMINDIARY"))))
                If Not .IsDBNull(.GetOrdinal("CODECLASSIDCSP")) Then result.CodeClassIdCSP = .GetInt64(.GetOrdinal("CODECLASSIDCSP"))
                If Not .IsDBNull(.GetOrdinal("HIDEFORM")) Then result.HideForm = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("HIDEFORM"))))

                ' A temporary CodeClassification is filled from CODE and TITRECODE only to obtain
                ' CodeFormat. When both columns are NULL, the three properties receive whatever an
                ' unfilled instance yields.
                Dim CodeClass As New CodeClassification
                If Not .IsDBNull(.GetOrdinal("CODE")) Then CodeClass.Code = BaseDAL.EncodeString(.GetString(.GetOrdinal("CODE")))
                If Not .IsDBNull(.GetOrdinal("TITRECODE")) Then CodeClass.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITRECODE")))
                result.CodeClassification = CodeClass.CodeFormat
                result.Code = CodeClass.Code
                result.CodeTitle = CodeClass.Titre

            End With

            ' With loadAllInfos, the controls are read by a second DAL that shares this Session,
            ' so they use the same connection and transaction. This adds a control lookup for
            ' every form mapped, which counts in large GetAll results.
            If (loadAllInfos) Then
                'Chargement des controles associés au formulaire
                Dim _dalControls As MssqlDynamicFormControlDAL = New MssqlDynamicFormControlDAL(Me.Session)
                result.Controls = _dalControls.GetAll(result.Id)

            End If

            Return result
        End Function


        ''' <summary>
        ''' Loads one form by id, optionally with its controls. Zero rows raise
        ''' RecordInexistantException, and a DALException from the mapping or control load is logged
        ''' and rethrown unchanged. Any other exception is wrapped. When the joins yield several
        ''' rows, only the first is read.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllInfos As Boolean) As Ged.Form.DynamicForm Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IDynamicFormDAL.Get
            ' This initial instance is replaced on success, and every other path throws, so it is
            ' never returned unfilled.
            Dim result As New Ged.Form.DynamicForm
            Dim local_sqlText As String

            ' Same text as SQL_SELECT plus the id filter.
            local_sqlText = "SELECT    CSP_DYNAMICFORM.OBJECTID, CSP_DYNAMICFORM.TRUSTMODELID, CSP_DYNAMICFORM.CREELE, CSP_DYNAMICFORM.CREEPAR," &
                                            "    CSP_DYNAMICFORM.MODIFIELE, CSP_DYNAMICFORM.MODIFIEPAR, CSP_DYNAMICFORM.TITLEITEM, CSP_DYNAMICFORM.GENERATERESOLUTION, CSP_DYNAMICFORM.REPLACETITLEBYFORM," &
                                            " CSP_DYNAMICFORM.RESOFOLDERIDGD, CSP_DYNAMICFORM.TITLEITEM_2, CSP_DYNAMICFORM.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORM.CODECLASSIDCSP, CSP_DYNAMICFORM.HIDEFORM," &
                                            "    OBJET.TITRE AS OBJECTTITLE," &
                                            "    CODECLASSIFICATION.ID as IDCODECLASS, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE AS TITRECODE," &
                                            "    CSP_TRUSTMODEL.MODELTITLE AS TITREMODELE" &
                                    " from CSP_DYNAMICFORM INNER JOIN OBJET ON CSP_DYNAMICFORM.OBJECTID = OBJET.ID" &
                                            " INNER JOIN CALENDRIER ON CALENDRIER.IDOBJET = CSP_DYNAMICFORM.OBJECTID" &
                                            " INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" &
                                            " LEFT OUTER JOIN CSP_TRUSTMODEL ON CSP_DYNAMICFORM.TRUSTMODELID = CSP_TRUSTMODEL.IDMODEL" &
                                            " WHERE OBJECTID = @objectid"

            Dim local_reader As SqlDataReader = Nothing
            Dim local_command As SqlClient.SqlCommand = Nothing
            Try
                local_command = MssqlCommun.CreateMssqlTextCommand(local_sqlText, Me.DataSourceConnection)
                Me.Session.BindToTransaction(local_command)
                MssqlCommun.AddParamToCommand(local_command, "objectid", SqlDbType.BigInt, id)

                local_reader = local_command.ExecuteReader()

                ' Read returning False means the id is absent or was filtered out by the INNER
                ' JOINs; both cases are reported as a missing record.
                If (Not local_reader.Read()) Then
                    Throw New Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to dynanmic form ID #" & id)
                Else
                    result = Me.CreateDynamicFormFromDataReader(local_reader, loadAllInfos)
                End If


            Catch ex As Commun.DAL.RecordInexistantException
                ' Caught before the general handler, so a missing record is neither logged nor
                ' wrapped.
                Throw
            Catch ex As Commun.DAL.DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' Already a DALException, for example from the control load, so it is logged but
                ' not wrapped a second time.
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

            Finally
                ' Close is skipped when the reader was never opened or is already closed. The
                ' command is disposed separately.
                If (Not local_reader Is Nothing AndAlso Not local_reader.IsClosed) Then
                    local_reader.Close()
                    local_reader.Dispose()
                End If

                If Not local_command Is Nothing Then
                    local_command.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Lists visible forms. It always excludes objects flagged SUPPRIME = 'O' and hidden forms,
        ''' then adds an optional prefix search and an optional convention filter to the WHERE
        ''' clause before running SQL_SELECT. It returns an empty list when nothing matches.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllInfos As Boolean, ByVal idConvention As Long) As SortableBindingList(Of Ged.Form.DynamicForm) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IDynamicFormDAL.GetAll
            Dim result As New SortableBindingList(Of Ged.Form.DynamicForm)
            Dim local_reader As SqlDataReader = Nothing
            Dim local_command As SqlClient.SqlCommand = Nothing
            ' sb collects the WHERE clause, which is appended to CommandText only after all
            ' parameters have been added.
            Dim sb As New StringBuilder

            Try
                local_command = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, Me.DataSourceConnection)
                Me.Session.BindToTransaction(local_command)

                ' Rows whose SUPPRIME or HIDEFORM is NULL also drop out, because a comparison with
                ' NULL is not true in SQL.
                sb.Append(" where OBJET.SUPPRIME <> 'O' and CSP_DYNAMICFORM.HIDEFORM <> 1")

                'Si il y a quelquechose dans la barre de recherche.
                If Not String.IsNullOrEmpty(textSearch) Then

                    ' The search mode is compared case-insensitively. The text itself reaches the
                    ' query only through the @textSearch parameter and is never concatenated into
                    ' the SQL.
                    sb.Append(" and ")
                    'Renvoi la requete adapté au champ recherché
                    If typeSearch.ToLower = "titlemodelform" Then
                        ' French_CI_AI makes this comparison ignore case and accents.
                        sb.Append(" OBJET.TITREUPPER like @textSearch COLLATE French_CI_AI ")
                    ElseIf typeSearch.ToLower = "codeclassification" Then
                        ' Code mode matches either the classification code or its title.
                        sb.Append(" (UPPER(CODECLASSIFICATION.code) like @textSearch COLLATE French_CI_AI or UPPER(CODECLASSIFICATION.titre) like @textSearch COLLATE French_CI_AI) ")
                    ElseIf typeSearch.ToLower = "id" Then
                        ' Id mode gets no wildcard below, so LIKE compares the whole id: '12'
                        ' finds form 12 but not 120, unless the user typed a wildcard.
                        sb.Append("CSP_DYNAMICFORM.OBJECTID like @textSearch")
                    End If

                    'Permet de faire la recherche mais uniquement sur le debut des champs, IE grace au % des que le code/titre est hors modele il n'est pas recuperé.
                    If ((Not typeSearch.ToLower = "id") AndAlso (Not textSearch.Trim.EndsWith("%"))) Then
                        ' For example, ' ab ' becomes 'ab%', and the parameter line then sends
                        ' 'AB%', matching titles that start with AB. Text already ending in % is
                        ' kept as typed.
                        textSearch = String.Concat(textSearch.Trim, "%")
                    End If
                    ' Upper-cased to match TITREUPPER and the UPPER(...) expressions above. Trim
                    ' runs before the % is appended.
                    MssqlCommun.AddParamToCommand(local_command, "textSearch", SqlDbType.NVarChar, textSearch.Trim.ToUpper)

                End If

                ' Zero or a negative id means no convention filter, so forms from all conventions
                ' are returned.
                If (idConvention > 0) Then
                    sb.Append(" and ")
                    sb.Append(" OBJET.idconvention = @idconv ")
                    MssqlCommun.AddParamToCommand(local_command, "idconv", SqlDbType.BigInt, idConvention)
                End If

                If sb.Length > 0 Then
                    ' The clause is appended to the command's own copy of the text at run time;
                    ' SQL_SELECT itself stays unchanged.
                    local_command.CommandText &= sb.ToString()
                End If

                local_reader = local_command.ExecuteReader()

                ' HasRows only guards the loop; with no rows, the empty list created above is
                ' returned.
                If (local_reader.HasRows) Then
                    While (local_reader.Read())
                        result.Add(Me.CreateDynamicFormFromDataReader(local_reader, loadAllInfos))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                ' Any failure, including one from the mapping or control load, is logged and
                ' wrapped here.
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If local_reader IsNot Nothing AndAlso Not local_reader.IsClosed Then
                    local_reader.Close()
                    local_reader.Dispose()
                End If

                If Not local_command Is Nothing Then
                    local_command.Dispose()
                End If
            End Try

            Return result
        End Function


        ''' <summary>
        ''' Inserts or updates the form row, then saves its controls in the same transaction, and
        ''' returns the instance it was given. IdOriginal = 0 selects INSERT with the
        ''' caller-assigned Id; any other value selects UPDATE keyed on Id. If the controls fail
        ''' after the form row was written, a local transaction rolls both back.
        ''' </summary>
        Public Function Save(ByVal DynamicForm As Ged.Form.DynamicForm) As Ged.Form.DynamicForm Implements Ged.DAL.Form.IDynamicFormDAL.Save
            Dim local_transaction As Boolean, local_command As SqlClient.SqlCommand = Nothing
            'Démarre une transaction local si nécessaire uniquement
            If (Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
                local_transaction = True
                Me.Session.BeginTransaction()
            End If

            Try

                With DynamicForm

                    If (.IdOriginal = 0) Then
                        local_command = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(local_command)

                        'Assigne les paramètres
                        MssqlCommun.AddParamToCommand(local_command, "objectid", SqlDbType.BigInt, .Id)

                        ' Zero ids for trust model, resolution folder and CSP code class are
                        ' written as NULL rather than 0, and an empty TitleItem2 is written as
                        ' NULL too. On read, those NULLs leave the properties unset.
                        If (.IdTrustModel = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "trustmodelid", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "trustmodelid", SqlDbType.BigInt, .IdTrustModel)
                        End If
                        ' The creation and modification stamps must be set before the next four
                        ' parameters read them; moving this call lower would store the previous
                        ' values.
                        .ModifyDateCreeUserProperties()
                        MssqlCommun.AddParamToCommand(local_command, "Creele", SqlDbType.DateTime, .CreerLe)
                        MssqlCommun.AddParamToCommand(local_command, "CreePar", SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(local_command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(local_command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(local_command, "titleitem", SqlDbType.VarChar, .TitleItem)

                        ' Flags are stored as single characters through GetCharFromBoolean and
                        ' read back with SetBooleanFromChar.
                        MssqlCommun.AddParamToCommand(local_command, "generateresolution", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GenerateNoResolution))
                        MssqlCommun.AddParamToCommand(local_command, "replacetitlebyform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ReplaceSectionTitleByForm))

                        If (.ResoFolderIdGD = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "resofolderidgd", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "resofolderidgd", SqlDbType.BigInt, .ResoFolderIdGD)
                        End If

                        If (String.IsNullOrEmpty(.TitleItem2)) Then
                            MssqlCommun.AddParamToCommand(local_command, "titleitem_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "titleitem_2", SqlDbType.VarChar, .TitleItem2)
                        End If

                        MssqlCommun.AddParamToCommand(local_command, "includedetailformindiary", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IncludeDetailFormInDiary))

                        If (.CodeClassIdCSP = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "codeclassidcsp", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "codeclassidcsp", SqlDbType.BigInt, .CodeClassIdCSP)
                        End If

                        MssqlCommun.AddParamToCommand(local_command, "hideform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideForm))
                        local_command.ExecuteNonQuery()

                    Else
                        ' UPDATE assumes the row exists. If it does not, no form row is written,
                        ' yet the controls below are still saved.
                        local_command = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(local_command)

                        'Assigne les paramètres
                        If (.IdTrustModel = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "trustmodelid", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "trustmodelid", SqlDbType.BigInt, .IdTrustModel)
                        End If

                        ' Only the modification stamp is refreshed, consistent with SQL_UPDATE
                        ' leaving the creation columns alone.
                        .ModifyDateModifUserProperties()

                        MssqlCommun.AddParamToCommand(local_command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(local_command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(local_command, "titleitem", SqlDbType.VarChar, .TitleItem)

                        MssqlCommun.AddParamToCommand(local_command, "generateresolution", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GenerateNoResolution))
                        MssqlCommun.AddParamToCommand(local_command, "replacetitlebyform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ReplaceSectionTitleByForm))

                        If (.ResoFolderIdGD = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "resofolderidgd", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "resofolderidgd", SqlDbType.BigInt, .ResoFolderIdGD)
                        End If
                        If (String.IsNullOrEmpty(.TitleItem2)) Then
                            MssqlCommun.AddParamToCommand(local_command, "titleitem_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "titleitem_2", SqlDbType.VarChar, .TitleItem2)
                        End If

                        MssqlCommun.AddParamToCommand(local_command, "includedetailformindiary", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IncludeDetailFormInDiary))

                        If (.CodeClassIdCSP = 0) Then
                            MssqlCommun.AddParamToCommand(local_command, "codeclassidcsp", SqlDbType.BigInt, DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(local_command, "codeclassidcsp", SqlDbType.BigInt, .CodeClassIdCSP)
                        End If

                        MssqlCommun.AddParamToCommand(local_command, "hideform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideForm))

                        ' Parameters are bound by name, so adding the key last has no effect on
                        ' the statement.
                        MssqlCommun.AddParamToCommand(local_command, "objectid", SqlDbType.BigInt, .Id)
                        local_command.ExecuteNonQuery()

                    End If

                    'On save les champs

                    Dim _dalControls As New MssqlDynamicFormControlDAL(Me.Session)

                    ' Runs after either branch, inside the same transaction, with the form's Id as
                    ' owner of the controls.
                    _dalControls.SaveAll(.Controls, .Id)

                End With

                If (local_transaction) Then
                    Me.Session.CommitTransaction()
                End If
                ' Reached only when all prior steps succeeded. A failed insert therefore leaves
                ' IdOriginal at 0, and a retry takes the INSERT branch again.
                DynamicForm.IdOriginal = DynamicForm.Id
            Catch local_exp As Exception
                If (local_transaction) Then
                    Me.Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", local_exp)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & local_exp.Message, local_exp)
            Finally
                If Not local_command Is Nothing Then
                    local_command.Dispose()
                End If
            End Try

            Return DynamicForm
        End Function

        ''' <summary>
        ''' Loads the form together with its controls.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As Ged.Form.DynamicForm Implements Ged.DAL.Form.IDynamicFormDAL.Get
            Return Me.[Get](id, True)
        End Function

        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of Ged.Form.DynamicForm) Implements Ged.DAL.Form.IDynamicFormDAL.GetAll
            ' Passing Nothing for both search arguments skips the search branch; controls are
            ' loaded for every form.
            Return Me.GetAll(Nothing, Nothing, True, idConvention)
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of Ged.Form.DynamicForm) Implements Ged.DAL.Form.IDynamicFormDAL.GetAll
            ' Same as above, except the caller chooses whether controls are loaded.
            Return Me.GetAll(Nothing, Nothing, loadAllChild, idConvention)
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of Ged.Form.DynamicForm) Implements Ged.DAL.Form.IDynamicFormDAL.GetAll
            ' Search overload; controls are always loaded.
            Return Me.GetAll(typeSearch, textSearch, True, idConvention)
        End Function

        ''' <summary>
        ''' Retourne l'ID du dossier de la commission dans laquelle un formulaire est utilisé dans un créneau de commission.
        ''' </summary>
        ''' <param name="Id">ID du formulaire que l'on cherche s'il est utilisé dans un créneau de commission.</param>
        ''' <returns>Retourne l'ID du dossier si le formulaire est utilisé dans au moins un créneau de commission. 0 si le formulaire n'est pas utilisé.</returns>
        Private Function UseFormInGenerateSchedule(Id As Long) As Long Implements Ged.DAL.Form.IDynamicFormDAL.UseFormInGenerateSchedule
            ' A form matches either as the linked form itself or as the template of a link. With
            ' SingleRow and no ORDER BY, when several council folders qualify, the one returned is
            ' whichever row the server yields first.
            Dim command As String
            Dim reader As SqlClient.SqlDataReader = Nothing
            Dim sqlCmd As SqlClient.SqlCommand = Nothing
            Dim ObjectId As Long = 0

            'On recherche le formulaire dans un créneau de commission.
            command = "SELECT CSP_COUNCIL.IDFOLDER " &
                      "FROM CSP_DynamicFormLink " &
                      "INNER JOIN CSP_COUNCILITEM ON CSP_COUNCILITEM.OBJECTID = CSP_DynamicFormLink.ObjectId " &
                      "INNER JOIN CSP_COUNCIL ON CSP_COUNCIL.Id = CSP_COUNCILITEM.CSP_COUNCILID " &
                      "            WHERE CSP_DynamicFormLink.ObjectId = @Id OR CSP_DynamicFormLink.ObjectId_Template = @Id "

            Try
                sqlCmd = MssqlCommun.CreateMssqlTextCommand(command, Me.DataSourceConnection)
                Me.Session.BindToTransaction(sqlCmd)

                MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, Id)
                reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

                ' ObjectId holds the folder id despite its name. It stays 0 when no row is found,
                ' which is the documented 'not used' result.
                If (reader.Read()) Then ObjectId = reader.GetInt64(reader.GetOrdinal("IDFOLDER"))

                Return ObjectId

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[UseFormInGenerateSchedule]'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[UseFormInGenerateSchedule]") & ex.Message, ex)
            Finally
                If (Not reader Is Nothing AndAlso Not reader.IsClosed) Then
                    reader.Close()
                    reader.Dispose()
                End If
                If (Not sqlCmd Is Nothing) Then sqlCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Vérifie qu'un formulaire est utilisé dans un ou plusieurs formulaire au moins (comme trame)
        ''' </summary>
        ''' <param name="Id">ID du formulaire que l'on cherche s'il est utilisé comme trame dans d'autres formulaires.</param>
        ''' <returns>Retourne TRUE si le formulaire est utilisé au moins une fois comme trame dans d'autres formulaires. False sinon.</returns>
        Private Function IsUsedInDynamicFormTemplate(Id As Long) As Boolean Implements Ged.DAL.Form.IDynamicFormDAL.IsUsedInDynamicFormTemplate
            ' Existence test only: TOP 1 and SingleRow stop at the first link that uses this form
            ' as a template.
            Dim command As String
            Dim reader As SqlClient.SqlDataReader = Nothing
            Dim sqlCmd As SqlClient.SqlCommand = Nothing
            Dim used As Boolean = False

            'On recherche si le formulaire est utilsié en tant que trame dans un autre formulaire.
            command = "select top 1 OBJECTID from CSP_DynamicFormLink where CSP_DynamicFormLink.ObjectId_Template = @Id "

            Try
                sqlCmd = MssqlCommun.CreateMssqlTextCommand(command, Me.DataSourceConnection)
                Me.Session.BindToTransaction(sqlCmd)

                MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, Id)
                reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

                If (reader.Read()) Then used = True

                Return used

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[IsUsedInDynamicFormTemplate]'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[IsUsedInDynamicFormTemplate]") & ex.Message, ex)
            Finally
                If (Not reader Is Nothing AndAlso Not reader.IsClosed) Then
                    reader.Close()
                    reader.Dispose()
                End If
                If (Not sqlCmd Is Nothing) Then sqlCmd.Dispose()
            End Try
        End Function

        Private Function IsDynamicFormExist(ByVal Id As Long) As Boolean Implements Ged.DAL.Form.IDynamicFormDAL.IsDynamicFormExist
            Dim local_command As SqlClient.SqlCommand = Nothing
            Dim local_sqlText As String

            ' Counts only CSP_DYNAMICFORM rows, without the OBJET and CALENDRIER joins used by
            ' Get, so it can return True for an id that Get reports as missing.
            local_sqlText = "select count(*) from csp_dynamicform where objectid = @idObject "

            Try
                local_command = MssqlCommun.CreateMssqlTextCommand(local_sqlText, Me.DataSourceConnection)
                Me.Session.BindToTransaction(local_command)
                MssqlCommun.AddParamToCommand(local_command, "idObject", SqlDbType.BigInt, Id)

                ' COUNT(*) comes back as an Integer; CLng widens it before the comparison with 0.
                Return CLng(local_command.ExecuteScalar()) > 0

            Catch local_exp As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormExist'", local_exp)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "IsDynamicFormExist") & local_exp.Message, local_exp)
            Finally
                If Not local_command Is Nothing Then
                    local_command.Dispose()
                End If
            End Try
        End Function
#End Region

    End Class
End Namespace
