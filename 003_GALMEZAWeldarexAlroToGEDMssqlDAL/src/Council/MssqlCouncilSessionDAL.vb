' Reads and writes council sessions in CSP_Council with SqlClient commands on the session's
' connection, and enlists every command in the session's transaction. Save and Delete open and
' finish their own transaction only when the caller has none. Save stores the minutes header and
' footer content, either as dataFichier rows or as disk files, before it binds the row's columns.
' Reads build CouncilSession objects through CreateCouncilSessionFromDataReader, which resolves
' the assembly type through another DAL and, when asked, loads councillors and items through two
' more DALs that are obtained lazily from the factory. A separate report query flattens sessions,
' items, notes and councillors into one CouncilSession per joined row, and most failures are
' logged and rethrown as DALException carrying the command name.
Imports System.Configuration
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports System.Data.SqlClient

Namespace Council
''' <summary>
''' Implements ICouncilSessionDAL on top of BaseDAL. From the base class, Session supplies the
''' connection and transaction, and Factory supplies the related DALs used for assembly types,
''' councillors and items.
''' </summary>
Public Class MssqlCouncilSessionDAL
    Inherits BaseDAL
    Implements ICouncilSessionDAL

#Region " Constantes "

    ''' <summary>
    ''' Format string for wrapped errors. {0} receives the method name and the original exception
    ''' message is appended after it. For example, a failed delete yields "...execute the 'Delete'
    ''' command on the Mssql data source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Removes only the CSP_Council row. Delete removes the dataFichier rows or disk files holding
    ''' the minutes header and footer afterwards, through DeleteMinutesContent.
    ''' </summary>
    Private Const SQL_DELETE As String = "DELETE FROM CSP_Council WHERE Id = @Id"

    Private Const SQL_INSERT As String = "INSERT INTO CSP_Council " &
                                        "(ASSEMBLYTYPEID, COUNCILDATE, GENERALDIRECTOR, RESOLUTIONGENERATE, SESSIONPRESIDENT, " &
                                        "RESOLUTIONGENERATEDATE, ISMAYOR, ISSUBSTITUTEMAYOR, GENERALDIRECTORABSENT, " &
                                        "CLERK, CLERKABSENT, ASSISTANTCLERK, FIRSTNUMPAGE_MINUTES, IDOBJECTMINUTES, " &
                                        "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, MINUTESHTML, COUNCILCOMPLETED, " &
                                        "MINHEADERID, MINHEADERNOMFICHIER, MINHEADERNOMUNIQUE, MINFOOTERID, MINFOOTERNOMFICHIER, MINFOOTERNOMUNIQUE, " &
                                        "OTHERPRESENCES, RESOLUTION_NUMBER_STATIC_PART, IDFOLDER, NAME, SCHEDULE_GENERATE, DATETIMEMEETING, SHOWINCUSTOMVIEW, DATETIMEMEETING_2, OTHERPRESENCES_2, COUNCIL_NUMBER) " &
                                        "VALUES (@assemblytypeid, @councildate, @generaldirector, @resolutiongenerate, @sessionpresident, " &
                                        "@resolutiongeneratedate, @ismayor, @issubstitutemayor, @generaldirectorabsent, " &
                                        "@clerk, @clerkabsent, @assistantclerk, @firstnumpage_minutes, @idobjectminutes, " &
                                        "@creele, @creepar, @modifiele, @modifiepar, @minuteshtml, @councilcompleted, " &
                                        "@minheaderid, @minheadernomfichier, @minheadernomunique, @minfooterid, @minfooternomfichier, @minfooternomunique, " &
                                        "@otherpresences, @resolution_number_static_part, @idfolder, @name, @schedule_generate, @datetimemeeting, @showincustomview, @datetimemeeting_2, @otherpresences_2, @councilnumber) SET  @Id = SCOPE_IDENTITY()"

    ''' <summary>
    ''' Sets every column written by the insert except CREELE and CREEPAR, so the creation audit
    ''' stays as first saved. Only ModifieLe and ModifiePar are refreshed.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_Council SET " &
                                        "ASSEMBLYTYPEID=@assemblytypeid, COUNCILDATE=@councildate, " &
                                        "GENERALDIRECTOR=@generaldirector, RESOLUTIONGENERATE=@resolutiongenerate, " &
                                        "SESSIONPRESIDENT=@sessionpresident, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, RESOLUTIONGENERATEDATE=@resolutiongeneratedate, ISMAYOR=@ismayor, " &
                                        "ISSUBSTITUTEMAYOR=@issubstitutemayor, GENERALDIRECTORABSENT=@generaldirectorabsent, " &
                                        "CLERK=@clerk, CLERKABSENT=@clerkabsent, ASSISTANTCLERK=@assistantclerk, " &
                                        "FIRSTNUMPAGE_MINUTES=@firstnumpage_minutes, IDOBJECTMINUTES=@idobjectminutes, MINUTESHTML=@minuteshtml, " &
                                        "COUNCILCOMPLETED=@councilcompleted, MINHEADERID=@minheaderid, MINHEADERNOMFICHIER=@minheadernomfichier, " &
                                        "MINHEADERNOMUNIQUE=@minheadernomunique, MINFOOTERID=@minfooterid, MINFOOTERNOMFICHIER=@minfooternomfichier, MINFOOTERNOMUNIQUE=@minfooternomunique, " &
                                        "OTHERPRESENCES=@otherpresences, RESOLUTION_NUMBER_STATIC_PART=@resolution_number_static_part, IDFOLDER=@idfolder, " &
                                        "NAME=@name, SCHEDULE_GENERATE=@schedule_generate, " &
                                        "DATETIMEMEETING=@datetimemeeting, SHOWINCUSTOMVIEW=@showincustomview, DATETIMEMEETING_2=@datetimemeeting_2, OTHERPRESENCES_2=@otherpresences_2, COUNCIL_NUMBER=@councilnumber " &
                                        "WHERE Id = @id "

    ''' <summary>
    ''' Base select with no WHERE clause; GetAll and GetAllInCustomView append their own
    ''' restriction. CreateCouncilSessionFromDataReader looks up this column list by name, including
    ''' the O.Titre alias FolderName, so dropping a column makes that mapper throw. The inner join
    ''' to OBJET leaves out any council whose IDFOLDER is NULL or points to no OBJET row.
    ''' </summary>
    Private Const SQL_SELECT As String =
        "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, " &
        "CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, CSP_Council.CREELE, CSP_Council.CREEPAR, " &
        "CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " &
        "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, CSP_Council.CLERK, CSP_Council.CLERKABSENT, " &
        "CSP_Council.ASSISTANTCLERK, CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " &
        "CSP_Council.COUNCILCOMPLETED, " &
        "CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, CSP_Council.MINHEADERNOMUNIQUE, " &
        "CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, CSP_Council.MINFOOTERNOMUNIQUE, " &
        "CSP_Council.OTHERPRESENCES, CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, " &
        "CSP_Council.NAME, CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " &
        "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " &
        "CSP_Council.COUNCIL_NUMBER " &
        "FROM CSP_Council " &
        "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID "

    Private Const SQL_SELECT_LIST_IN_FUTURE As String =
        "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, " _
        & "CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, CSP_Council.CREELE, CSP_Council.CREEPAR, " _
        & "CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " _
        & "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, CSP_Council.CLERK, CSP_Council.CLERKABSENT, " _
        & "CSP_Council.ASSISTANTCLERK, CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " _
        & "CSP_Council.COUNCILCOMPLETED, " _
        & "CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, CSP_Council.MINHEADERNOMUNIQUE, " _
        & "CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, CSP_Council.MINFOOTERNOMUNIQUE, " _
        & "CSP_Council.OTHERPRESENCES, CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, " _
        & "CSP_Council.NAME, CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " _
        & "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " _
        & "CSP_Council.COUNCIL_NUMBER " _
        & "FROM CSP_Council " _
        & "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " _
        & "WHERE O.idconvention = @idconvention and CSP_Council.COUNCILDATE > @cutoffDate"

    ''' <summary>
    ''' Report query with one row per combination of item, note and councillor. CSP_COUNCILITEM is
    ''' inner-joined, so sessions with no item are absent. Notes and councillors are left-joined, so
    ''' they multiply rows: a session with two items, the first having two notes and the second
    ''' none, and three linked councillors gives (2 + 1) × 3 = 9 rows. ID is selected three times,
    ''' which is why the report mapper takes the session key from CSP_COUNCILID.
    ''' </summary>
    Private Const SQL_CouncilDtl As String =
        "SELECT " _
        & "CSP_COUNCIL.ID, CSP_COUNCIL.NAME, CSP_COUNCIL.ASSEMBLYTYPEID, CSP_COUNCIL.COUNCILDATE, " _
        & "CSP_COUNCIL.SESSIONPRESIDENT, CSP_COUNCIL.ISMAYOR, CSP_COUNCIL.ISSUBSTITUTEMAYOR, " _
        & "        CSP_COUNCIL.GENERALDIRECTOR, CSP_COUNCIL.GENERALDIRECTORABSENT, CSP_COUNCIL.CLERK, CSP_COUNCIL.CLERKABSENT, CSP_COUNCIL.ASSISTANTCLERK," _
        & "        CSP_ASSEMBLY_TYPE.TITLE," _
        & "        CSP_COUNCILITEM.ID, CSP_COUNCILITEM.CSP_COUNCILID, CSP_COUNCILITEM.RESOLUTIONNUMBER," _
        & "        CSP_COUNCILITEM.PROPOSEDBYID, COUNCILLOR_PROPOSEDBYDID.COUNCILLOR_NAME as CNameProposedBy," _
        & "        CSP_COUNCILITEM.SUPPORTEDBYID, COUNCILLOR_SUPPORTEDBYID.COUNCILLOR_NAME as CNameSupportedBy, CSP_COUNCILITEM.NUMBERLINE, CSP_COUNCILITEM.ITEMTEXT, CSP_COUNCILITEM.ORDERNUMBER," _
        & "        CSP_COUNCILITEMNOTES.ID, CSP_COUNCILITEMNOTES.COUNCILITEMID, CSP_COUNCILITEMNOTES.NOTES, CSP_COUNCILITEMNOTES.NOTETYPE, CSP_COUNCILITEMNOTES.NOTES_2," _
        & "        CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID, CSP_COUNCILLOR.COUNCILLOR_NUMBER, CSP_COUNCILLOR.COUNCILLOR_NAME, CSP_COUNCIL.COUNCIL_NUMBER " _
        & "FROM" & vbTab & "CSP_COUNCIL " _
        & "       INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " _
        & "       INNER JOIN CSP_ASSEMBLY_TYPE ON CSP_COUNCIL.ASSEMBLYTYPEID = CSP_ASSEMBLY_TYPE.ID " _
        & "       INNER JOIN CSP_COUNCILITEM ON CSP_COUNCIL.ID = CSP_COUNCILITEM.CSP_COUNCILID " _
        & "       LEFT OUTER JOIN CSP_COUNCILITEMNOTES ON CSP_COUNCILITEM.ID = CSP_COUNCILITEMNOTES.COUNCILITEMID " _
        & "       LEFT OUTER JOIN CSP_COUNCILLOR as COUNCILLOR_PROPOSEDBYDID ON CSP_COUNCILITEM.PROPOSEDBYID = COUNCILLOR_PROPOSEDBYDID.ID " _
        & "       LEFT OUTER JOIN CSP_COUNCILLOR as COUNCILLOR_SUPPORTEDBYID ON CSP_COUNCILITEM.SUPPORTEDBYID = COUNCILLOR_SUPPORTEDBYID.ID  " _
        & "       LEFT OUTER JOIN CSP_COUNCILCOUNCILLOR ON CSP_COUNCIL.ID = CSP_COUNCILCOUNCILLOR.CSP_COUNCILID " _
        & "       LEFT OUTER JOIN CSP_COUNCILLOR ON CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID = CSP_COUNCILLOR.ID  " _
        & " WHERE  O.IDCONVENTION = @IdConvention"

    ''' <summary>
    ''' Shared by all instances of the class; the catch blocks log through it before rethrowing.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Casts the session's connection. CType raises InvalidCastException if the session holds
    ''' another connection type. Every command in the class is created on this connection and then
    ''' bound to the session transaction.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Backing field for the assembly-type DAL. It stays Nothing until the first row is mapped.
    ''' </summary>
    Private m_MssqlCouncilSessionAssemblyTypeDAL As ICouncilSessionAssemblyTypeDAL

    ''' <summary>
    ''' Created once per instance on first use, through the factory, and handed this DAL's Session.
    ''' CreateCouncilSessionFromDataReader calls it for each row whose ASSEMBLYTYPEID is not NULL.
    ''' </summary>
    Private ReadOnly Property councilSessionAssemblyTypeDAL As ICouncilSessionAssemblyTypeDAL
        Get
            If m_MssqlCouncilSessionAssemblyTypeDAL Is Nothing Then m_MssqlCouncilSessionAssemblyTypeDAL = CType(Factory.GetDAL(Session, "councilsessionassemblytype"), ICouncilSessionAssemblyTypeDAL)
            Return m_MssqlCouncilSessionAssemblyTypeDAL
        End Get
    End Property

    Private m_MssqlCouncilSession_CouncillorDAL As ICouncilSession_CouncillorDAL

    ''' <summary>
    ''' Lazily obtained councillor-link DAL. Save uses it to write the Councillors list, and the row
    ''' mapper uses it to read that list back.
    ''' </summary>
    Private ReadOnly Property CouncilSession_CouncillorDAL As ICouncilSession_CouncillorDAL
        Get
            If m_MssqlCouncilSession_CouncillorDAL Is Nothing Then m_MssqlCouncilSession_CouncillorDAL = CType(Factory.GetDAL(Session, "CouncilSession_Councillor"), ICouncilSession_CouncillorDAL)
            Return m_MssqlCouncilSession_CouncillorDAL
        End Get
    End Property

    Private m_MssqlCouncilSessionItemDAL As ICouncilSessionItemDAL

    ''' <summary>
    ''' Lazily obtained item DAL. Save writes each item through it, and the row mapper loads Items
    ''' through it when loadItems is True.
    ''' </summary>
    Private ReadOnly Property CouncilSessionItemDAL As ICouncilSessionItemDAL
        Get
            If m_MssqlCouncilSessionItemDAL Is Nothing Then m_MssqlCouncilSessionItemDAL = CType(Factory.GetDAL(Session, "councilsessionitem"), ICouncilSessionItemDAL)
            Return m_MssqlCouncilSessionItemDAL
        End Get
    End Property

#End Region

#Region " Méthodes Create, Delete, Get, GetAll, GetCount, Update "

    ''' <summary>
    ''' Deletes a session together with its minutes header and footer content. It returns True or
    ''' throws DALException; it never returns False.
    ''' </summary>
    Public Function Delete(id As Long) As Boolean Implements ICouncilSessionDAL.Delete

        Dim internalTransactionOpened As Boolean
        Dim cmd As SqlCommand = Nothing
        ' A transaction is opened here only when the caller has none. internalTransactionOpened
        ' then makes this method the only one to commit or roll it back; inside a caller's
        ' transaction, the caller decides.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            internalTransactionOpened = True
            Session.BeginTransaction()
        End If
        Try
            ' The row is read before it is deleted because the header and footer references live
            ' in that row. Items are not loaded, since only those four fields are needed. An
            ' unknown id makes Get throw RecordInexistantException, which the generic catch below
            ' turns into a rollback and a DALException.
            Dim oCouncilSession As CouncilSession = [Get](id, False)
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
            ' Enlists the command in the session's current transaction, so the delete commits or
            ' rolls back together with the dataFichier deletions that follow.
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)
            cmd.ExecuteNonQuery()
            ' Runs after the row deletion. The dataFichier deletions join the same transaction,
            ' while removing a file from disk happens outside the database transaction.
            DeleteMinutesContent(oCouncilSession.MinutesHeaderID, oCouncilSession.MinutesHeaderNomUnique)
            DeleteMinutesContent(oCouncilSession.MinutesFooterID, oCouncilSession.MinutesFooterNomUnique)
            If internalTransactionOpened Then Session.CommitTransaction()
            Return True
        Catch ex As Exception
            ' Any failure, including a missing record, undoes the database work only if this
            ' method opened the transaction. The original exception is kept as InnerException.
            If internalTransactionOpened Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A header or footer with a non-zero id has its dataFichier row deleted within the session's
    ''' transaction. Otherwise the disk copy is removed, if one is named.
    ''' </summary>
    Private Sub DeleteMinutesContent(ByVal rawDataId As Long, ByVal nomUnique As String)
        ' An id of 0 means there is no dataFichier row. For example, a header stored on disk has
        ' MinutesHeaderID 0 and a MinutesHeaderNomUnique, so only the second branch runs. When
        ' both are set, only the row is deleted and the file name is ignored.
        If rawDataId <> 0 Then
            Using cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand("DELETE FROM dataFichier WHERE id = @rawDataId", DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "rawDataId", SqlDbType.BigInt, rawDataId)
                cmd.ExecuteNonQuery()
            End Using
        ElseIf Not String.IsNullOrEmpty(nomUnique) Then
            AlroToUtils.DeleteFileFromDisk(nomUnique)
        End If
    End Sub

    ''' <summary>
    ''' This single-argument form always loads councillors and items.
    ''' </summary>
    Public Overloads Function [Get](id As Long) As CouncilSession Implements ICouncilSessionDAL.Get
        Return [Get](id, True)
    End Function

    ''' <summary>
    ''' Throws RecordInexistantException when no row matches, unlike GetCouncilByIdObjectMinutes,
    ''' which returns Nothing. With loadItems False, only the CSP_Council columns, the folder title
    ''' and the assembly type are filled.
    ''' </summary>
    Public Overloads Function [Get](id As Long, loadItems As Boolean) As CouncilSession Implements ICouncilSessionDAL.Get
        Dim oCouncilSession As New CouncilSession

        ' This local string hides the class constant SQL_SELECT inside the method. It carries the
        ' same column list plus the Id filter, so the row mapper finds every column it reads.
        Dim SQL_SELECT As String = "select " &
            "CSP_Council.ID, " &
            "CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, " &
            "CSP_Council.CREELE, CSP_Council.CREEPAR, CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " &
            "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, CSP_Council.CLERK, CSP_Council.CLERKABSENT, CSP_Council.ASSISTANTCLERK, " &
            "CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, CSP_Council.COUNCILCOMPLETED, " &
            "CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, CSP_Council.MINHEADERNOMUNIQUE, " &
            "CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, CSP_Council.MINFOOTERNOMUNIQUE, " &
            "CSP_Council.OTHERPRESENCES, CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, " &
            "CSP_Council.NAME, CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " &
            "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " &
            "CSP_Council.COUNCIL_NUMBER " &
            "FROM CSP_Council " &
            "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID  WHERE CSP_Council.Id = @id"

        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            objReader = cmd.ExecuteReader
            ' Id is the table key, so at most one row is read.
            If objReader.Read() Then
                oCouncilSession = CreateCouncilSessionFromDataReader(objReader, loadItems)
            Else
                ' Callers can distinguish a missing session from a data-source failure by this
                ' exception type.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to CouncilSession ID #" & id)
            End If
        Catch inexistantEx As RecordInexistantException
            Throw
        Catch ex2 As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex2)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed. The Nothing check covers the
            ' case where ExecuteReader never returned a reader.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oCouncilSession
    End Function

    'façade

    Public Overloads Function GetAll(idConvention As Long) As SortableBindingList(Of CouncilSession) Implements IBaseDal(Of CouncilSession).GetAll
        ' Passing Nothing for both search arguments skips the name filter, so every session of the
        ' convention is returned, without items.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    'façade

    Public Overloads Function GetAll(idConvention As Long, withDtl As Boolean) As SortableBindingList(Of CouncilSession) Implements IBaseDal(Of CouncilSession).GetAll
        ' Delegates to the same three-argument call as the single-argument overload.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Lists a convention's sessions, optionally filtered by a name prefix, without loading items.
    ''' The restriction is appended to the command's own copy of the text, so SQL_SELECT itself
    ''' never changes.
    ''' </summary>
    Public Overloads Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of CouncilSession) Implements ICouncilSessionDAL.GetAll
        Dim oMinuteList As New SortableBindingList(Of CouncilSession)
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim sqlRestriction As StringBuilder = New StringBuilder
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' Every listing is scoped to one convention through the folder object joined as O.
            sqlRestriction.Append(" where O.idconvention = @idconvention ")
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            ' The search applies only when textSearch is neither Nothing nor empty. typeSearch is
            ' then dereferenced, so a Nothing typeSearch raises an exception that reaches the
            ' caller as DALException.
            If Not String.IsNullOrEmpty(textSearch) Then
                ' Only "name", in any casing, adds a condition. The match lowercases the column
                ' and uses the French_CI_AI collation, so case and accents are ignored.
                If (typeSearch.ToLower() = "name") Then
                    sqlRestriction.Append(" and ")
                    sqlRestriction.Append(" lower(CSP_Council.name) like @textSearch COLLATE French_CI_AI ")
                End If
                ' Turns the text into a prefix pattern. "Conseil" becomes "conseil%" and matches
                ' "Conseil général", while "Con%" is left as is. Characters such as _ typed in the
                ' text keep their LIKE meaning.
                If (textSearch.Chars(textSearch.Length - 1) <> "%") Then
                    textSearch = textSearch & "%"
                End If
                ' Lowercased to line up with the lower() applied to the column.
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If
            If sqlRestriction.Length > 0 Then
                ' Appended after the INNER JOIN, which is why SQL_SELECT ends without a WHERE
                ' clause.
                cmd.CommandText &= sqlRestriction.ToString
            End If
            objReader = cmd.ExecuteReader
            ' An empty result returns the empty list, never Nothing.
            If objReader.HasRows Then
                Dim oCouncilSession As CouncilSession
                While objReader.Read()
                    ' Items are not loaded for listings, but each row still triggers one
                    ' assembly-type lookup through councilSessionAssemblyTypeDAL.
                    oCouncilSession = CreateCouncilSessionFromDataReader(objReader, False)
                    oMinuteList.Add(oCouncilSession)
                End While
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oMinuteList
    End Function

    'façade

    Public Overloads Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of CouncilSession) Implements ICouncilSessionDAL.GetAll
        ' Delegates to the three-argument listing with the same search values.
        Return GetAll(typeSearch, textSearch, idConvention)
    End Function

    ''' <summary>
    ''' Private, so it is reachable only through ICouncilSessionDAL. Returns the folder ids of the
    ''' convention's sessions flagged for the custom view, in the order the server returns them, or
    ''' an empty list when there are none.
    ''' </summary>
    Private Function GetAllFolderID(idConvention As Long) As List(Of Long) Implements ICouncilSessionDAL.GetAllFolderID
        Dim ids As New List(Of Long)
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim sSQL As String = "select CSP_Council.IDFOLDER " &
            "FROM CSP_Council " &
            "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " &
            "WHERE CSP_Council.SHOWINCUSTOMVIEW = 1 and O.idconvention = @idconvention "
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            objReader = cmd.ExecuteReader
            While objReader.Read()
                ' IDFOLDER cannot be NULL here because the inner join drops NULL keys, so GetInt64
                ' is called without a DBNull check.
                ids.Add(objReader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllFolderID'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllFolderID") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return ids
    End Function

    ''' <summary>
    ''' Uses the same filter as GetAllFolderID but returns full sessions, without items, instead of
    ''' folder ids.
    ''' </summary>
    Public Function GetAllInCustomView(idConvention As Long) As SortableBindingList(Of CouncilSession) Implements ICouncilSessionDAL.GetAllInCustomView
        Dim oCouncilSessionList As New SortableBindingList(Of CouncilSession)
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim sqlRestriction As StringBuilder = New StringBuilder
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' SQL Server converts the string '1' to the bit value 1. No optional condition
            ' follows, so the restriction is a single fixed string.
            sqlRestriction.Append(" where O.idconvention = @idconvention and CSP_Council.SHOWINCUSTOMVIEW = '1'")
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)

            If sqlRestriction.Length > 0 Then
                cmd.CommandText &= sqlRestriction.ToString
            End If
            objReader = cmd.ExecuteReader
            If objReader.HasRows Then
                Dim oCouncilSession As CouncilSession
                While objReader.Read()
                    oCouncilSession = CreateCouncilSessionFromDataReader(objReader, False)
                    oCouncilSessionList.Add(oCouncilSession)
                End While
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllInCustomView'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllInCustomView") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oCouncilSessionList
    End Function

    ''' <summary>
    ''' Inserts when Id is 0 and otherwise updates by Id. In both cases the header and footer
    ''' streams are stored first. When UpdateDetailItems is set, the councillors and items are
    ''' written after the session row. Returns the same instance, now holding the new Id and file
    ''' references.
    ''' </summary>
    Public Function Save(CouncilSession As CouncilSession) As CouncilSession Implements ICouncilSessionDAL.Save

        Dim internalTransactionOpened As Boolean
        Dim cmd As SqlCommand = Nothing
        ' Same transaction ownership rule as Delete. The header and footer saves and the child
        ' DALs receive this Session, and the commit below happens only after all of them return.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            internalTransactionOpened = True
            Session.BeginTransaction()
        End If
        Try
            Dim bStoreFileIntoFileSystem As Boolean = False
            ' Decides where header and footer content goes. Only the value "TRUE" selects disk
            ' files. A missing setting yields Nothing, which does not match, so the content goes
            ' to dataFichier rows.
            If (ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE") Then bStoreFileIntoFileSystem = True
            With CouncilSession
                ' Id 0 marks an entity that has never been saved; any other value is treated as an
                ' existing CSP_Council key.
                If .Id = 0 Then
                    ' The insert command is created before the files are stored, but its
                    ' parameters are bound only after them, so the new file references reach the
                    ' row.
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(cmd)
                    'CREATION DU HEADER
                    If .MinutesHeaderInputStream IsNot Nothing Then
                        ' Rewinds the stream so the whole content is stored even if it was read
                        ' earlier.
                        .MinutesHeaderInputStream.Position = 0
                        ' In the database case, the new dataFichier id goes into MinutesHeaderID.
                        ' In the disk case, the generated unique name goes into
                        ' MinutesHeaderNomUnique. These assignments must precede the parameter
                        ' binding below, which reads those properties.
                        If Not bStoreFileIntoFileSystem Then
                            Dim oHeaderFile As DataFichier
                            oHeaderFile = New DataFichier
                            oHeaderFile.Data = .MinutesHeaderInputStream
                            oHeaderFile.Save(Session)
                            .MinutesHeaderID = oHeaderFile.Id
                        Else
                            ' The other reference is left as it was, so an entity can carry either
                            ' kind of storage reference.
                            .MinutesHeaderNomUnique = AlroToUtils.WriteFileToDisk(.MinutesHeaderInputStream)
                        End If
                        ' The stream is closed once it has been stored, and the entity still
                        ' references the closed stream afterwards.
                        .MinutesHeaderInputStream.Close()
                    End If
                    'CREATION DU FOOTER
                    If .MinutesFooterInputStream IsNot Nothing Then
                        ' The footer follows the same steps as the header, filling MinutesFooterID
                        ' or MinutesFooterNomUnique.
                        .MinutesFooterInputStream.Position = 0
                        If Not bStoreFileIntoFileSystem Then
                            Dim oHeaderFile As DataFichier
                            oHeaderFile = New DataFichier
                            oHeaderFile.Data = .MinutesFooterInputStream
                            oHeaderFile.Save(Session)
                            .MinutesFooterID = oHeaderFile.Id
                        Else
                            .MinutesFooterNomUnique = AlroToUtils.WriteFileToDisk(.MinutesFooterInputStream)
                        End If
                        .MinutesFooterInputStream.Close()
                    End If
                    ' AssemblyType must be set. A Nothing value throws here, and the save is
                    ' rolled back and reported as DALException.
                    MssqlCommun.AddParamToCommand(cmd, "ASSEMBLYTYPEID", SqlDbType.BigInt, .AssemblyType.Id)
                    MssqlCommun.AddParamToCommand(cmd, "COUNCILDATE", SqlDbType.DateTime, .CouncilSessionDate)
                    MssqlCommun.AddParamToCommand(cmd, "GENERALDIRECTOR", SqlDbType.VarChar, .GeneralDirector)
                    MssqlCommun.AddParamToCommand(cmd, "RESOLUTIONGENERATE", SqlDbType.Bit, .ResolutionGenerate)
                    MssqlCommun.AddParamToCommand(cmd, "SESSIONPRESIDENT", SqlDbType.VarChar, .SessionPresident)
                    ' A nullable date without a value is written as NULL; otherwise its value is
                    ' bound.
                    If Not .ResolutionGenerateDate.HasValue Then
                        MssqlCommun.AddParamToCommand(cmd, "resolutiongeneratedate", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "resolutiongeneratedate", SqlDbType.DateTime, .ResolutionGenerateDate)
                    End If
                    ' These flags are stored as single characters produced by GetCharFromBoolean,
                    ' while ResolutionGenerate, ScheduleGenerate and ShowInCustomView use bit
                    ' columns. The mapper converts them back with SetBooleanFromChar and
                    ' GetBoolean respectively, so changing a column's type means changing both
                    ' sides.
                    MssqlCommun.AddParamToCommand(cmd, "ISMAYOR", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsMayor))
                    MssqlCommun.AddParamToCommand(cmd, "ISSUBSTITUTEMAYOR", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSubstituteMayor))
                    MssqlCommun.AddParamToCommand(cmd, "GENERALDIRECTORABSENT", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GeneralDirectorAbsent))
                    MssqlCommun.AddParamToCommand(cmd, "CLERK", SqlDbType.VarChar, .Clerk)
                    MssqlCommun.AddParamToCommand(cmd, "CLERKABSENT", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ClerkAbsent))
                    MssqlCommun.AddParamToCommand(cmd, "ASSISTANTCLERK", SqlDbType.VarChar, .AssistantClerk)
                    ' 0 is stored as NULL. The same convention applies below to IdObjectMinutes,
                    ' the header and footer ids, and IdFolder.
                    If .FirstNumPageMinutes = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "FIRSTNUMPAGE_MINUTES", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "FIRSTNUMPAGE_MINUTES", SqlDbType.BigInt, .FirstNumPageMinutes)
                    End If
                    If .IdObjectMinutes = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "IDOBJECTMINUTES", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "IDOBJECTMINUTES", SqlDbType.BigInt, .IdObjectMinutes)
                    End If
                    ' Called just before the four audit values are read, so whatever it assigns to
                    ' them is what the insert stores.
                    .ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                    ' Empty strings and Nothing are both stored as NULL. The mapper skips NULL, so
                    ' an empty string comes back as the property's unset value.
                    If String.IsNullOrEmpty(.MinutesHTML) Then
                        MssqlCommun.AddParamToCommand(cmd, "minuteshtml", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minuteshtml", SqlDbType.VarChar, .MinutesHTML)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "COUNCILCOMPLETED", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CouncilSessionCompleted))
                    ' Holds the id just produced by the header save above when a new stream was
                    ' given; otherwise it holds the value already on the entity.
                    If .MinutesHeaderID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "minheaderid", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheaderid", SqlDbType.BigInt, .MinutesHeaderID)
                    End If
                    If String.IsNullOrEmpty(.MinutesHeaderNomFichier) Then
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomfichier", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomfichier", SqlDbType.VarChar, .MinutesHeaderNomFichier)
                    End If
                    If String.IsNullOrEmpty(.MinutesHeaderNomUnique) Then
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomunique", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomunique", SqlDbType.VarChar, .MinutesHeaderNomUnique)
                    End If
                    If .MinutesFooterID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooterid", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooterid", SqlDbType.BigInt, .MinutesFooterID)
                    End If
                    If String.IsNullOrEmpty(.MinutesFooterNomFichier) Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomfichier", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomfichier", SqlDbType.VarChar, .MinutesFooterNomFichier)
                    End If
                    If String.IsNullOrEmpty(.MinutesFooterNomUnique) Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomunique", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomunique", SqlDbType.VarChar, .MinutesFooterNomUnique)
                    End If
                    If String.IsNullOrEmpty(.OtherPresences) Then
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences", SqlDbType.VarChar, .OtherPresences)
                    End If
                    If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                        MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, .ResolutionNumberStaticPart)
                    End If
                    ' A folder id of 0 becomes NULL. Such a row is then left out of every select
                    ' here that joins OBJET, so Get would report it as missing.
                    If .IdFolder = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "idfolder", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "idfolder", SqlDbType.BigInt, .IdFolder)
                    End If
                    If String.IsNullOrEmpty(.Name) Then
                        MssqlCommun.AddParamToCommand(cmd, "name", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "name", SqlDbType.VarChar, .Name)
                    End If
                    ' Bit column bound from a Boolean and read back with GetBoolean.
                    MssqlCommun.AddParamToCommand(cmd, "schedule_generate", SqlDbType.Bit, .ScheduleGenerate)
                    ' The meeting date and time are kept as free text, not as a DateTime value.
                    If String.IsNullOrEmpty(.DateTimeMeeting) Then
                        MssqlCommun.AddParamToCommand(cmd, "DateTimeMeeting", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "DateTimeMeeting", SqlDbType.VarChar, .DateTimeMeeting)
                    End If

                    MssqlCommun.AddParamToCommand(cmd, "showincustomview", SqlDbType.Bit, .ShowInCustomView)
                    If String.IsNullOrEmpty(.DateTimeMeeting2) Then
                        MssqlCommun.AddParamToCommand(cmd, "datetimemeeting_2", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "datetimemeeting_2", SqlDbType.VarChar, .DateTimeMeeting2)
                    End If
                    If String.IsNullOrEmpty(.OtherPresences2) Then
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences_2", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences_2", SqlDbType.VarChar, .OtherPresences2)
                    End If
                    If String.IsNullOrEmpty(.CouncilNumber) Then
                        MssqlCommun.AddParamToCommand(cmd, "councilnumber", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "councilnumber", SqlDbType.VarChar, .CouncilNumber)
                    End If
                    ' Output parameter that receives SCOPE_IDENTITY() from the insert batch. It is
                    ' built by hand because its Direction has to be set.
                    Dim paramId As New SqlParameter("@Id", SqlDbType.BigInt)
                    paramId.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(paramId)
                    cmd.ExecuteNonQuery()
                    ' The key must be set before the child saves below, which link councillors and
                    ' items to CouncilSession.Id.
                    .Id = CLng(paramId.Value)
                Else
                    'CREATION DU HEADER
                    If .MinutesHeaderInputStream IsNot Nothing Then
                        ' The update path stores any new header or footer content exactly as the
                        ' insert path does, before the update command is built.
                        .MinutesHeaderInputStream.Position = 0
                        If Not bStoreFileIntoFileSystem Then
                            Dim oHeaderFile As DataFichier
                            oHeaderFile = New DataFichier
                            oHeaderFile.Data = .MinutesHeaderInputStream
                            oHeaderFile.Save(Session)
                            .MinutesHeaderID = oHeaderFile.Id
                        Else
                            .MinutesHeaderNomUnique = AlroToUtils.WriteFileToDisk(.MinutesHeaderInputStream)
                        End If
                        .MinutesHeaderInputStream.Close()
                    End If
                    'CREATION DU FOOTER
                    If .MinutesFooterInputStream IsNot Nothing Then
                        .MinutesFooterInputStream.Position = 0
                        If Not bStoreFileIntoFileSystem Then
                            Dim oHeaderFile As DataFichier
                            oHeaderFile = New DataFichier
                            oHeaderFile.Data = .MinutesFooterInputStream
                            oHeaderFile.Save(Session)
                            .MinutesFooterID = oHeaderFile.Id
                        Else
                            .MinutesFooterNomUnique = AlroToUtils.WriteFileToDisk(.MinutesFooterInputStream)
                        End If
                        .MinutesFooterInputStream.Close()
                    End If
                    ' Created only after the files are stored, so the bound MinutesHeader and
                    ' MinutesFooter references are the new ones.
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(cmd)
                    MssqlCommun.AddParamToCommand(cmd, "ASSEMBLYTYPEID", SqlDbType.BigInt, .AssemblyType.Id)
                    MssqlCommun.AddParamToCommand(cmd, "COUNCILDATE", SqlDbType.DateTime, .CouncilSessionDate)
                    MssqlCommun.AddParamToCommand(cmd, "GENERALDIRECTOR", SqlDbType.VarChar, .GeneralDirector)
                    MssqlCommun.AddParamToCommand(cmd, "RESOLUTIONGENERATE", SqlDbType.Bit, .ResolutionGenerate)
                    MssqlCommun.AddParamToCommand(cmd, "SESSIONPRESIDENT", SqlDbType.VarChar, .SessionPresident)
                    ' Refreshes the modification audit before ModifieLe and ModifiePar are read.
                    ' Creation values are not sent on update.
                    .ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    If Not .ResolutionGenerateDate.HasValue Then
                        MssqlCommun.AddParamToCommand(cmd, "resolutiongeneratedate", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "resolutiongeneratedate", SqlDbType.DateTime, .ResolutionGenerateDate)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "ISMAYOR", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsMayor))
                    MssqlCommun.AddParamToCommand(cmd, "ISSUBSTITUTEMAYOR", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSubstituteMayor))
                    MssqlCommun.AddParamToCommand(cmd, "GENERALDIRECTORABSENT", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GeneralDirectorAbsent))
                    MssqlCommun.AddParamToCommand(cmd, "CLERK", SqlDbType.VarChar, .Clerk)
                    MssqlCommun.AddParamToCommand(cmd, "CLERKABSENT", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ClerkAbsent))
                    MssqlCommun.AddParamToCommand(cmd, "ASSISTANTCLERK", SqlDbType.VarChar, .AssistantClerk)
                    If .FirstNumPageMinutes = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "FIRSTNUMPAGE_MINUTES", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "FIRSTNUMPAGE_MINUTES", SqlDbType.BigInt, .FirstNumPageMinutes)
                    End If
                    If .IdObjectMinutes = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "IDOBJECTMINUTES", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "IDOBJECTMINUTES", SqlDbType.BigInt, .IdObjectMinutes)
                    End If
                    If String.IsNullOrEmpty(.MinutesHTML) Then
                        MssqlCommun.AddParamToCommand(cmd, "minuteshtml", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minuteshtml", SqlDbType.VarChar, .MinutesHTML)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "COUNCILCOMPLETED", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CouncilSessionCompleted))
                    If .MinutesHeaderID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "minheaderid", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheaderid", SqlDbType.BigInt, .MinutesHeaderID)
                    End If
                    If String.IsNullOrEmpty(.MinutesHeaderNomFichier) Then
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomfichier", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomfichier", SqlDbType.VarChar, .MinutesHeaderNomFichier)
                    End If
                    If String.IsNullOrEmpty(.MinutesHeaderNomUnique) Then

                        MssqlCommun.AddParamToCommand(cmd, "minheadernomunique", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minheadernomunique", SqlDbType.VarChar, .MinutesHeaderNomUnique)
                    End If
                    If .MinutesFooterID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooterid", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooterid", SqlDbType.BigInt, .MinutesFooterID)
                    End If
                    If String.IsNullOrEmpty(.MinutesFooterNomFichier) Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomfichier", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomfichier", SqlDbType.VarChar, .MinutesFooterNomFichier)
                    End If
                    If String.IsNullOrEmpty(.MinutesFooterNomUnique) Then
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomunique", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "minfooternomunique", SqlDbType.VarChar, .MinutesFooterNomUnique)
                    End If
                    If String.IsNullOrEmpty(.OtherPresences) Then
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences", SqlDbType.VarChar, .OtherPresences)
                    End If
                    If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                        MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, .ResolutionNumberStaticPart)
                    End If
                    If .IdFolder = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "idfolder", SqlDbType.BigInt, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "idfolder", SqlDbType.BigInt, .IdFolder)
                    End If
                    If String.IsNullOrEmpty(.Name) Then
                        MssqlCommun.AddParamToCommand(cmd, "name", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "name", SqlDbType.VarChar, .Name)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "schedule_generate", SqlDbType.Bit, .ScheduleGenerate)
                    If String.IsNullOrEmpty(.DateTimeMeeting) Then
                        MssqlCommun.AddParamToCommand(cmd, "DateTimeMeeting", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "DateTimeMeeting", SqlDbType.VarChar, .DateTimeMeeting)
                    End If

                    MssqlCommun.AddParamToCommand(cmd, "showincustomview", SqlDbType.Bit, .ShowInCustomView)

                    If String.IsNullOrEmpty(.DateTimeMeeting2) Then
                        MssqlCommun.AddParamToCommand(cmd, "datetimemeeting_2", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "datetimemeeting_2", SqlDbType.VarChar, .DateTimeMeeting2)
                    End If
                    If String.IsNullOrEmpty(.OtherPresences2) Then
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences_2", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "otherpresences_2", SqlDbType.VarChar, .OtherPresences2)
                    End If
                    If String.IsNullOrEmpty(.CouncilNumber) Then
                        MssqlCommun.AddParamToCommand(cmd, "councilnumber", SqlDbType.VarChar, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "councilnumber", SqlDbType.VarChar, .CouncilNumber)
                    End If
                    ' The WHERE key is bound last. An Id that matches no row updates nothing and
                    ' raises no error.
                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
                    cmd.ExecuteNonQuery()
                End If

                ' When UpdateDetailItems is False, only the session row and its files are written,
                ' and the stored councillors and items stay as they are.
                If CouncilSession.UpdateDetailItems Then
                    ' 3/ Créer/Mettre à jour les Items
                    If CouncilSession.Councillors IsNot Nothing Then
                        ' Skipped when Councillors is Nothing. The False argument is passed
                        ' through to SaveAll unchanged.
                        CouncilSession_CouncillorDAL.SaveAll(CouncilSession.Councillors, CouncilSession.Id, False)
                    End If
                    ' Items are renumbered from their list position on every save: a list of three
                    ' gets OrderNumber 1, 2 and 3, whatever values they held before. Items must
                    ' not be Nothing here, or the loop throws and the save is rolled back.
                    Dim ItemOrdNumber As Integer = 1
                    For Each oItem As CouncilSession_Item In CouncilSession.Items
                        ' Gives each item the saved session, whose Id is already set at this
                        ' point, even on the insert path.
                        oItem.CouncilSession = CouncilSession
                        oItem.OrderNumber = ItemOrdNumber
                        CouncilSessionItemDAL.Save(oItem)
                        ItemOrdNumber += 1
                    Next
                End If
            End With
            ' The commit happens only after the row, the files and the child records have all been
            ' written.
            If internalTransactionOpened Then Session.CommitTransaction()
        Catch ex As Exception
            ' If this method owned the transaction, the rollback undoes the database writes.
            ' Properties already assigned on the entity, such as a new Id or MinutesHeaderID, keep
            ' their values.
            If internalTransactionOpened Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        ' Returns the instance that was passed in, not a copy.
        Return CouncilSession
    End Function

    ''' <summary>
    ''' Private, reached through ICouncilSessionDAL. Returns one flat CouncilSession per joined
    ''' report row, ordered by session id and then by item order.
    ''' </summary>
    Private Function GetCouncilSessionReport(idConvention As Long, withDtl As Boolean, asForm As Boolean) As Commun.SortableBindingList(Of CouncilSession) Implements ICouncilSessionDAL.GetCouncilSessionReport
        Dim oCouncilSessionList As New SortableBindingList(Of CouncilSession)
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_CouncilDtl, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)
            ' With asForm True, the rows are limited to sessions whose RESOLUTIONGENERATE is 0,
            ' because Not asForm binds False. With asForm False, no resolution filter is added.
            If asForm = True Then
                cmd.CommandText &= " AND CSP_COUNCIL.RESOLUTIONGENERATE = @ResolutionGenerate "
                MssqlCommun.AddParamToCommand(cmd, "ResolutionGenerate", SqlDbType.Bit, Not asForm)
            End If
            ' Appended last so that it follows the optional condition. The rows of one session
            ' stay together and its items appear in ORDERNUMBER sequence.
            cmd.CommandText &= " ORDER BY CSP_COUNCIL.ID, CSP_COUNCILITEM.ORDERNUMBER "
            objReader = cmd.ExecuteReader
            Dim oCouncilSession As CouncilSession
            While objReader.Read()
                ' Every row becomes its own object, so a session with nine joined rows contributes
                ' nine entries to the list.
                oCouncilSession = CreateCouncilSessionReportFromDataReader(objReader, withDtl)
                oCouncilSessionList.Add(oCouncilSession)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oCouncilSessionList
    End Function

    ''' <summary>
    ''' Returns a convention's sessions dated strictly after cutoffDate, each with its councillors
    ''' and items loaded.
    ''' </summary>
    Function GetCouncilSessionListInFuture(idConvention As Long, cutoffDate As DateTime, withIdObjetMinutes As Boolean) As SortableBindingList(Of CouncilSession) Implements ICouncilSessionDAL.GetCouncilSessionListInFuture
        Dim oCouncilSessionList As New SortableBindingList(Of CouncilSession)
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_LIST_IN_FUTURE, DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' With withIdObjetMinutes True, only sessions with a minutes object are kept and the
            ' rows are sorted by date, ascending. With False, no ORDER BY is added and the row
            ' order is the server's.
            If withIdObjetMinutes Then
                cmd.CommandText &= " and CSP_Council.IDOBJECTMINUTES IS NOT NULL ORDER BY CSP_COUNCIL.COUNCILDATE ASC"
            End If
            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            ' The comparison is strict, so a session whose COUNCILDATE exactly equals cutoffDate
            ' is excluded.
            MssqlCommun.AddParamToCommand(cmd, "cutoffDate", SqlDbType.DateTime, cutoffDate)
            objReader = cmd.ExecuteReader
            If objReader.HasRows Then
                Dim oCouncilSession As CouncilSession
                While objReader.Read()
                    ' Loading items here runs the councillor and item queries once for each
                    ' returned session.
                    oCouncilSession = CreateCouncilSessionFromDataReader(objReader, True)
                    oCouncilSessionList.Add(oCouncilSession)
                End While
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetCouncilSessionListInFuture'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCouncilSessionListInFuture") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oCouncilSessionList
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list of folder ids and returns the id of the first matching
    ''' CSP_Council row, or 0 when none matches. There is no ORDER BY, so when several folders
    ''' match, the server decides which session comes first.
    ''' </summary>
    Private Function GetIDCouncilSessionForObjectIds(objectIds As String) As Long Implements ICouncilSessionDAL.GetIDCouncilSessionForObjectIds
        Dim idParams As New List(Of String)
        Dim idValues As New List(Of Long)
        ' Non-numeric parts are skipped: "12, abc, 34" yields 12 and 34, and Nothing is treated as
        ' an empty string. If no part parses, the IN list is empty, SQL Server rejects the
        ' statement and a DALException results.
        For Each part As String In If(objectIds, String.Empty).Split(","c)
            Dim value As Long
            If Long.TryParse(part.Trim(), value) Then
                ' Placeholder names are numbered by the count of accepted values, so they stay
                ' contiguous (@objectId0, @objectId1) and match the index loop that binds them.
                idParams.Add("@objectId" & idValues.Count)
                idValues.Add(value)
            End If
        Next
        ' Only parameter names are concatenated into the SQL; the values travel as BigInt
        ' parameters.
        Dim SQL_SELECT As String = "SELECT CSP_COUNCIL.ID from CSP_COUNCIL " &
            "WHERE CSP_Council.IDFOLDER IN (" & String.Join(", ", idParams) & ") "
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim idCouncilSession As Long
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)
            For index As Integer = 0 To idValues.Count - 1
                MssqlCommun.AddParamToCommand(cmd, "objectId" & index, SqlDbType.BigInt, idValues(index))
            Next
            objReader = cmd.ExecuteReader
            ' Reads just the first row. idCouncilSession keeps its default of 0 when there is no
            ' row.
            If objReader.Read() Then
                idCouncilSession = objReader.GetInt64(0)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIDCouncilSessionForObjectIds'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIDCouncilSessionForObjectIds") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return idCouncilSession
    End Function

    ''' <summary>
    ''' Finds the session whose IDOBJECTMINUTES equals idObject and loads its councillors and items.
    ''' Returns Nothing instead of throwing when none matches, and uses only the first row if
    ''' several match.
    ''' </summary>
    Public Function GetCouncilByIdObjectMinutes(idObject As Long) As CouncilSession Implements ICouncilSessionDAL.GetCouncilByIdObjectMinutes
        Dim oCouncilSession As New CouncilSession
        Dim SQL_SELECT As String = "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, " _
            & "CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, CSP_Council.CREELE, CSP_Council.CREEPAR, " _
            & "CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " _
            & "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, CSP_Council.CLERK, CSP_Council.CLERKABSENT, " _
            & "CSP_Council.ASSISTANTCLERK, CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " _
            & "CSP_Council.COUNCILCOMPLETED, " _
            & "CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, CSP_Council.MINHEADERNOMUNIQUE, " _
            & "CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, CSP_Council.MINFOOTERNOMUNIQUE, " _
            & "CSP_Council.OTHERPRESENCES, CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, " _
            & "CSP_Council.NAME, CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " _
            & "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " _
            & "CSP_Council.COUNCIL_NUMBER " _
            & "FROM CSP_Council " _
            & "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " _
            & " WHERE CSP_Council.IDOBJECTMINUTES = @idObject "

        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "idObject", SqlDbType.BigInt, idObject)
            objReader = cmd.ExecuteReader
            If objReader.Read() Then
                oCouncilSession = CreateCouncilSessionFromDataReader(objReader, True)
            Else
                oCouncilSession = Nothing
            End If
        Catch ex2 As DALException
            m_logger.Error("Erreur à l'exécution de la fonction GetCouncilByIdObjectMinutes", ex2)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction GetCouncilByIdObjectMinutes'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCouncilByIdObjectMinutes") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return oCouncilSession
    End Function

    ''' <summary>Permet de vérifier si un formulaire est inclus dans un PV de session dont les résolutions ont été générées.</summary>
    ''' <param name="idObject">id du formulaire</param>
    ''' <returns>True si inclus</returns>
    Function IsFormIncludeInCouncilWithGeneratedResolutions(idObject As Long) As Boolean Implements ICouncilSessionDAL.IsFormIncludeInCouncilWithGeneratedResolutions
        ' Counts the items that point to the form through OBJECTID, within sessions whose
        ' resolutions have been generated. SQL Server converts '1' to the bit value for
        ' RESOLUTIONGENERATE.
        Dim sql As String = "SELECT COUNT(*) FROM CSP_COUNCIL JOIN CSP_COUNCILITEM ON CSP_COUNCIL.ID = CSP_COUNCILITEM.CSP_COUNCILID " _
                            & " WHERE RESOLUTIONGENERATE = '1' AND CSP_COUNCILITEM.OBJECTID = @idobjet"
        Dim cmd As SqlCommand = Nothing
        ' The command is built and bound before the Try, so only execution errors go through the
        ' logging and wrapping below.
        cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
        Session.BindToTransaction(cmd)
        MssqlCommun.AddParamToCommand(cmd, "idobjet", SqlDbType.BigInt, idObject)
        Try
            ' COUNT(*) returns an Integer, which CLng widens. Any positive count returns True at
            ' once, and the Finally block still disposes the command.
            If CLng(cmd.ExecuteScalar) > 0 Then Return True
        Catch ex As Exception
            m_logger.Error("IsFormIncludedInCouncilWithGeneratedResolutions", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsFormIncludedInCouncilWithGeneratedResolutions") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then cmd.Dispose()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Maps the current reader row to a CouncilSession by column name. The query may order its
    ''' columns freely but must supply every name read here, including the FolderName alias, or
    ''' GetOrdinal throws IndexOutOfRangeException. Only Id is read without a DBNull check, and the
    ''' reader is not advanced here.
    ''' </summary>
    Private Function CreateCouncilSessionFromDataReader(ByRef objReader As SqlDataReader, loadItems As Boolean) As CouncilSession
        Dim oCouncilSession As New CouncilSession
        With objReader
            oCouncilSession.Id = .GetInt64(.GetOrdinal("Id"))
            ' Every string read here passes through BaseDAL.EncodeString before it reaches the
            ' entity.
            If Not .IsDBNull(.GetOrdinal("GeneralDirector")) Then oCouncilSession.GeneralDirector = BaseDAL.EncodeString(.GetString(.GetOrdinal("GeneralDirector")))
            If Not .IsDBNull(.GetOrdinal("ResolutionGenerate")) Then oCouncilSession.ResolutionGenerate = .GetBoolean(.GetOrdinal("ResolutionGenerate"))
            If Not .IsDBNull(.GetOrdinal("SessionPresident")) Then oCouncilSession.SessionPresident = BaseDAL.EncodeString(.GetString(.GetOrdinal("SessionPresident")))
            If Not .IsDBNull(.GetOrdinal("Creele")) Then oCouncilSession.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            If Not .IsDBNull(.GetOrdinal("CreePar")) Then oCouncilSession.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then oCouncilSession.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then oCouncilSession.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            If Not .IsDBNull(.GetOrdinal("RESOLUTIONGENERATEDATE")) Then oCouncilSession.ResolutionGenerateDate = .GetDateTime(.GetOrdinal("RESOLUTIONGENERATEDATE"))
            ' The assembly type is loaded through its own DAL with the False flag, one query per
            ' row, so AssemblyType holds an object rather than a bare id.
            If Not .IsDBNull(.GetOrdinal("ASSEMBLYTYPEID")) Then oCouncilSession.AssemblyType = councilSessionAssemblyTypeDAL.Get(.GetInt64(.GetOrdinal("ASSEMBLYTYPEID")), False)
            If Not .IsDBNull(.GetOrdinal("COUNCILDATE")) Then oCouncilSession.CouncilSessionDate = .GetDateTime(.GetOrdinal("COUNCILDATE"))
            ' Char flags go back through SetBooleanFromChar, mirroring GetCharFromBoolean in Save.
            If Not .IsDBNull(.GetOrdinal("ISMAYOR")) Then oCouncilSession.IsMayor = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ISMAYOR"))))
            If Not .IsDBNull(.GetOrdinal("ISSUBSTITUTEMAYOR")) Then oCouncilSession.IsSubstituteMayor = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ISSUBSTITUTEMAYOR"))))
            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTORABSENT")) Then oCouncilSession.GeneralDirectorAbsent = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("GENERALDIRECTORABSENT"))))
            If Not .IsDBNull(.GetOrdinal("CLERK")) Then oCouncilSession.Clerk = BaseDAL.EncodeString(.GetString(.GetOrdinal("CLERK")))
            If Not .IsDBNull(.GetOrdinal("CLERKABSENT")) Then oCouncilSession.ClerkAbsent = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("CLERKABSENT"))))
            If Not .IsDBNull(.GetOrdinal("ASSISTANTCLERK")) Then oCouncilSession.AssistantClerk = BaseDAL.EncodeString(.GetString(.GetOrdinal("ASSISTANTCLERK")))
            ' Read as Int64, matching the BigInt parameters that Save binds for these columns.
            If Not .IsDBNull(.GetOrdinal("FIRSTNUMPAGE_MINUTES")) Then oCouncilSession.FirstNumPageMinutes = .GetInt64(.GetOrdinal("FIRSTNUMPAGE_MINUTES"))
            If Not .IsDBNull(.GetOrdinal("IDOBJECTMINUTES")) Then oCouncilSession.IdObjectMinutes = .GetInt64(.GetOrdinal("IDOBJECTMINUTES"))
            If Not .IsDBNull(.GetOrdinal("MINUTESHTML")) Then oCouncilSession.MinutesHTML = BaseDAL.EncodeString(.GetString(.GetOrdinal("MINUTESHTML")))
            If Not .IsDBNull(.GetOrdinal("COUNCILCOMPLETED")) Then oCouncilSession.CouncilSessionCompleted = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILCOMPLETED"))))
            If Not .IsDBNull(.GetOrdinal("MINHEADERID")) Then oCouncilSession.MinutesHeaderID = .GetInt64(.GetOrdinal("MINHEADERID"))
            If Not .IsDBNull(.GetOrdinal("MINHEADERNOMFICHIER")) Then oCouncilSession.MinutesHeaderNomFichier = BaseDAL.EncodeString(.GetString(.GetOrdinal("MINHEADERNOMFICHIER")))
            If Not .IsDBNull(.GetOrdinal("MINHEADERNOMUNIQUE")) Then oCouncilSession.MinutesHeaderNomUnique = BaseDAL.EncodeString(.GetString(.GetOrdinal("MINHEADERNOMUNIQUE")))
            If Not .IsDBNull(.GetOrdinal("MINFOOTERID")) Then oCouncilSession.MinutesFooterID = .GetInt64(.GetOrdinal("MINFOOTERID"))
            If Not .IsDBNull(.GetOrdinal("MINFOOTERNOMFICHIER")) Then oCouncilSession.MinutesFooterNomFichier = BaseDAL.EncodeString(.GetString(.GetOrdinal("MINFOOTERNOMFICHIER")))
            If Not .IsDBNull(.GetOrdinal("MINFOOTERNOMUNIQUE")) Then oCouncilSession.MinutesFooterNomUnique = BaseDAL.EncodeString(.GetString(.GetOrdinal("MINFOOTERNOMUNIQUE")))
            If Not .IsDBNull(.GetOrdinal("OTHERPRESENCES")) Then oCouncilSession.OtherPresences = BaseDAL.EncodeString(.GetString(.GetOrdinal("OTHERPRESENCES")))
            If Not .IsDBNull(.GetOrdinal("RESOLUTION_NUMBER_STATIC_PART")) Then oCouncilSession.ResolutionNumberStaticPart = BaseDAL.EncodeString(.GetString(.GetOrdinal("RESOLUTION_NUMBER_STATIC_PART")))
            If Not .IsDBNull(.GetOrdinal("IDFOLDER")) Then oCouncilSession.IdFolder = .GetInt64(.GetOrdinal("IDFOLDER"))
            ' FolderName comes from the joined OBJET title, not from CSP_Council, and Save never
            ' writes it.
            If Not .IsDBNull(.GetOrdinal("FolderName")) Then oCouncilSession.FolderName = BaseDAL.EncodeString(.GetString(.GetOrdinal("FolderName")))
            If Not .IsDBNull(.GetOrdinal("NAME")) Then oCouncilSession.Name = BaseDAL.EncodeString(.GetString(.GetOrdinal("NAME")))
            If Not .IsDBNull(.GetOrdinal("SCHEDULE_GENERATE")) Then oCouncilSession.ScheduleGenerate = .GetBoolean(.GetOrdinal("SCHEDULE_GENERATE"))
            If Not .IsDBNull(.GetOrdinal("DATETIMEMEETING")) Then oCouncilSession.DateTimeMeeting = BaseDAL.EncodeString(.GetString(.GetOrdinal("DATETIMEMEETING")))
            If Not .IsDBNull(.GetOrdinal("SHOWINCUSTOMVIEW")) Then oCouncilSession.ShowInCustomView = .GetBoolean(.GetOrdinal("SHOWINCUSTOMVIEW"))
            If Not .IsDBNull(.GetOrdinal("DATETIMEMEETING_2")) Then oCouncilSession.DateTimeMeeting2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("DATETIMEMEETING_2")))
            If Not .IsDBNull(.GetOrdinal("OTHERPRESENCES_2")) Then oCouncilSession.OtherPresences2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("OTHERPRESENCES_2")))
            If Not .IsDBNull(.GetOrdinal("COUNCIL_NUMBER")) Then oCouncilSession.CouncilNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCIL_NUMBER")))
            ' Councillors are fetched by session id and items by the session object itself. Both
            ' calls happen while the outer reader is positioned on this row.
            If loadItems Then
                oCouncilSession.Councillors = CouncilSession_CouncillorDAL.GetAll(oCouncilSession.Id)
                oCouncilSession.Items = CouncilSessionItemDAL.GetAll(oCouncilSession)
            End If
        End With
        Return oCouncilSession
    End Function

    ''' <summary>
    ''' Maps one row of SQL_CouncilDtl into a flattened CouncilSession that carries session, item,
    ''' note and councillor fields side by side. The Id property is not set here; CouncilId carries
    ''' the key.
    ''' </summary>
    Private Function CreateCouncilSessionReportFromDataReader(ByRef objReader As SqlDataReader, withDtl As Boolean) As CouncilSession
        Dim oCouncilSession As New CouncilSession
        With objReader
            ' Cleared so that report entries never carry a councillor list. This row's councillor
            ' goes into CouncillorID, CouncillorNumber and CouncillorName instead.
            oCouncilSession.Councillors = Nothing
            If Not .IsDBNull(.GetOrdinal("NAME")) Then oCouncilSession.Name = BaseDAL.EncodeString(.GetString(.GetOrdinal("NAME")))
            ' Only the id and the joined TITLE are kept, so no assembly-type lookup runs here,
            ' unlike in the main mapper.
            If Not .IsDBNull(.GetOrdinal("ASSEMBLYTYPEID")) Then oCouncilSession.AssemblyTypeId = .GetInt64(.GetOrdinal("ASSEMBLYTYPEID"))
            If Not .IsDBNull(.GetOrdinal("TITLE")) Then oCouncilSession.AssemblyTypeTitleRpt = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITLE")))
            If Not .IsDBNull(.GetOrdinal("COUNCILDATE")) Then oCouncilSession.CouncilSessionDate = .GetDateTime(.GetOrdinal("COUNCILDATE"))
            If Not .IsDBNull(.GetOrdinal("SESSIONPRESIDENT")) Then oCouncilSession.SessionPresident = BaseDAL.EncodeString(.GetString(.GetOrdinal("SESSIONPRESIDENT")))
            If Not .IsDBNull(.GetOrdinal("ISMAYOR")) Then oCouncilSession.IsMayor = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ISMAYOR"))))
            If Not .IsDBNull(.GetOrdinal("ISSUBSTITUTEMAYOR")) Then oCouncilSession.IsSubstituteMayor = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ISSUBSTITUTEMAYOR"))))
            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTOR")) Then oCouncilSession.GeneralDirector = BaseDAL.EncodeString(.GetString(.GetOrdinal("GENERALDIRECTOR")))
            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTORABSENT")) Then oCouncilSession.GeneralDirectorAbsent = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("GENERALDIRECTORABSENT"))))
            If Not .IsDBNull(.GetOrdinal("CLERK")) Then oCouncilSession.Clerk = BaseDAL.EncodeString(.GetString(.GetOrdinal("CLERK")))
            If Not .IsDBNull(.GetOrdinal("CLERKABSENT")) Then oCouncilSession.ClerkAbsent = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("CLERKABSENT"))))
            If Not .IsDBNull(.GetOrdinal("ASSISTANTCLERK")) Then oCouncilSession.AssistantClerk = BaseDAL.EncodeString(.GetString(.GetOrdinal("ASSISTANTCLERK")))
            ' Taken from the item's foreign key because the select repeats the column name ID.
            ' Through the inner join, it equals CSP_COUNCIL.ID.
            If Not .IsDBNull(.GetOrdinal("CSP_COUNCILID")) Then oCouncilSession.CouncilId = .GetInt64(.GetOrdinal("CSP_COUNCILID"))
            If Not .IsDBNull(.GetOrdinal("CSP_COUNCILLORID")) Then oCouncilSession.CouncillorID = .GetInt64(.GetOrdinal("CSP_COUNCILLORID"))
            If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NUMBER")) Then oCouncilSession.CouncillorNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NUMBER")))
            If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NAME")) Then oCouncilSession.CouncillorName = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NAME")))
            If Not .IsDBNull(.GetOrdinal("NUMBERLINE")) Then oCouncilSession.NumberLine = BaseDAL.EncodeString(.GetString(.GetOrdinal("NUMBERLINE")))
            If Not .IsDBNull(.GetOrdinal("ITEMTEXT")) Then oCouncilSession.ItemText = BaseDAL.EncodeString(.GetString(.GetOrdinal("ITEMTEXT")))
            If Not .IsDBNull(.GetOrdinal("RESOLUTIONNUMBER")) Then oCouncilSession.ResolutionNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("RESOLUTIONNUMBER")))
            If Not .IsDBNull(.GetOrdinal("PROPOSEDBYID")) Then oCouncilSession.ProposedById = .GetInt64(.GetOrdinal("PROPOSEDBYID"))
            If Not .IsDBNull(.GetOrdinal("CNameProposedBy")) Then oCouncilSession.CNameProposedBy = BaseDAL.EncodeString(.GetString(.GetOrdinal("CNameProposedBy")))
            If Not .IsDBNull(.GetOrdinal("SUPPORTEDBYID")) Then oCouncilSession.SupportedById = .GetInt64(.GetOrdinal("SUPPORTEDBYID"))
            If Not .IsDBNull(.GetOrdinal("CNameSupportedBy")) Then oCouncilSession.CNameSupportedBy = BaseDAL.EncodeString(.GetString(.GetOrdinal("CNameSupportedBy")))
            If Not .IsDBNull(.GetOrdinal("NOTES")) Then oCouncilSession.Notes = BaseDAL.EncodeString(.GetString(.GetOrdinal("NOTES")))
            ' NOTETYPE and ORDERNUMBER are read as decimals. Convert.ToInt32 rounds them to the
            ' nearest integer, with ties going to the even value, and throws on overflow.
            If Not .IsDBNull(.GetOrdinal("NOTETYPE")) Then oCouncilSession.NoteType = Convert.ToInt32(.GetDecimal(.GetOrdinal("NOTETYPE")))
            If Not .IsDBNull(.GetOrdinal("ORDERNUMBER")) Then oCouncilSession.OrderNumber = Convert.ToInt32(.GetDecimal(.GetOrdinal("ORDERNUMBER")))
            If Not .IsDBNull(.GetOrdinal("NOTES_2")) Then oCouncilSession.Notes2 = BaseDAL.EncodeString(.GetString(.GetOrdinal("NOTES_2")))
            If Not .IsDBNull(.GetOrdinal("COUNCIL_NUMBER")) Then oCouncilSession.CouncilNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCIL_NUMBER")))
        End With
        Return oCouncilSession
    End Function

#End Region


End Class
End Namespace
