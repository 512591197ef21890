' Reads and writes dynamic form link rows in the Oracle table CSP_DYNAMICFORMLINK for the
' data-access layer. Every query builds a text command on the session's Oracle connection, binds
' it to the session's current transaction, and disposes the reader and command in a Finally block.
' The read paths share one row mapper that turns the current reader row into a DynamicFormLink and
' also loads its template through the DynamicForm DAL, so a template query runs while each row is
' being read. Save checks whether a row exists for the entity's IdObjet and then updates or
' inserts, opening and closing a transaction only when none is already open. Failures are logged
' and rethrown as DALException carrying the operation name, except the missing-record case of Get,
' which passes through unchanged.
Imports System.ComponentModel
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Configuration


Namespace Form
    ''' <summary>
    ''' Oracle-backed link DAL; the Session it uses for the connection and the transaction comes
    ''' from BaseDAL, so every command here shares whatever transaction that session holds.
    ''' </summary>
    Public Class OracleDynamicFormLinkDAL
        Inherits BaseDAL
        Implements IDynamicFormLinkDAL


#Region " Private members "

        ''' <summary>
        ''' Shared prefix for wrapped errors: {0} takes the operation name and the inner exception
        ''' message is appended, e.g. "GetLink" gives "...execute the 'GetLink' command on the
        ''' Oracle data source: " followed by the original message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        ''' <summary>
        ''' Lists the same fourteen columns that CreateDynamicFormLinkFromDataReader reads by name.
        ''' </summary>
        Private Const SQL_SELECT_LINK As String = "SELECT OBJECTID, OBJECTID_TEMPLATE, HTML,TITLEITEM, VALUEFIELDS, GENERATERESOLUTION, RESOFOLDERIDGD, TITLEITEM_2, HASPROPOSEDBY, HASSUPPORTEDBY, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP, TITRERTF, TITRERTF2 " &
                      "FROM CSP_DYNAMICFORMLINK "
        ''' <summary>
        ''' Insert writes all fourteen columns, including OBJECTID and OBJECTID_TEMPLATE, which the
        ''' update statement never changes.
        ''' </summary>
        Private Const SQL_INSERT_LINK As String = "INSERT INTO CSP_DYNAMICFORMLINK (OBJECTID, OBJECTID_TEMPLATE, HTML,TITLEITEM, VALUEFIELDS, GENERATERESOLUTION, RESOFOLDERIDGD, TITLEITEM_2, HASPROPOSEDBY, HASSUPPORTEDBY, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP, TITRERTF, TITRERTF2) " &
                         "VALUES (:objectid, :objectid_template, :html,:titleitem, :valuefields, :generateresolution, :resofolderidgd, :titleitem_2, :hasproposedby, :hassupportedby, :includedetailformindiary, :codeclassidcsp, :titrertf, :titrertf2)"
        ''' <summary>
        ''' OBJECTID is only the key in the WHERE clause, and OBJECTID_TEMPLATE is absent, so a
        ''' link's template stays as it was first inserted.
        ''' </summary>
        Private Const SQL_UPDATE_LINK As String = "UPDATE CSP_DYNAMICFORMLINK SET HTML=:html,TITLEITEM=:titleitem, VALUEFIELDS=:valuefields, GENERATERESOLUTION=:generateresolution, RESOFOLDERIDGD=:resofolderidgd, TITLEITEM_2=:titleitem_2, HASPROPOSEDBY=:hasproposedby, HASSUPPORTEDBY=:hassupportedby, INCLUDEDETAILFORMINDIARY=:includedetailformindiary, CODECLASSIDCSP=:codeclassidcsp, TITRERTF=:titrertf, TITRERTF2=:titrertf2 WHERE OBJECTID=:objectid"
        ''' <summary>
        ''' The inner join on OBJET keeps only links whose OBJECTID has a matching OBJET row.
        ''' </summary>
        Private Const SQL_SELECT_ALL_LINK As String = "SELECT CSP_DYNAMICFORMLINK.OBJECTID, CSP_DYNAMICFORMLINK.OBJECTID_TEMPLATE, CSP_DYNAMICFORMLINK.HTML, CSP_DYNAMICFORMLINK.TITLEITEM, CSP_DYNAMICFORMLINK.VALUEFIELDS, CSP_DYNAMICFORMLINK.GENERATERESOLUTION, CSP_DYNAMICFORMLINK.RESOFOLDERIDGD, CSP_DYNAMICFORMLINK.TITLEITEM_2, CSP_DYNAMICFORMLINK.HASPROPOSEDBY, CSP_DYNAMICFORMLINK.HASSUPPORTEDBY, CSP_DYNAMICFORMLINK.INCLUDEDETAILFORMINDIARY, " &
                       "CSP_DYNAMICFORMLINK.CODECLASSIDCSP, CSP_DYNAMICFORMLINK.TITRERTF, CSP_DYNAMICFORMLINK.TITRERTF2 " &
                       "FROM CSP_DYNAMICFORMLINK INNER JOIN OBJET ON CSP_DYNAMICFORMLINK.OBJECTID = OBJET.ID"

        ''' <summary>
        ''' One logger shared by every instance of this class.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region " Private properties "

        ''' <summary>
        ''' The session connection is cast to OracleConnection; if the session held another kind of
        ''' connection, the CType would throw InvalidCastException on first use.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Maps the row the reader is positioned on; callers must have had Read return True.
        ''' Columns are found by name, so any SELECT passed here must return all fourteen columns,
        ''' and a NULL column simply leaves the entity's default value in place.
        ''' </summary>
        Private Function CreateDynamicFormLinkFromDataReader(ByRef objReader As OracleDataReader) As DynamicFormLink
            Dim objEntity As New DynamicFormLink
            ' The DynamicForm DAL is fetched with this same Session, so the template lookup below
            ' runs on the same connection and transaction as the open reader.
            Dim DynamicFormDAL As IDynamicFormDAL = CType(Factory.GetDAL(Session, "DynamicForm"), IDynamicFormDAL)
            With objReader
                Try
                    ' OBJECTID is read without a NULL check; Id and IdObjet get the same value,
                    ' and Save later relies on IdObjet to pick update or insert.
                    objEntity.Id = .GetInt64(.GetOrdinal("Objectid"))
                    objEntity.IdObjet = objEntity.Id
                    If Not .IsDBNull(.GetOrdinal("HTML")) Then
                        objEntity.HTML = .GetString(.GetOrdinal("HTML"))
                    End If
                    If Not .IsDBNull(.GetOrdinal("TITLEITEM")) Then
                        objEntity.TitleItem = .GetString(.GetOrdinal("TITLEITEM"))
                    End If
                    If Not (.IsDBNull(.GetOrdinal("VALUEFIELDS"))) Then
                        objEntity.Valuefields = .GetString(.GetOrdinal("VALUEFIELDS"))
                        ' The logged title may be empty when TITLEITEM was NULL, since it is read
                        ' just above.
                        m_logger.Debug("Valeur des champs du formulaire ( " + objEntity.TitleItem + " ) après la lecture dans la BD dans la fonction CreateDynamicFormLinkFromDataReader de OracleDynamicFormLinkDAL : " + objEntity.Valuefields)
                    End If
                    ' The stored character is turned into a Boolean and put in
                    ' GenerateNoResolution; Save writes that same property back to
                    ' GENERATERESOLUTION, so the value makes the round trip through one column.
                    If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then objEntity.GenerateNoResolution = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))
                    ' If this lookup raises RecordInexistantException, the catch below wraps it in
                    ' a DALException, so no partly filled entity is returned.
                    If Not .IsDBNull(.GetOrdinal("OBJECTID_TEMPLATE")) Then objEntity.DynamicFormTemplate = DynamicFormDAL.Get(.GetInt64(.GetOrdinal("OBJECTID_TEMPLATE")), True)
                    ' Nullable id columns are read as Int64 only when present; otherwise the
                    ' entity keeps its default.
                    If Not .IsDBNull(.GetOrdinal("RESOFOLDERIDGD")) Then objEntity.ResoFolderIdGD = .GetInt64(.GetOrdinal("RESOFOLDERIDGD"))
                    If Not .IsDBNull(.GetOrdinal("TITLEITEM_2")) Then
                        objEntity.TitleItem2 = .GetString(.GetOrdinal("TITLEITEM_2"))
                    End If
                    If Not .IsDBNull(.GetOrdinal("HASPROPOSEDBY")) Then
                        ' The three flag columns use the same character-to-Boolean conversion as
                        ' GENERATERESOLUTION.
                        objEntity.HasProposedBy = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HASPROPOSEDBY"))))
                    End If
                    If Not .IsDBNull(.GetOrdinal("HASSUPPORTEDBY")) Then
                        objEntity.HasSupportedBy = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HASSUPPORTEDBY"))))
                    End If
                    If Not .IsDBNull(.GetOrdinal("INCLUDEDETAILFORMINDIARY")) Then
                        objEntity.IncludeDetailFormInDiary = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("INCLUDEDETAILFORMINDIARY"))))
                    End If
                    If Not .IsDBNull(.GetOrdinal("CODECLASSIDCSP")) Then
                        objEntity.CodeClassIdCSP = .GetInt64(.GetOrdinal("CODECLASSIDCSP"))
                    End If
                    If Not .IsDBNull(.GetOrdinal("TITRERTF")) Then
                        objEntity.TitreRTF = .GetString(.GetOrdinal("TITRERTF"))
                    End If
                    If Not .IsDBNull(.GetOrdinal("TITRERTF2")) Then
                        objEntity.TitreRTF2 = .GetString(.GetOrdinal("TITRERTF2"))
                    End If
                Catch ex As RecordInexistantException
                    ' Only RecordInexistantException is turned into DALException here; any other
                    ' error, such as a cast failure on a column, goes up to the caller's own
                    ' handlers.
                    Throw New DALException(String.Format(ERRORMESSAGE, "CreateDynamicFormLinkFromDataReader") & ex.Message, ex)
                End Try
            End With
            Return objEntity
        End Function

#Region "IDynamicFormLink Members"

        ''' <summary>
        ''' Deleting is not offered by this DAL; every call throws NotSupportedException.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).Delete
            Throw New NotSupportedException("Delete")
        End Function

        ''' <summary>
        ''' Loads one link by OBJECTID, or throws RecordInexistantException when no row matches.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As DynamicFormLink Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).Get
            ' This initial instance is never returned: either the reader fills a new one or an
            ' exception leaves the method.
            Dim objEntity As New DynamicFormLink
            Const sql As String = "SELECT OBJECTID, OBJECTID_TEMPLATE, HTML,TITLEITEM, VALUEFIELDS, GENERATERESOLUTION, RESOFOLDERIDGD, TITLEITEM_2, HASPROPOSEDBY, HASSUPPORTEDBY, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP, TITRERTF, TITRERTF2 " &
                                  "FROM CSP_DYNAMICFORMLINK  " &
                                  "WHERE OBJECTID = :objectid"
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            Try
                objCommand = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, id)

                objReader = objCommand.ExecuteReader()
                ' Only the first row is used, as OBJECTID is the key being matched.
                If objReader.Read() Then
                    objEntity = CreateDynamicFormLinkFromDataReader(objReader)
                Else
                    ' Signals a missing link separately from data-source failures, e.g. id 42 with
                    ' no row gives "...dynanmic form link ID #42".
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to dynanmic form link ID #" & id)
                End If

            Catch ex As RecordInexistantException
                ' A missing record is rethrown as is and not logged, so callers can tell "not
                ' found" apart from a failure.
                Throw
            Catch ex As DALException
                ' A DALException from the row mapper is already wrapped, so it is logged and
                ' rethrown without wrapping it a second time.
                m_logger.Error("Erreur à l'exécution de la fonction 'GetLink'", ex)
                Throw
            Catch ex As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetLink'", ex)
                ' Any other failure (connection, command, reader) is logged and wrapped with the
                ' 'GetLink' operation name.
                Throw New DALException(String.Format(ERRORMESSAGE, "GetLink") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed, and only when it was
                ' actually opened.
                If (Not objReader Is Nothing) AndAlso (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            Return objEntity
        End Function

        ''' <summary>
        ''' Returns every link whose OBJET row has the given IDCONVENTION; no match yields an empty
        ''' list, not an exception.
        ''' </summary>
        Public Function GetAll(typeSearch As String, textSearch As String, loadAllInfos As Boolean, idConvention As Long) As SortableBindingList(Of DynamicFormLink) Implements IBaseDal(Of DynamicFormLink).GetAll
            Dim objCollection As New SortableBindingList(Of DynamicFormLink)
            Const sql As String = "SELECT CSP_DYNAMICFORMLINK.OBJECTID, CSP_DYNAMICFORMLINK.OBJECTID_TEMPLATE, CSP_DYNAMICFORMLINK.HTML, CSP_DYNAMICFORMLINK.TITLEITEM, CSP_DYNAMICFORMLINK.VALUEFIELDS, CSP_DYNAMICFORMLINK.GENERATERESOLUTION, CSP_DYNAMICFORMLINK.RESOFOLDERIDGD, CSP_DYNAMICFORMLINK.TITLEITEM_2, CSP_DYNAMICFORMLINK.HASPROPOSEDBY, CSP_DYNAMICFORMLINK.HASSUPPORTEDBY, CSP_DYNAMICFORMLINK.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORMLINK.CODECLASSIDCSP, CSP_DYNAMICFORMLINK.TITRERTF, CSP_DYNAMICFORMLINK.TITRERTF2 " &
                                   "FROM CSP_DYNAMICFORMLINK INNER JOIN OBJET ON CSP_DYNAMICFORMLINK.OBJECTID = OBJET.ID " &
                                   "WHERE " &
                                   " OBJET.IDCONVENTION= :idconvention"
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            Try
                objCommand = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)

                objReader = objCommand.ExecuteReader()
                ' Each row is mapped while the reader stays open, and each mapping also queries
                ' the row's template, so N links cause N extra template reads.
                While objReader.Read()
                    objCollection.Add(CreateDynamicFormLinkFromDataReader(objReader))
                End While
            Catch ex As DALException
                ' Mapper failures are already DALException and are only logged and rethrown.
                m_logger.Error("Erreur à l'exécution de la fonction '[GetAll]'", ex)
                Throw
            Catch ex As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[GetAll]'", ex)
                ' Other failures are wrapped with the '[GetAll]' operation name.
                Throw New DALException(String.Format(ERRORMESSAGE, "[GetAll]") & ex.Message, ex)
            Finally
                If (Not objReader Is Nothing) AndAlso (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            Return objCollection
        End Function

        ''' <summary>
        ''' Returns exactly what Get(id) returns, for either value of loadAllChild.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As DynamicFormLink Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).Get
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Passes no search values and True for the load flag to the four-argument GetAll.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of DynamicFormLink) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).GetAll
            Return GetAll(Nothing, Nothing, True, idConvention)
        End Function

        ''' <summary>
        ''' Same delegation, passing the caller's loadAllChild on as the load flag.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of DynamicFormLink) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).GetAll
            Return GetAll(Nothing, Nothing, loadAllChild, idConvention)
        End Function

        ''' <summary>
        ''' Passes the caller's search values on with True for the load flag.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, textSearch As String, ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of DynamicFormLink) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).GetAll
            Return GetAll(typeSearch, textSearch, True, idConvention)
        End Function

        ''' <summary>
        ''' Counts rows with the given OBJECTID and reports whether there is at least one; Save uses
        ''' this to choose between UPDATE and INSERT.
        ''' </summary>
        Private Function LinkExist(ByVal id As Long) As Boolean
            Dim objCommand As OracleCommand = Nothing
            Try
                objCommand = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = :objectid", Me.DataSourceConnection)
                ' Bound to the session transaction, so a row inserted earlier in the same open
                ' transaction is counted.
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, id)
                ' ExecuteScalar returns the COUNT(*) as an object, which CType converts to Long
                ' before the comparison with zero.
                Return (CType(objCommand.ExecuteScalar(), Long) > 0)
            Catch ex As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'LinkExist'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "LinkExist") & ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Writes the entity as an update when a row with its IdObjet exists, else as an insert,
        ''' and returns the same instance it was given.
        ''' </summary>
        Public Function Save(ByVal entity As DynamicFormLink) As DynamicFormLink Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of DynamicFormLink).Save
            Dim bMustCommitTransaction As Boolean
            Dim objCommand As OracleCommand = Nothing
            ' The method owns the transaction only if it opened it here; inside a caller's
            ' transaction it neither commits nor rolls back, leaving that to the caller.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bMustCommitTransaction = True
                Session.BeginTransaction()
            End If
            Try
                With entity
                    ' Existence is checked on IdObjet, which CreateDynamicFormLinkFromDataReader
                    ' sets equal to Id, so an entity loaded from the database goes down the update
                    ' path.
                    If Me.LinkExist(entity.IdObjet) Then
                        objCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE_LINK, Me.DataSourceConnection)
                        Session.BindToTransaction(objCommand)

                        ' Empty or Nothing strings are sent as DBNull, so "" and Nothing both end
                        ' up NULL in the column.
                        If String.IsNullOrEmpty(.HTML) Then
                            OracleCommon.AddParamToCommand(objCommand, "html", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "html", OracleDbType.Varchar2, .HTML)
                        End If
                        If String.IsNullOrEmpty(.TitleItem) Then
                            OracleCommon.AddParamToCommand(objCommand, "titleitem", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "titleitem", OracleDbType.Varchar2, .TitleItem)
                        End If
                        If String.IsNullOrEmpty(.Valuefields) Then
                            OracleCommon.AddParamToCommand(objCommand, "valuefields", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            m_logger.Debug("Valeur des champs du formulaire ( " + .TitleItem + ") lors de l'enregistrement dans la BD dans la fonction Save de OracleDynamicFormLinkDAL : " + .Valuefields)
                            OracleCommon.AddParamToCommand(objCommand, "valuefields", OracleDbType.Varchar2, .Valuefields)
                        End If
                        ' Flags are always written as a character from GetCharFromBoolean and are
                        ' never NULL.
                        OracleCommon.AddParamToCommand(objCommand, "generateresolution", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.GenerateNoResolution))
                        ' When ResoFolderIdGD is a Long, Nothing compares as 0, so a 0 id is
                        ' stored as NULL rather than 0.
                        If .ResoFolderIdGD = Nothing Then
                            OracleCommon.AddParamToCommand(objCommand, "resofolderidgd", OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "resofolderidgd", OracleDbType.Int64, .ResoFolderIdGD)
                        End If
                        If String.IsNullOrEmpty(.TitleItem2) Then
                            OracleCommon.AddParamToCommand(objCommand, "titleitem_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "titleitem_2", OracleDbType.Varchar2, .TitleItem2)
                        End If
                        OracleCommon.AddParamToCommand(objCommand, "hasproposedby", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HasProposedBy))
                        OracleCommon.AddParamToCommand(objCommand, "hassupportedby", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HasSupportedBy))
                        OracleCommon.AddParamToCommand(objCommand, "includedetailformindiary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IncludeDetailFormInDiary))
                        ' Same rule as ResoFolderIdGD: a value equal to Nothing is written as
                        ' NULL.
                        If .CodeClassIdCSP = Nothing Then
                            OracleCommon.AddParamToCommand(objCommand, "codeclassidcsp", OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "codeclassidcsp", OracleDbType.Int64, .CodeClassIdCSP)
                        End If
                        ' IdObjet fills the WHERE key, identifying which row the update changes.
                        OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, .IdObjet)
                        ' Unlike the other text fields, the RTF titles are passed as they are,
                        ' without the empty-to-DBNull mapping.
                        OracleCommon.AddParamToCommand(objCommand, "titrertf", OracleDbType.Varchar2, .TitreRTF)
                        OracleCommon.AddParamToCommand(objCommand, "titrertf2", OracleDbType.Varchar2, .TitreRTF2)
                        objCommand.ExecuteNonQuery()
                    Else
                        ' Insert path: the row does not exist yet, so OBJECTID and the template id
                        ' are written too.
                        objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT_LINK, Me.DataSourceConnection)
                        Session.BindToTransaction(objCommand)
                        OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, .IdObjet)
                        ' The insert needs a template; if DynamicFormTemplate is Nothing, reading
                        ' .Id throws NullReferenceException, which the Catch below rolls back
                        ' (when this method opened the transaction) and wraps.
                        OracleCommon.AddParamToCommand(objCommand, "objectid_template", OracleDbType.Int64, .DynamicFormTemplate.Id)
                        If String.IsNullOrEmpty(.HTML) Then
                            OracleCommon.AddParamToCommand(objCommand, "html", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "html", OracleDbType.Varchar2, .HTML)
                        End If
                        If String.IsNullOrEmpty(.TitleItem) Then
                            OracleCommon.AddParamToCommand(objCommand, "titleitem", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "titleitem", OracleDbType.Varchar2, .TitleItem)
                        End If
                        If String.IsNullOrEmpty(.Valuefields) Then
                            OracleCommon.AddParamToCommand(objCommand, "valuefields", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            m_logger.Debug("Valeur des champs du formulaire ( " + .TitleItem + ") lors de l'enregistrement dans la BD dans la fonction Save de OracleDynamicFormLinkDAL : " + .Valuefields)
                            OracleCommon.AddParamToCommand(objCommand, "valuefields", OracleDbType.Varchar2, .Valuefields)
                        End If
                        ' The inserted values follow the same NULL and flag rules as the update
                        ' branch above.
                        OracleCommon.AddParamToCommand(objCommand, "generateresolution", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.GenerateNoResolution))
                        If .ResoFolderIdGD = Nothing Then
                            OracleCommon.AddParamToCommand(objCommand, "resofolderidgd", OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "resofolderidgd", OracleDbType.Int64, .ResoFolderIdGD)
                        End If
                        If String.IsNullOrEmpty(.TitleItem2) Then
                            OracleCommon.AddParamToCommand(objCommand, "titleitem_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "titleitem_2", OracleDbType.Varchar2, .TitleItem2)
                        End If
                        OracleCommon.AddParamToCommand(objCommand, "hasproposedby", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HasProposedBy))
                        OracleCommon.AddParamToCommand(objCommand, "hassupportedby", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HasSupportedBy))
                        OracleCommon.AddParamToCommand(objCommand, "includedetailformindiary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IncludeDetailFormInDiary))
                        If .CodeClassIdCSP = Nothing Then
                            OracleCommon.AddParamToCommand(objCommand, "codeclassidcsp", OracleDbType.Int64, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand, "codeclassidcsp", OracleDbType.Int64, .CodeClassIdCSP)
                        End If
                        OracleCommon.AddParamToCommand(objCommand, "titrertf", OracleDbType.Varchar2, .TitreRTF)
                        OracleCommon.AddParamToCommand(objCommand, "titrertf2", OracleDbType.Varchar2, .TitreRTF2)
                        objCommand.ExecuteNonQuery()
                    End If
                End With
                ' Committed only after the single UPDATE or INSERT has succeeded.
                If bMustCommitTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As System.Exception
                ' Rolls back only a transaction this call started; the error is then logged and
                ' wrapped with the 'SaveLink' operation name.
                If bMustCommitTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction SaveLink'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveLink") & ex.Message, ex)
            Finally
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            ' The same instance is returned; nothing is read back from the database after the
            ' write.
            Return entity
        End Function

        ''' <summary>
        ''' Reads GENERATERESOLUTION for one object and returns True when no row exists or the
        ''' column is NULL, e.g. an unknown id 42 yields True.
        ''' </summary>
        Private Function IsGenerateResolutionForm(ByVal idObject As Long) As Boolean Implements IDynamicFormLinkDAL.IsGenerateResolutionForm
            Dim booleanReturn As Boolean = True
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            Try
                objCommand = OracleCommon.CreateOracleTextCommand("SELECT GENERATERESOLUTION FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = :objectid", Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, idObject)

                objReader = objCommand.ExecuteReader()
                If objReader.Read Then
                    With objReader
                        ' Uses the same character-to-Boolean conversion as the row mapper, so both
                        ' read paths agree on the value.
                        If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then booleanReturn = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))
                    End With
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'IsGenerateResolutionForm'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "IsGenerateResolutionForm") & ex.Message, ex)
            Finally
                If (Not objReader Is Nothing) AndAlso (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            Return booleanReturn
        End Function

        ''' <summary>
        ''' Returns the OBJECTID_TEMPLATE of the link, or 0 when no row exists for the object.
        ''' </summary>
        Private Function GetIDTemplate(ByVal idObject As Long) As Long Implements IDynamicFormLinkDAL.GetIDTemplate
            Dim retourId As Long
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            Try
                objCommand = OracleCommon.CreateOracleTextCommand("SELECT OBJECTID_TEMPLATE FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = :objectid", Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "objectid", OracleDbType.Int64, idObject)

                objReader = objCommand.ExecuteReader()
                If objReader.Read Then
                    ' Column 0 is the only selected column; a NULL value would make GetInt64
                    ' throw, and the Catch wraps that in DALException.
                    retourId = objReader.GetInt64(0)
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetIDTemplate'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetIDTemplate") & ex.Message, ex)
            Finally
                If (Not objReader Is Nothing) AndAlso (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If (Not objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            Return retourId
        End Function

        ''' <summary>
        ''' Counts the rows for the object, adding a flag filter for two known codes; any other
        ''' code, Nothing included, counts all rows for that object.
        ''' </summary>
        Private Function IsDynamicFormLinkPresent(ByVal code As String, ByVal idObject As Long) As Boolean Implements IDynamicFormLinkDAL.IsDynamicFormLinkPresent
            Dim retour As Boolean
            Dim objCommand As OracleCommand = Nothing
            ' The trailing space keeps the appended condition valid, e.g. "ProposePar" with id 10
            ' runs "... where objectid =:idObject and hasproposedby = 1" bound to 10.
            Dim requete As String = "select count(*) from csp_dynamicformlink where objectid =:idObject "
            If code = "ProposePar" Then
                requete = requete + "and hasproposedby = 1"
            ElseIf code = "AppuyePar" Then
                requete = requete + "and hassupportedby = 1"
            End If

            Try
                objCommand = OracleCommon.CreateOracleTextCommand(requete, Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "idObject", OracleDbType.Int64, idObject)
                ' More than zero matching rows means the link, with the requested flag when one
                ' was chosen, is present.
                retour = CType(objCommand.ExecuteScalar(), Long) > 0
            Catch ex As System.Exception
                ' Failures are logged and wrapped with the 'IsDynamicFormLinkPresent' operation
                ' name; the command is always disposed in the Finally block.
                m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormLinkPresent'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "IsDynamicFormLinkPresent") & ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try
            Return retour
        End Function

#End Region

    End Class
End Namespace
