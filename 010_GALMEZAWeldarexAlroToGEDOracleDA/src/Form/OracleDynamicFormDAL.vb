' Reads, lists, saves and deletes dynamic form records in the Oracle table CSP_DYNAMICFORM. Each
' row is mapped onto a DynamicForm together with its object title, classification code and trust
' model title from joined tables. Every command runs on the connection held by the inherited
' Session and is bound to its transaction. Delete and Save open and settle a transaction only when
' none is active, so they can also run inside a caller's larger unit of work. Reads go through
' CreateDynamicFormFromDataReader, which can load the form's controls through
' OracleDynamicFormControlDAL on the same session, and Save writes those controls after the form
' row. Database errors are logged and rethrown as DALException.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client

Namespace Form
Public Class OracleDynamicFormDAL
    Inherits BaseDAL
    Implements IDynamicFormDAL

    ''' <summary>
    ''' Format prefix for every DALException raised here. {0} takes the method name, such as
    ''' 'Delete', and the caught exception's message is appended after the trailing colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_DYNAMICFORM WHERE OBJECTID = :objectid"
    ''' <summary>
    ''' Save fills these placeholders in the order they appear. The update ends with :objectid
    ''' because its WHERE clause comes last. CREELE and CREEPAR are written only on insert, so an
    ''' update leaves the stored creation stamp as it was.
    ''' </summary>
    Private Const SQL_INSERT As String = "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TRUSTMODELID, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITLEITEM, GENERATERESOLUTION, REPLACETITLEBYFORM, RESOFOLDERIDGD, TITLEITEM_2, INCLUDEDETAILFORMINDIARY, CODECLASSIDCSP, HIDEFORM) VALUES (:objectid, :trustmodelid, :creele, :creepar, :modifiele, :modifiepar, :titleitem, :generateresolution, :replacetitlebyform, :resofolderidgd, :titleitem_2, :includedetailformindiary, :codeclassidcsp, :hideform)"
    Private Const SQL_UPDATE As String = "UPDATE CSP_DYNAMICFORM SET TRUSTMODELID=:trustmodelid, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, TITLEITEM=:titleitem, GENERATERESOLUTION=:generateresolution, REPLACETITLEBYFORM=:replacetitlebyform, RESOFOLDERIDGD=:resofolderidgd, TITLEITEM_2=:titleitem_2, INCLUDEDETAILFORMINDIARY=:includedetailformindiary, CODECLASSIDCSP=:codeclassidcsp, HIDEFORM=:hideform WHERE OBJECTID = :objectid "
    ''' <summary>
    ''' Base query for GetAll with no WHERE clause, because GetAll appends its filters to the
    ''' command text. The inner joins drop forms lacking an OBJET, CALENDRIER or CODECLASSIFICATION
    ''' row. The outer join keeps forms with no trust model and yields a null TITREMODELE for them.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT    CSP_DYNAMICFORM.OBJECTID, CSP_DYNAMICFORM.TRUSTMODELID, CSP_DYNAMICFORM.CREELE, CSP_DYNAMICFORM.CREEPAR,    CSP_DYNAMICFORM.CREEPAR, CSP_DYNAMICFORM.MODIFIELE, CSP_DYNAMICFORM.MODIFIEPAR, CSP_DYNAMICFORM.TITLEITEM, CSP_DYNAMICFORM.GENERATERESOLUTION, CSP_DYNAMICFORM.REPLACETITLEBYFORM, CSP_DYNAMICFORM.RESOFOLDERIDGD, CSP_DYNAMICFORM.TITLEITEM_2, CSP_DYNAMICFORM.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORM.CODECLASSIDCSP, CSP_DYNAMICFORM.HIDEFORM,    OBJET.TITRE AS OBJECTTITLE,    CODECLASSIFICATION.ID as IDCODECLASS, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE AS TITRECODE,    CSP_TRUSTMODEL.MODELTITLE AS TITREMODELE from CSP_DYNAMICFORM INNER JOIN OBJET ON CSP_DYNAMICFORM.OBJECTID = OBJET.ID INNER JOIN CALENDRIER ON CALENDRIER.IDOBJET = CSP_DYNAMICFORM.OBJECTID INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID LEFT OUTER JOIN CSP_TRUSTMODEL ON CSP_DYNAMICFORM.TRUSTMODELID = CSP_TRUSTMODEL.IDMODEL"

    'définition du Logger
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Constructors"

#End Region

#Region "DB connections"
    ''' <summary>
    ''' propriété gérant la connexion à la BDD (stockée entre autres dans l'objet DBTransaction)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' Casts the session connection. If the session holds a connection of another type,
            ' CType raises InvalidCastException before any command is built.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

#Region "Delete"
    ''' <summary>
    ''' Supprimer le formulaire dynamique correspondant à l'ID
    ''' dans la base de données
    ''' </summary>
    ''' <param name="id">Identificateur unique</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[]	08/03/2006	Created
    ''' </history>
    Public Function Delete(ByVal id As Long) As Boolean Implements IDynamicFormDAL.Delete

        ' Records whether this call opened the transaction, so only then does it commit or roll
        ' back here. Inside a caller's transaction, the outcome is left to the caller.
        Dim bTransStarted As Boolean
        Dim oCmd As OracleCommand = Nothing

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransStarted = True
            Me.Session.BeginTransaction()
        End If

        Try
            'création de la commande
            oCmd = OracleCommon.CreateOracleTextCommand(SQL_DELETE, Me.DataSourceConnection)
            'ajout de la commande à la transaction
            Me.Session.BindToTransaction(oCmd)
            'ajout des parametres
            OracleCommon.AddParamToCommand(oCmd, "objectid", OracleDbType.Int64, id)
            'execution
            oCmd.ExecuteNonQuery()

            'Commit de la transaction
            If bTransStarted Then Me.Session.CommitTransaction()
            ' Returns True once the statement runs, whether or not a row matched the id. Every
            ' failure ends in an exception rather than False.
            Return True

        Catch SQLex As Exception
            ' The rollback comes before logging and wrapping, so a failed delete that started its
            ' own transaction leaves none open on the session.
            If bTransStarted Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", SQLex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & SQLex.Message, SQLex)
        Finally
            ' Disposed on success and failure alike; oCmd is still Nothing only if creating the
            ' command threw.
            If Not (oCmd Is Nothing) Then oCmd.Dispose()
        End Try

    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Create a form from a reader
    ''' </summary>
    ''' <param name="objReader">reader</param>
    ''' <returns>a DynamicForm</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[]	05/12/2008	Created
    ''' </history>
    Private Function CreateDynamicFormFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As DynamicForm

        Dim obj As New DynamicForm

        With objReader

            'chargement des propriétés de base
            obj.Id = .GetInt64(.GetOrdinal("Objectid"))
            ' IdOriginal equal to Id marks the instance as already stored, which sends a later
            ' Save down the UPDATE branch instead of INSERT.
            obj.IdOriginal = obj.Id
            ' Nullable columns are tested before reading, so a NULL leaves the property at its
            ' DynamicForm default instead of raising in GetDateTime or GetString.
            If Not .IsDBNull(.GetOrdinal("Creele")) Then obj.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            If Not .IsDBNull(.GetOrdinal("CreePar")) Then obj.CreerPar = EncodeString(.GetString(.GetOrdinal("CreePar")))
            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then obj.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then obj.ModifiePar = EncodeString(.GetString(.GetOrdinal("ModifiePar")))

            If Not .IsDBNull(.GetOrdinal("OBJECTTITLE")) Then obj.TitleModelForm = EncodeString(.GetString(.GetOrdinal("OBJECTTITLE")))
            If Not .IsDBNull(.GetOrdinal("IDCODECLASS")) Then obj.IdCodeClass = .GetInt64(.GetOrdinal("IDCODECLASS"))
            If Not .IsDBNull(.GetOrdinal("TRUSTMODELID")) Then obj.IdTrustModel = .GetInt64(.GetOrdinal("TRUSTMODELID"))
            If Not .IsDBNull(.GetOrdinal("TITREMODELE")) Then obj.ModelTitle = EncodeString(.GetString(.GetOrdinal("TITREMODELE")))

            If Not .IsDBNull(.GetOrdinal("TITLEITEM")) Then obj.TitleItem = EncodeString(.GetString(.GetOrdinal("TITLEITEM")))
            ' Flag columns are stored as single characters and turned into Boolean by
            ' SetBooleanFromChar; Save writes them back through GetCharFromBoolean.
            If Not .IsDBNull(.GetOrdinal("GENERATERESOLUTION")) Then obj.GenerateNoResolution = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERATERESOLUTION"))))
            If Not .IsDBNull(.GetOrdinal("REPLACETITLEBYFORM")) Then obj.ReplaceSectionTitleByForm = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("REPLACETITLEBYFORM"))))
            If Not .IsDBNull(.GetOrdinal("RESOFOLDERIDGD")) Then obj.ResoFolderIdGD = .GetInt64(.GetOrdinal("RESOFOLDERIDGD"))
            If Not .IsDBNull(.GetOrdinal("TITLEITEM_2")) Then obj.TitleItem2 = EncodeString(.GetString(.GetOrdinal("TITLEITEM_2")))
            If Not .IsDBNull(.GetOrdinal("INCLUDEDETAILFORMINDIARY")) Then obj.IncludeDetailFormInDiary = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("INCLUDEDETAILFORMINDIARY"))))
            If Not .IsDBNull(.GetOrdinal("CODECLASSIDCSP")) Then obj.CodeClassIdCSP = .GetInt64(.GetOrdinal("CODECLASSIDCSP"))
            If Not .IsDBNull(.GetOrdinal("HIDEFORM")) Then obj.HideForm = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HIDEFORM"))))

            'chargement du code classification COURANT
            Dim objCodeClassification As New CodeClassification
            ' Code and title come from the CALENDRIER join, so they describe the code linked to
            ' the form's object, which is separate from the CODECLASSIDCSP column read above.
            If Not .IsDBNull(.GetOrdinal("CODE")) Then objCodeClassification.Code = EncodeString(.GetString(.GetOrdinal("CODE")))
            If Not .IsDBNull(.GetOrdinal("TITRECODE")) Then objCodeClassification.Titre = EncodeString(.GetString(.GetOrdinal("TITRECODE")))
            ' CodeFormat is read only after Code and Titre have been assigned, and the raw Code
            ' and Titre are also copied onto the form.
            obj.CodeClassification = objCodeClassification.CodeFormat

            obj.Code = objCodeClassification.Code
            obj.CodeTitle = objCodeClassification.Titre


        End With

        ' Loading controls issues a further query on the same session while the caller's reader is
        ' still open. GetAll with loadAllInfos therefore runs one extra query for each row it
        ' returns.
        If loadAllInfos Then

            'Chargement des contrôles
            Dim objDynamicFormControlDAL As New OracleDynamicFormControlDAL(Me.Session)
            obj.Controls = objDynamicFormControlDAL.GetAll(obj.Id)

        End If

        Return obj

    End Function

    ''' <summary>
    ''' Builds a DynamicFormLink from a reader that must expose OBJECTID, HTML and OBJECTID_TEMPLATE
    ''' columns; both Id and IdObjet take OBJECTID.
    ''' </summary>
    Private Function CreateDynamicFormLinkFromDataReader(ByRef objReader As OracleDataReader) As DynamicFormLink
        Dim obj As New DynamicFormLink

        With objReader
            obj.Id = .GetInt64(.GetOrdinal("Objectid"))
            obj.IdObjet = obj.Id

            If Not .IsDBNull(.GetOrdinal("HTML")) Then obj.HTML = EncodeString(.GetString(.GetOrdinal("HTML")))

            If Not .IsDBNull(.GetOrdinal("OBJECTID_TEMPLATE")) Then
                ' The template is loaded in full through Get, controls included. A template id
                ' with no matching joined row makes Get throw RecordInexistantException out of
                ' this method.
                obj.DynamicFormTemplate = [Get](.GetInt64(.GetOrdinal("OBJECTID_TEMPLATE")), True)
            End If
        End With

        Return obj

    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Loads one form by id with the same joins as SQL_SELECT but without GetAll's filters, so
    ''' hidden forms and forms whose object is marked deleted are still returned. If the object has
    ''' several CALENDRIER rows, only the first row read is used.
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllInfos As Boolean) As DynamicForm Implements IBaseDal(Of DynamicForm).Get
        Dim objForm As New DynamicForm

        Dim sSQL As String = "SELECT    CSP_DYNAMICFORM.OBJECTID, CSP_DYNAMICFORM.TRUSTMODELID, CSP_DYNAMICFORM.CREELE, CSP_DYNAMICFORM.CREEPAR, " & _
                                "   CSP_DYNAMICFORM.CREEPAR, CSP_DYNAMICFORM.MODIFIELE, CSP_DYNAMICFORM.MODIFIEPAR, CSP_DYNAMICFORM.TITLEITEM, CSP_DYNAMICFORM.GENERATERESOLUTION, CSP_DYNAMICFORM.REPLACETITLEBYFORM, CSP_DYNAMICFORM.RESOFOLDERIDGD, CSP_DYNAMICFORM.TITLEITEM_2, CSP_DYNAMICFORM.INCLUDEDETAILFORMINDIARY, CSP_DYNAMICFORM.CODECLASSIDCSP, CSP_DYNAMICFORM.HIDEFORM, " & _
                                "   OBJET.TITRE AS OBJECTTITLE, " & _
                                "   CODECLASSIFICATION.ID as IDCODECLASS, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE AS TITRECODE, " & _
                                "   CSP_TRUSTMODEL.MODELTITLE AS TITREMODELE " & _
                                "from CSP_DYNAMICFORM " & _
                                    "INNER JOIN OBJET ON CSP_DYNAMICFORM.OBJECTID = OBJET.ID " & _
                                    "INNER JOIN CALENDRIER ON CALENDRIER.IDOBJET = CSP_DYNAMICFORM.OBJECTID " & _
                                    "INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
                                    "LEFT OUTER JOIN CSP_TRUSTMODEL ON CSP_DYNAMICFORM.TRUSTMODELID = CSP_TRUSTMODEL.IDMODEL " & _
                                "WHERE OBJECTID = :objectid"

        Dim objReader As OracleDataReader = Nothing
        Dim oCmd As OracleCommand = Nothing

        Try
            'création de la commande
            oCmd = OracleCommon.CreateOracleTextCommand(sSQL, Me.DataSourceConnection)

            'ajout de la commande à la transaction
            Me.Session.BindToTransaction(oCmd)

            'ajout des parametres
            OracleCommon.AddParamToCommand(oCmd, "objectid", OracleDbType.Int64, id)

            'execution
            objReader = oCmd.ExecuteReader()

            ' build Object
            If objReader.Read Then
                objForm = CreateDynamicFormFromDataReader(objReader, loadAllInfos)
            Else
                ' A missing row is reported as RecordInexistantException. This also happens when
                ' the form row exists but an inner-joined row is absent, a case where
                ' IsDynamicFormExist still answers True.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to dynanmic form ID #" & id)
            End If

        Catch ex As RecordInexistantException
            ' Rethrown unchanged and without logging, so callers can tell a missing record apart
            ' from a data access failure.
            Throw

        Catch SQLex As DALException
            ' A DALException from deeper calls, such as the controls DAL, is logged and passed on
            ' without a second wrapping.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", SQLex)
            Throw

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", Ex)
            ' Any other exception is wrapped once in DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & Ex.Message, Ex)

        Finally
            'libérer les objets utilisés
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                ' The reader is closed before the command is disposed, on both the success and the
                ' failure path.
                objReader.Close()
                objReader.Dispose()
            End If

            If Not oCmd Is Nothing Then oCmd.Dispose()

        End Try

        ' Reached only after a row was mapped, since the no-row case throws.
        Return objForm

    End Function
    ''' <summary>
    ''' Lists forms matching optional filters. typeSearch must be non-null whenever textSearch is
    ''' non-empty, because ToLower is called on it.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllInfos As Boolean, ByVal idConvention As Long) As SortableBindingList(Of DynamicForm) Implements IBaseDal(Of DynamicForm).GetAll

        Dim objColl As New SortableBindingList(Of DynamicForm)
        Dim objReader As OracleDataReader = Nothing
        Dim oCmd As OracleCommand = Nothing
        Dim oSQL As New StringBuilder

        Try
            'création de la commande
            oCmd = CreateOracleTextCommand(SQL_SELECT, Me.DataSourceConnection)

            'ajout de la commande à la transaction
            Me.Session.BindToTransaction(oCmd)
            ' Always appended, so every listing excludes forms whose object has SUPPRIME = 'O' and
            ' forms with HIDEFORM equal to 1. The filters added later are joined with and.
            oSQL.Append(" where OBJET.SUPPRIME <> 'O' and CSP_DYNAMICFORM.HIDEFORM <> 1")

            If Not String.IsNullOrEmpty(textSearch) Then

                oSQL.Append(" and ")

                ' typeSearch is compared case-insensitively. For example, 'TitleModelForm',
                ' 'CodeClassification' and 'Id' select the title, code-or-title and id conditions.
                If typeSearch.ToLower = "titlemodelform" Then
                    oSQL.Append(" UPPER(OBJET.titre) like :textSearch ")
                ElseIf typeSearch.ToLower = "codeclassification" Then
                    oSQL.Append(" (UPPER(CODECLASSIFICATION.code) like :textSearch or UPPER(CODECLASSIFICATION.titre) like :textSearch) ")
                ElseIf typeSearch.ToLower = "id" Then
                    oSQL.Append("CSP_DYNAMICFORM.OBJECTID like :textSearch")
                End If

                ' Title and code searches become prefix matches: "rapport" is sent as "RAPPORT%",
                ' while "Rap%" keeps its own wildcard and becomes "RAP%". Id searches get no
                ' wildcard, so LIKE compares the whole id text. Trim runs before the % is added, so
                ' "abc " becomes "ABC%".
                If Not typeSearch.ToLower = "id" AndAlso Not textSearch.Trim.EndsWith("%") Then textSearch = textSearch.Trim & "%"
                ' The value is upper-cased to match the UPPER() applied to the columns, so title
                ' and code searches ignore case.
                OracleCommon.AddParamToCommand(oCmd, "textSearch", OracleDbType.Varchar2, textSearch.Trim.ToUpper)

            End If

            'Si on veut rechercher les formulaires par rapport à sa conventions
            If idConvention > 0 Then
                ' An idConvention of zero or less adds no convention filter, so forms of every
                ' convention are listed.
                oSQL.Append(" and ")
                oSQL.Append(" OBJET.idconvention = :idconv ")
                OracleCommon.AddParamToCommand(oCmd, "idconv", OracleDbType.Int64, idConvention)
            End If

            If oSQL.Length > 0 Then
                ' The filters are appended to the text of the already created command, after its
                ' parameters were added. SQL_SELECT ends with its last join, so the WHERE clause
                ' follows it directly.
                oCmd.CommandText &= oSQL.ToString
            End If

            'execution
            objReader = oCmd.ExecuteReader()

            'building
            If objReader.HasRows Then
                ' With no rows the loop is skipped and an empty list is returned, never Nothing.
                While objReader.Read()
                    objColl.Add(CreateDynamicFormFromDataReader(objReader, loadAllInfos))
                End While
            End If

        Catch SQLex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", SQLex)
            ' Unlike Get, every exception here, a DALException included, is wrapped in a new
            ' DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & SQLex.Message, SQLex)

        Finally
            'libérer les objets utilisés
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not oCmd Is Nothing Then oCmd.Dispose()

        End Try

        Return objColl

    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Sauvegarde un form dynamique avec toutes ses infos
    ''' </summary>
    ''' <param name="DynamicForm">Formulaire dynamique à sauvegarder</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[]	04/12/2008	Created
    ''' </history>
    Public Function Save(ByVal DynamicForm As DynamicForm) As DynamicForm Implements IDynamicFormDAL.Save

        ' As in Delete, the commit and rollback happen here only when this call opened the
        ' transaction.
        Dim bTransStarted As Boolean
        Dim oCmd As OracleCommand = Nothing

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransStarted = True
            Me.Session.BeginTransaction()
        End If

        Try
            With DynamicForm
                ' IdOriginal decides between insert and update. A value of 0 means the form was
                ' never stored, while a form mapped from a reader has IdOriginal equal to Id. The
                ' caller must already have set Id, since the insert writes .Id as OBJECTID and no
                ' key is generated here.
                If .IdOriginal = 0 Then
                    oCmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)
                    Me.Session.BindToTransaction(oCmd)

                    OracleCommon.AddParamToCommand(oCmd, "objectid", OracleDbType.Int64, .Id)
                    ' Zero ids are written as NULL. For example, IdTrustModel = 0 stores a null
                    ' TRUSTMODELID, which the select's outer join then reads back as no trust
                    ' model. ResoFolderIdGD and CodeClassIdCSP follow the same rule.
                    If .IdTrustModel = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "trustmodelid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "trustmodelid", OracleDbType.Int64, .IdTrustModel)
                    End If

                    ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are bound, so the
                    ' values it assigns are the ones inserted.
                    .ModifyDateCreeUserProperties()
                    ' Parameters are added in the order of the INSERT placeholders. ODP.NET binds
                    ' by position unless BindByName is set, so keep this order when editing either
                    ' the SQL or this list.
                    OracleCommon.AddParamToCommand(oCmd, "Creele", OracleDbType.Date, .CreerLe)
                    OracleCommon.AddParamToCommand(oCmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                    OracleCommon.AddParamToCommand(oCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                    OracleCommon.AddParamToCommand(oCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                    OracleCommon.AddParamToCommand(oCmd, "titleitem", OracleDbType.Varchar2, .TitleItem)
                    OracleCommon.AddParamToCommand(oCmd, "generateresolution", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.GenerateNoResolution))
                    OracleCommon.AddParamToCommand(oCmd, "replacetitlebyform", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ReplaceSectionTitleByForm))
                    If .ResoFolderIdGD = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "resofolderidgd", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "resofolderidgd", OracleDbType.Int64, .ResoFolderIdGD)
                    End If

                    ' Both Nothing and an empty TitleItem2 are stored as NULL.
                    If String.IsNullOrEmpty(.TitleItem2) Then
                        OracleCommon.AddParamToCommand(oCmd, "titleitem_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "titleitem_2", OracleDbType.Varchar2, .TitleItem2)
                    End If
                    OracleCommon.AddParamToCommand(oCmd, "includedetailformindiary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IncludeDetailFormInDiary))
                    If .CodeClassIdCSP = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "codeclassidcsp", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "codeclassidcsp", OracleDbType.Int64, .CodeClassIdCSP)
                    End If

                    OracleCommon.AddParamToCommand(oCmd, "hideform", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HideForm))

                    oCmd.ExecuteNonQuery()

                Else
                    ' The update sets every column except OBJECTID, CREELE and CREEPAR.
                    oCmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                    Me.Session.BindToTransaction(oCmd)

                    If .IdTrustModel = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "trustmodelid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "trustmodelid", OracleDbType.Int64, .IdTrustModel)
                    End If

                    ' Only the modification stamp is refreshed on update.
                    .ModifyDateModifUserProperties()
                    OracleCommon.AddParamToCommand(oCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                    OracleCommon.AddParamToCommand(oCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                    OracleCommon.AddParamToCommand(oCmd, "titleitem", OracleDbType.Varchar2, .TitleItem)
                    OracleCommon.AddParamToCommand(oCmd, "generateresolution", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.GenerateNoResolution))
                    OracleCommon.AddParamToCommand(oCmd, "replacetitlebyform", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ReplaceSectionTitleByForm))
                    If .ResoFolderIdGD = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "resofolderidgd", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "resofolderidgd", OracleDbType.Int64, .ResoFolderIdGD)
                    End If

                    If String.IsNullOrEmpty(.TitleItem2) Then
                        OracleCommon.AddParamToCommand(oCmd, "titleitem_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "titleitem_2", OracleDbType.Varchar2, .TitleItem2)
                    End If
                    OracleCommon.AddParamToCommand(oCmd, "includedetailformindiary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IncludeDetailFormInDiary))
                    If .CodeClassIdCSP = 0 Then
                        OracleCommon.AddParamToCommand(oCmd, "codeclassidcsp", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oCmd, "codeclassidcsp", OracleDbType.Int64, .CodeClassIdCSP)
                    End If

                    OracleCommon.AddParamToCommand(oCmd, "hideform", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.HideForm))
                    ' objectid is added last because it fills the WHERE placeholder at the end of
                    ' SQL_UPDATE.
                    OracleCommon.AddParamToCommand(oCmd, "objectid", OracleDbType.Int64, .Id)

                    oCmd.ExecuteNonQuery()

                End If

                'Sauvegarde des contrôles du formulaire
                Dim objDynamicFormControlDAL As New OracleDynamicFormControlDAL(Me.Session)
                ' Controls are saved under the form's Id on the same session and inside the same
                ' transaction. When this call owns the transaction, a failure here also rolls back
                ' the form row.
                objDynamicFormControlDAL.SaveAll(.Controls, .Id)

            End With

            'Commit de la transaction
            If bTransStarted Then Me.Session.CommitTransaction()
            ' Set only after the whole save has succeeded, so a failed insert keeps IdOriginal at
            ' 0 and a retry inserts again. When the caller owns the transaction, this runs before
            ' the caller commits.
            DynamicForm.IdOriginal = DynamicForm.Id

        Catch SQLex As Exception
            ' Any failure, including one in the controls DAL, rolls back a transaction opened here
            ' and is wrapped in DALException.
            If bTransStarted Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction Save'", SQLex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & SQLex.Message, SQLex)

        Finally
            If Not (oCmd Is Nothing) Then oCmd.Dispose()
        End Try

        ' The same instance is returned, with IdOriginal set to Id once saved.
        Return DynamicForm
    End Function
#End Region

    ''' <summary>
    ''' Single-argument form of Get, which always loads the form's controls.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As DynamicForm Implements IDynamicFormDAL.[Get]
        Return [Get](id, True)
    End Function

    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of DynamicForm) Implements IDynamicFormDAL.GetAll
        ' Lists all visible forms of a convention, with no text filter and with controls loaded
        ' for each one.
        Return GetAll(Nothing, Nothing, True, idConvention)
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of DynamicForm) Implements IDynamicFormDAL.GetAll
        ' Same listing as the overload above, with the caller choosing whether controls are
        ' loaded.
        Return GetAll(Nothing, Nothing, loadAllChild, idConvention)
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of DynamicForm) Implements IDynamicFormDAL.GetAll
        ' Text search that loads controls for every match.
        Return GetAll(typeSearch, textSearch, True, idConvention)
    End Function

#Region " Functions IsExist, IsUsed, IsUsedInDynamicFormTemplate"
    ''' <summary>
    ''' Return id folder is a form have been used in a convocation
    ''' </summary>
    ''' <param name="Id">Document Id</param>
    ''' <returns> Id folder</returns>
    Private Function UseFormInGenerateSchedule(ByVal Id As Long) As Long Implements IDynamicFormDAL.UseFormInGenerateSchedule

        ' Stays 0 when no council item links to the form, so 0 means the form is not used in a
        ' generated schedule.
        Dim idFolder As Long = 0
        Dim oCmd As OracleCommand = Nothing
        ' Follows CSP_DynamicFormLink to its council item and then to the council. It matches
        ' links whose own object is the given id and links whose template is that id.
        Dim sSql As String = "SELECT CSP_COUNCIL.IDFOLDER FROM CSP_DynamicFormLink " & _
            "INNER JOIN CSP_COUNCILITEM ON CSP_COUNCILITEM.OBJECTID = CSP_DynamicFormLink.ObjectId " & _
            "INNER JOIN CSP_COUNCIL ON CSP_COUNCIL.Id = CSP_COUNCILITEM.CSP_COUNCILID " & _
            "            WHERE CSP_DynamicFormLink.ObjectId = :Id OR CSP_DynamicFormLink.ObjectId_Template = :Id "

        Dim objReader As OracleDataReader = Nothing

        Try

            oCmd = OracleCommon.CreateOracleTextCommand(sSql, Me.DataSourceConnection)
            Me.Session.BindToTransaction(oCmd)
            OracleCommon.AddParamToCommand(oCmd, "id", OracleDbType.Int64, Id)
            ' SingleRow reads at most one row. With several matching councils and no ORDER BY, the
            ' IDFOLDER returned is not fixed.
            objReader = oCmd.ExecuteReader(CommandBehavior.SingleRow)

            If objReader.Read() Then
                idFolder = objReader.GetInt64(objReader.GetOrdinal("IDFOLDER"))
            End If

            Return idFolder

        Catch Ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction '[UseFormInGenerateSchedule]'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[UseFormInGenerateSchedule]") & Ex.Message, Ex)

        Finally

            'libérer les objets utilisés
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not oCmd Is Nothing Then oCmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Although private, this method is reachable through IDynamicFormDAL because it implements
    ''' that interface member; the same holds for the other two methods in this region.
    ''' </summary>
    Private Function IsUsedInDynamicFormTemplate(ByVal Id As Long) As Boolean Implements IDynamicFormDAL.IsUsedInDynamicFormTemplate
        Dim oCmd As OracleCommand = Nothing
        Dim bResult As Boolean = False

        ' ROWNUM = 1 lets Oracle stop at the first link that uses the id as a template, since only
        ' the existence of a row matters.
        Dim sSql As String = "select OBJECTID from CSP_DynamicFormLink where CSP_DynamicFormLink.ObjectId_Template = :Id and ROWNUM = 1"

        Dim objReader As OracleDataReader = Nothing

        Try
            oCmd = OracleCommon.CreateOracleTextCommand(sSql, Me.DataSourceConnection)
            Me.Session.BindToTransaction(oCmd)
            OracleCommon.AddParamToCommand(oCmd, "id", OracleDbType.Int64, Id)
            objReader = oCmd.ExecuteReader(CommandBehavior.SingleRow)

            If objReader.Read() Then
                bResult = True
            End If

            Return bResult

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[IsUsedInDynamicFormTemplate]'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[IsUsedInDynamicFormTemplate]") & Ex.Message, Ex)
        Finally
            'libérer les objets utilisés
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not oCmd Is Nothing Then oCmd.Dispose()
        End Try

    End Function

    Private Function IsDynamicFormExist(ByVal Id As Long) As Boolean Implements IDynamicFormDAL.IsDynamicFormExist
        Dim oCmd As OracleCommand = Nothing

        ' Counts rows in CSP_DYNAMICFORM alone, without the joins used by Get. A form can
        ' therefore exist here and still make Get throw RecordInexistantException.
        Dim sSql As String = "select count(*) from csp_dynamicform where objectid = :idObject "

        Try
            oCmd = OracleCommon.CreateOracleTextCommand(sSql, Me.DataSourceConnection)
            Me.Session.BindToTransaction(oCmd)
            OracleCommon.AddParamToCommand(oCmd, "idObject", OracleDbType.Int64, Id)
            ' count(*) returns one row even when nothing matches, so ExecuteScalar always yields a
            ' number, and any count above 0 means the form exists.
            Return CLng(oCmd.ExecuteScalar) > 0

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormExist'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsDynamicFormExist") & Ex.Message, Ex)
        Finally
            'libérer les objets utilisés
            If Not oCmd Is Nothing Then oCmd.Dispose()
        End Try
    End Function

#End Region

End Class
End Namespace
