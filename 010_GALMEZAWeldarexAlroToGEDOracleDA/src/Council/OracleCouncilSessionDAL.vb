' Reads and writes council sessions kept in the CSP_Council table, using an Oracle connection
' taken from the inherited session; the queries that return sessions join OBJET, so each session
' carries its folder title and can be filtered by that folder's convention. Save inserts when the
' object's Id is 0 and updates otherwise. Before binding columns, it stores any header or footer
' minutes stream either as a DataFichier record or as a file on disk; when asked, it then saves
' councillors and ordered items through child DALs that are fetched lazily from the factory.
' Delete reads the session first, so it can remove the header and footer content after the row is
' gone. Save and Delete start, commit and roll back their own transaction only when the session
' has none open. Queries that return sessions pass each row through one of two mappers: a full one
' that can load child collections, or a flat report one.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
''' <summary>
''' Implements ICouncilSessionDAL on top of BaseDAL, whose Session supplies the connection and
''' transaction state and whose Factory supplies the sibling DALs. The sibling DALs are created with
''' the Session current at their first use and are then reused for the life of this instance.
''' </summary>
Public Class OracleCouncilSessionDAL
    Inherits BaseDAL
    Implements ICouncilSessionDAL

#Region " Constantes "

    ''' <summary>
    ''' Prefix for every wrapped DALException: {0} receives the failing method's name and the inner
    ''' exception's message is appended after the colon. For example, a Delete failure with message
    ''' M reads "...execute the 'Delete' command on the Oracle data source: M".
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute " & _
                                           "the '{0}' command on the Oracle data source: "

#End Region

#Region " Membres "

    ''' <summary>
    ''' These child DALs stay Nothing until the matching private property first needs them; the
    ''' properties below fill these fields once and then reuse them.
    ''' </summary>
    Private m_OracleCouncilSession_CouncillorDAL As ICouncilSession_CouncillorDAL
    Private m_OracleCouncilSessionItemDAL As ICouncilSessionItemDAL
    Private m_OracleCouncilSessionAssemblyTypeDAL As ICouncilSessionAssemblyTypeDAL
    ''' <summary>
    ''' Shared by all instances; every catch block in the class logs through it before rethrowing or
    ''' wrapping the exception.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Casts the session's connection to OracleConnection for the OracleCommon command helpers; a
    ''' session holding any other connection type makes this CType throw InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Resolved by the key "CouncilSession_Councillor", cast to the interface and cached. Save
    ''' stores the Councillors collection through it and the full mapper loads that collection
    ''' through it.
    ''' </summary>
    Private ReadOnly Property CouncilSession_CouncillorDAL() As ICouncilSession_CouncillorDAL
        Get
            If m_OracleCouncilSession_CouncillorDAL Is Nothing Then
                m_OracleCouncilSession_CouncillorDAL = CType(Me.Factory.GetDAL(Me.Session, "CouncilSession_Councillor"), ICouncilSession_CouncillorDAL)
            End If

            Return m_OracleCouncilSession_CouncillorDAL
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern with the key "councilsessionitem"; Save writes each item through it, and
    ''' the full mapper with loadItems True fills the Items list from it.
    ''' </summary>
    Private ReadOnly Property CouncilSessionItemDAL() As ICouncilSessionItemDAL
        Get
            If m_OracleCouncilSessionItemDAL Is Nothing Then
                m_OracleCouncilSessionItemDAL = CType(Me.Factory.GetDAL(Me.Session, "councilsessionitem"), ICouncilSessionItemDAL)
            End If

            Return m_OracleCouncilSessionItemDAL
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern with the key "councilsessionassemblytype"; the full mapper calls it once
    ''' per row to turn ASSEMBLYTYPEID into an AssemblyType object.
    ''' </summary>
    Private ReadOnly Property councilSessionAssemblyTypeDAL() As ICouncilSessionAssemblyTypeDAL
        Get
            If m_OracleCouncilSessionAssemblyTypeDAL Is Nothing Then
                m_OracleCouncilSessionAssemblyTypeDAL = CType(Me.Factory.GetDAL(Me.Session, "councilsessionassemblytype"), ICouncilSessionAssemblyTypeDAL)
            End If
            Return m_OracleCouncilSessionAssemblyTypeDAL
        End Get
    End Property

#End Region

#Region " Constantes "


    ''' <summary>
    ''' Removes only the CSP_Council row; Delete removes the header and footer content separately,
    ''' after this statement has run.
    ''' </summary>
    Private Const SQL_DELETE As String = "DELETE FROM CSP_Council WHERE Id = :Id"

    ''' <summary>
    ''' Wrapped in an anonymous PL/SQL block so that RETURNING id INTO :Id can hand the new key back
    ''' through the output parameter Save adds last. The ID column itself is not in the column list;
    ''' its value reaches the caller only through that output.
    ''' </summary>
    Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); BEGIN   INSERT INTO CSP_Council    " & _
                                         "(ASSEMBLYTYPEID, COUNCILDATE, GENERALDIRECTOR, RESOLUTIONGENERATE, SESSIONPRESIDENT, " & _
                                         "RESOLUTIONGENERATEDATE, ISMAYOR, ISSUBSTITUTEMAYOR, GENERALDIRECTORABSENT, CLERK, " & _
                                         "CLERKABSENT, ASSISTANTCLERK,     FIRSTNUMPAGE_MINUTES, IDOBJECTMINUTES, CREELE, CREEPAR, " & _
                                         "MODIFIELE, MODIFIEPAR, MINUTESHTML, COUNCILCOMPLETED, MINHEADERID, MINHEADERNOMFICHIER, " & _
                                         "MINHEADERNOMUNIQUE, MINFOOTERID, MINFOOTERNOMFICHIER, MINFOOTERNOMUNIQUE,     " & _
                                         "OTHERPRESENCES, RESOLUTION_NUMBER_STATIC_PART, IDFOLDER, NAME, SCHEDULE_GENERATE, " & _
                                         "DATETIMEMEETING, SHOWINCUSTOMVIEW, DATETIMEMEETING_2, OTHERPRESENCES_2, " & _
                                         "COUNCIL_NUMBER)    VALUES (:assemblytypeid, :councildate, :generaldirector, :resolutiongenerate, :sessionpresident, " & _
                                         ":resolutiongeneratedate, :ismayor, :issubstitutemayor, :generaldirectorabsent, :clerk, :clerkabsent, " & _
                                         ":firstnumpage_minutes, " & _
                                         "           :idobjectminutes, :assistantclerk, :creele, :creepar, :modifiele, :modifiepar, :minuteshtml, :councilcompleted, :minheaderid, " & _
                                         ":minheadernomfichier, :minheadernomunique, :minfooterid, :minfooternomfichier, " & _
                                         "           :minfooternomunique, :otherpresences, :resolution_number_static_part, :idfolder, :name, :schedule_generate, " & _
                                         ":datetimemeeting, :showincustomview, :datetimemeeting_2, :otherpresences_2, " & _
                                         ":councilnumber)    returning id into :Id; END;"

    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so the creation audit written at insert survives
    ''' every update. The row is picked by :id, which Save binds after all the other values.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_Council SET ASSEMBLYTYPEID=:assemblytypeid, COUNCILDATE=:councildate, GENERALDIRECTOR=:generaldirector, " & _
                                         "RESOLUTIONGENERATE=:resolutiongenerate, SESSIONPRESIDENT=:sessionpresident, MODIFIELE=:modifiele, " & _
                                         "MODIFIEPAR=:modifiepar, RESOLUTIONGENERATEDATE=:resolutiongeneratedate, ISMAYOR=:ismayor, " & _
                                         "ISSUBSTITUTEMAYOR=:issubstitutemayor, GENERALDIRECTORABSENT=:generaldirectorabsent, " & _
                                         "CLERK=:clerk, CLERKABSENT=:clerkabsent, ASSISTANTCLERK=:assistantclerk, " & _
                                         "FIRSTNUMPAGE_MINUTES=:firstnumpage_minutes, IDOBJECTMINUTES=:idobjectminutes, " & _
                                         "MINUTESHTML=:minuteshtml, COUNCILCOMPLETED=:councilcompleted, MINHEADERID=:minheaderid, " & _
                                         "MINHEADERNOMFICHIER=:minheadernomfichier, MINHEADERNOMUNIQUE=:minheadernomunique, " & _
                                         "MINFOOTERID=:minfooterid, MINFOOTERNOMFICHIER=:minfooternomfichier, " & _
                                         "MINFOOTERNOMUNIQUE=:minfooternomunique, OTHERPRESENCES=:otherpresences, " & _
                                         "RESOLUTION_NUMBER_STATIC_PART=:resolution_number_static_part, " & _
                                         "IDFOLDER=:idfolder, NAME=:name, SCHEDULE_GENERATE=:schedule_generate, " & _
                                         "DATETIMEMEETING=:datetimemeeting, SHOWINCUSTOMVIEW=:showincustomview, " & _
                                         "DATETIMEMEETING_2=:datetimemeeting_2, OTHERPRESENCES_2=:otherpresences_2, " & _
                                         "COUNCIL_NUMBER=:councilnumber WHERE Id=:id "

    ''' <summary>
    ''' Base query for the list reads. It has no WHERE clause, so callers append one that begins
    ''' with " where". The INNER JOIN keeps only sessions whose IDFOLDER matches an OBJET row, so a
    ''' session saved with IdFolder 0 (written as NULL) never shows up in these results.
    ''' </summary>
    Private Const SQL_SELECT As String = "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, " & _
                                         "CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, CSP_Council.CREELE, CSP_Council.CREEPAR, " & _
                                         "CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " & _
                                         "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, " & _
                                         "CSP_Council.CLERK, CSP_Council.CLERKABSENT, CSP_Council.ASSISTANTCLERK, " & _
                                         "CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " & _
                                         "CSP_Council.COUNCILCOMPLETED, CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, " & _
                                         "CSP_Council.MINHEADERNOMUNIQUE, CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, " & _
                                         "CSP_Council.MINFOOTERNOMUNIQUE, CSP_Council.OTHERPRESENCES, " & _
                                         "CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, CSP_Council.NAME, " & _
                                         "CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " & _
                                         "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " & _
                                         "CSP_Council.COUNCIL_NUMBER " & _
                                         "FROM CSP_Council " & _
                                         "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID "

    ''' <summary>
    ''' Same column list as SQL_SELECT, already filtered to one convention and to a COUNCILDATE
    ''' strictly after the cutoff, so a session dated exactly at the cutoff is excluded. It ends
    ''' inside the WHERE clause, so a caller can append " and ..." directly.
    ''' </summary>
    Private Const SQL_SELECT_LIST_IN_FUTURE As String = "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, CSP_Council.GENERALDIRECTOR, " & _
                                                        "CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, CSP_Council.CREELE, CSP_Council.CREEPAR, " & _
                                                        "CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, " & _
                                                        "CSP_Council.ISSUBSTITUTEMAYOR, CSP_Council.GENERALDIRECTORABSENT, " & _
                                                        "CSP_Council.CLERK, CSP_Council.CLERKABSENT, CSP_Council.ASSISTANTCLERK, " & _
                                                        "CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " & _
                                                        "CSP_Council.COUNCILCOMPLETED, CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, " & _
                                                        "CSP_Council.MINHEADERNOMUNIQUE, CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, " & _
                                                        "CSP_Council.MINFOOTERNOMUNIQUE, CSP_Council.OTHERPRESENCES, " & _
                                                        "CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, CSP_Council.NAME, " & _
                                                        "CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " & _
                                                        "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " & _
                                                        "CSP_Council.COUNCIL_NUMBER " & _
                                                        "FROM CSP_Council " & _
                                                        "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " & _
                                                        "WHERE O.idconvention = :idconvention and CSP_Council.COUNCILDATE > :cutoffDate"

    ''' <summary>
    ''' Report query that flattens a session, its assembly type, items, item notes and linked
    ''' councillors into one row per combination. The INNER JOIN on CSP_COUNCILITEM drops sessions
    ''' with no items, while the outer joins keep items that lack notes, a proposer or a supporter.
    ''' Rows multiply: a session with 2 items, each with 1 note, and 3 linked councillors gives 2 ×
    ''' 1 × 3 = 6 rows. The two aliased councillor joins supply the proposer and supporter names;
    ''' the plain CSP_COUNCILLOR join supplies the linked councillor's number and name.
    ''' </summary>
    Private Const SQL_CouncilDtl As String = "SELECT CSP_COUNCIL.ID, CSP_COUNCIL.NAME, CSP_COUNCIL.ASSEMBLYTYPEID, " & _
                                             "CSP_COUNCIL.COUNCILDATE, CSP_COUNCIL.SESSIONPRESIDENT, CSP_COUNCIL.ISMAYOR, " & _
                                             "CSP_COUNCIL.ISSUBSTITUTEMAYOR, " & _
                                             "        CSP_COUNCIL.GENERALDIRECTOR, CSP_COUNCIL.GENERALDIRECTORABSENT, CSP_COUNCIL.CLERK, " & _
                                             "CSP_COUNCIL.CLERKABSENT, CSP_COUNCIL.ASSISTANTCLERK, " & _
                                             "       CSP_ASSEMBLY_TYPE.TITLE, " & _
                                             "       CSP_COUNCILITEM.ID, CSP_COUNCILITEM.CSP_COUNCILID, CSP_COUNCILITEM.RESOLUTIONNUMBER, " & _
                                             "       CSP_COUNCILITEM.PROPOSEDBYID, COUNCILLOR_PROPOSEDBYDID.COUNCILLOR_NAME as CNameProposedBy, " & _
                                             "       CSP_COUNCILITEM.SUPPORTEDBYID, COUNCILLOR_SUPPORTEDBYID.COUNCILLOR_NAME as CNameSupportedBy, CSP_COUNCILITEM.NUMBERLINE, CSP_COUNCILITEM.ITEMTEXT, CSP_COUNCILITEM.ORDERNUMBER, " & _
                                             "       CSP_COUNCILITEMNOTES.ID, CSP_COUNCILITEMNOTES.COUNCILITEMID, CSP_COUNCILITEMNOTES.NOTES, CSP_COUNCILITEMNOTES.NOTETYPE,  CSP_COUNCILITEMNOTES.NOTES_2, " & _
                                             "       CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID, CSP_COUNCILLOR.COUNCILLOR_NUMBER, CSP_COUNCILLOR.COUNCILLOR_NAME, CSP_COUNCIL.COUNCIL_NUMBER " & _
                                             "FROM	CSP_COUNCIL " & _
                                             "       INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " & _
                                             "       INNER JOIN CSP_ASSEMBLY_TYPE ON CSP_COUNCIL.ASSEMBLYTYPEID = CSP_ASSEMBLY_TYPE.ID " & _
                                             "       INNER JOIN CSP_COUNCILITEM ON CSP_COUNCIL.ID = CSP_COUNCILITEM.CSP_COUNCILID " & _
                                             "       LEFT OUTER JOIN CSP_COUNCILITEMNOTES ON CSP_COUNCILITEM.ID = CSP_COUNCILITEMNOTES.COUNCILITEMID " & _
                                             "       LEFT OUTER JOIN CSP_COUNCILLOR COUNCILLOR_PROPOSEDBYDID ON CSP_COUNCILITEM.PROPOSEDBYID = COUNCILLOR_PROPOSEDBYDID.ID " & _
                                             "       LEFT OUTER JOIN CSP_COUNCILLOR COUNCILLOR_SUPPORTEDBYID ON CSP_COUNCILITEM.SUPPORTEDBYID = COUNCILLOR_SUPPORTEDBYID.ID " & _
                                             "       LEFT OUTER JOIN CSP_COUNCILCOUNCILLOR ON CSP_COUNCIL.ID = CSP_COUNCILCOUNCILLOR.CSP_COUNCILID " & _
                                             "       LEFT OUTER JOIN CSP_COUNCILLOR ON CSP_COUNCILCOUNCILLOR.CSP_COUNCILLORID = CSP_COUNCILLOR.ID  " & _
                                             " WHERE  O.IDCONVENTION = :IdConvention "

#End Region

    ''' <summary>
    ''' Deletes one session row and its header and footer minutes content. It joins the caller's
    ''' open transaction, or runs its own when there is none. Any failure, including an id with no
    ''' row, rolls back only a transaction this call opened and surfaces as DALException; on success
    ''' it returns True.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.Delete
        Dim ownTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing
        Dim obj As CouncilSession

        ' Only the call that starts the transaction commits or rolls it back; when a caller
        ' already has one open, that caller decides its outcome.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ownTransaction = True
            Me.Session.BeginTransaction()
        End If

        ' The session is read before the DELETE, without child collections, because its header and
        ' footer ids and unique names are needed afterwards and vanish with the row. An id with no
        ' matching row makes Get throw RecordInexistantException, which the catch below wraps.
        Try
            'Récupèrer l'objet minutes
            obj = [Get](id, False)

            'Supprimer le conseil
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, Me.DataSourceConnection)
            ' Every command in this class is bound to the session this way before it runs, so its
            ' work belongs to the transaction the session manages.
            Me.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, id)

            ' The row count returned is not checked; success is judged only by the absence of an
            ' exception.
            objCommand.ExecuteNonQuery()

            'Supprimer le contenu du header
            DeleteMinutesContent(obj.MinutesHeaderID, obj.MinutesHeaderNomUnique)

            'Supprimer le contenu du footer
            DeleteMinutesContent(obj.MinutesFooterID, obj.MinutesFooterNomUnique)

            ' Committed only after both content removals succeed, so a failure there also undoes
            ' the row deletion when this call owns the transaction.
            If ownTransaction Then
                Me.Session.CommitTransaction()
            End If
            Return True

        Catch ex As Exception
            If ownTransaction Then
                ' When the caller owns the transaction, nothing is rolled back here; the wrapped
                ' exception leaves that decision to the caller.
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            ' Every exception type, including RecordInexistantException from the first read, is
            ' logged and rethrown as DALException, with the formatted message and the original as
            ' the inner exception.
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Minutes content with a raw-data id has its dataFichier row deleted in the session's
    ''' transaction; otherwise its copy on the file system, if one is named, is removed.
    ''' </summary>
    Private Sub DeleteMinutesContent(ByVal rawDataId As Long, ByVal nomUnique As String)
        ' Called twice by Delete, once for the header pair and once for the footer pair. Id 0 is
        ' the same "no record" value that Save writes as NULL; with id 0 and an empty name,
        ' nothing happens at all.
        If rawDataId <> 0 Then
            Using objRawDataCommand As OracleCommand = OracleCommon.CreateOracleTextCommand("DELETE FROM dataFichier WHERE id = :rawDataId", Me.DataSourceConnection)
                Me.Session.BindToTransaction(objRawDataCommand)
                OracleCommon.AddParamToCommand(objRawDataCommand, "rawDataId", OracleDbType.Int64, rawDataId)
                objRawDataCommand.ExecuteNonQuery()
            End Using
        ElseIf Not String.IsNullOrEmpty(nomUnique) Then
            ' The unique name is the one Save got back from WriteFileToDisk when the content went
            ' to disk.
            AlroToUtils.DeleteFileFromDisk(nomUnique)
        End If
    End Sub

    ''' <summary>
    ''' Full read: delegates with loadItems True, so councillors and items are loaded as well.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.Get
        Return [Get](id, True)
    End Function

    ''' <summary>
    ''' Reads one session by Id together with its folder title. It throws RecordInexistantException
    ''' when no row matches, which also happens for a session whose IDFOLDER has no OBJET row,
    ''' because of the INNER JOIN. With loadItems True, the mapper also loads councillors and items
    ''' through the child DALs.
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadItems As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.Get
        ' Placeholder only: it is replaced by the mapped object, or the method throws, so callers
        ' never receive this empty instance.
        Dim result As New CouncilSession()
        Dim sqlCommand As String

        sqlCommand = "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, " & _
                     "CSP_Council.GENERALDIRECTOR, CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, " & _
                     "CSP_Council.CREELE, CSP_Council.CREEPAR, CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, " & _
                     "CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, CSP_Council.ISSUBSTITUTEMAYOR, " & _
                     "CSP_Council.GENERALDIRECTORABSENT, " & _
                     "CSP_Council.CLERK, CSP_Council.CLERKABSENT, CSP_Council.ASSISTANTCLERK, " & _
                     "CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " & _
                     "CSP_Council.COUNCILCOMPLETED, CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, " & _
                     "CSP_Council.MINHEADERNOMUNIQUE, CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, " & _
                     "CSP_Council.MINFOOTERNOMUNIQUE, CSP_Council.OTHERPRESENCES, " & _
                     "CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, CSP_Council.NAME, " & _
                     "CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " & _
                     "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " & _
                     "CSP_Council.COUNCIL_NUMBER " & _
                     "FROM CSP_Council " & _
                     "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " & _
                     " WHERE CSP_Council.Id = :id"

        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlCommand, Me.DataSourceConnection)
            ' Bound before parameters are added, the same order every reader in this class
            ' follows.
            Me.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, id)

            objReader = objCommand.ExecuteReader()
            ' Only the first row is read; any further rows are ignored.
            If objReader.Read() Then
                result = CreateCouncilSessionFromDataReader(objReader, loadItems)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to " & _
                                                    "CouncilSession ID #" & id)
            End If

        Catch ex As RecordInexistantException
            ' Rethrown untouched and not logged, so callers can tell a missing record apart from a
            ' data-source failure.
            Throw
        Catch ex As DALException
            ' A DALException raised while mapping the row is logged and rethrown as is, not
            ' wrapped a second time.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            ' Any other failure, such as a cast or connection error, is logged and wrapped with
            ' the method name in the message.
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed before the command is disposed; a reader that is
            ' already closed is left as it is.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Lists every session of one convention, with no name filter and no child collections.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Forwards to the three-argument overload with no search type or text, so it gives the same
    ''' list as the single-argument overload.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long, ByVal withDtl As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Lists the sessions of one convention, optionally narrowed by a case-insensitive prefix
    ''' search on the name. Each row is mapped without councillors or items, though its assembly
    ''' type is still fetched by a separate query per row.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAll
        Dim list As New SortableBindingList(Of CouncilSession)()
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim sbWhere As New StringBuilder()

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            ' The convention clause always comes first, so " where" appears once and any later
            ' condition is joined with " and ".
            sbWhere.Append(" where O.idconvention = :idconvention ")
            OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)

            If Not String.IsNullOrEmpty(textSearch) Then
                ' Only "name", in any letter case, adds a condition; lowering both the column and
                ' the bound term makes the comparison case-insensitive.
                If typeSearch.ToLower() = "name" Then
                    If sbWhere.Length > 0 Then
                        sbWhere.Append(" and ")
                    End If
                    sbWhere.Append(" lower(CSP_Council.name) like :textSearch ")
                End If

                ' A trailing % is added unless one is already there, which makes the search a
                ' prefix match. "Budget" becomes "budget%" and matches "budget review"; "bud%"
                ' stays "bud%". A % elsewhere in the term keeps its LIKE wildcard meaning.
                If textSearch.Chars(textSearch.Length - 1) <> "%" Then
                    textSearch += "%"
                End If
                OracleCommon.AddParamToCommand(objCommand, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())
            End If


            ' Always true here, because the convention clause was appended above.
            If sbWhere.Length > 0 Then
                objCommand.CommandText &= sbWhere.ToString()
            End If

            objReader = objCommand.ExecuteReader()
            ' HasRows only guards the loop; an empty result returns an empty list, never Nothing.
            If objReader.HasRows Then
                While objReader.Read()
                    list.Add(CreateCouncilSessionFromDataReader(objReader, False))
                End While
            End If
        Catch ex As Exception
            ' The inner message is folded into the DALException text, so callers see the Oracle
            ' error without digging into InnerException.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return list
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAll

        ' Forwards to the three-argument overload with the same search values and convention.
        Return GetAll(typeSearch, textSearch, idConvention)

    End Function

    ''' <summary>
    ''' Returns the folder ids of one convention's sessions that are flagged for the custom view,
    ''' one entry per session, in the order the database returns them; several sessions sharing a
    ''' folder give repeated ids.
    ''' </summary>
    Private Function GetAllFolderID(ByVal idConvention As Long) As List(Of Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAllFolderID
        Dim list As New List(Of Long)()
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            ' The INNER JOIN excludes rows whose IDFOLDER is NULL, because NULL never equals an
            ' OBJET id, so GetInt64 below never meets a NULL.
            objCommand = OracleCommon.CreateOracleTextCommand("select CSP_Council.IDFOLDER " & _
                                                              "FROM CSP_Council " & _
                                                              "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " & _
                                                              "WHERE CSP_Council.SHOWINCUSTOMVIEW = 1 and O.idconvention = :idconvention  ", _
                                                              Me.DataSourceConnection)

            Me.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)

            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' Column 0 is the only selected column, IDFOLDER, so reading it by index is
                ' sufficient here.
                list.Add(objReader.GetInt64(0))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllFolderID'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllFolderID") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Same listing as GetAll, limited to sessions whose SHOWINCUSTOMVIEW equals the text '1'; Save
    ''' writes that column from the Boolean through GetCharFromBoolean.
    ''' </summary>
    Public Function GetAllInCustomView(ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetAllInCustomView
        Dim list As New SortableBindingList(Of CouncilSession)()
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim sbWhere As New StringBuilder()

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            ' The whole filter is fixed here, so the length check below is always true.
            sbWhere.Append(" where O.idconvention = :idconvention and CSP_Council.SHOWINCUSTOMVIEW = '1'")
            OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)

            If sbWhere.Length > 0 Then
                objCommand.CommandText &= sbWhere.ToString()
            End If

            ' Rows are mapped without child collections but each one still triggers an
            ' assembly-type lookup.
            objReader = objCommand.ExecuteReader()
            If objReader.HasRows Then
                While objReader.Read()
                    list.Add(CreateCouncilSessionFromDataReader(objReader, False))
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

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Inserts the session when its Id is 0, otherwise updates the row with that Id, and returns
    ''' the same instance, now carrying its new Id after an insert. Header and footer streams are
    ''' stored first, because the columns bound afterwards read the ids and unique names that
    ''' storage produces. When UpdateDetailItems is True, councillors and items are saved next with
    ''' the session's Id, all inside one transaction that is owned either here or by the caller.
    ''' </summary>
    Public Function Save(ByVal CouncilSession As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.Save
        Dim ownTransaction As Boolean = False
        Dim objCommand As OracleCommand = Nothing

        ' Same ownership rule as Delete: only a transaction started here is committed or rolled
        ' back here.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ownTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            Dim isStoreFileIntoFileSystem As Boolean = False
            ' Only the value "TRUE" sends minutes content to disk; a missing key yields Nothing
            ' and, like any other value, keeps the content in dataFichier records.
            If System.Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                isStoreFileIntoFileSystem = True
            End If

            ' A second reference to the same object, not a copy; changes made through it are
            ' visible through the parameter that is returned.
            Dim objCouncilSession As CouncilSession = CouncilSession

            ' Id 0 marks a session that was never saved. Any other value is treated as an existing
            ' row, and an Id with no row lets the UPDATE affect nothing without raising an error.
            If objCouncilSession.Id = 0 Then
                'Création d'un nouvel objet
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)

                'Est-ce qu'un fichier doit se rapporter a l'objet?
                If objCouncilSession.MinutesHeaderInputStream IsNot Nothing Then
                    'Positionne le curseur au début du flux de données
                    objCouncilSession.MinutesHeaderInputStream.Position = 0

                    ' Database storage: the stream becomes the Data of a new DataFichier, saved
                    ' through this session, and the id it receives becomes MinutesHeaderID. The
                    ' disk branch instead records the unique name returned by WriteFileToDisk and
                    ' leaves the id unchanged.
                    If Not isStoreFileIntoFileSystem Then

                        'Création d'un fichier data
                        Dim objRaw As DataFichier = New DataFichier()
                        objRaw.Data = objCouncilSession.MinutesHeaderInputStream

                        'Sauvegarde du Raw
                        objRaw.Save(Me.Session)

                        ' Setting the id before the header parameters are bound is what links the
                        ' new dataFichier record to this session row.
                        objCouncilSession.MinutesHeaderID = objRaw.Id
                    Else
                        'Save file on file system
                        objCouncilSession.MinutesHeaderNomUnique = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.WriteFileToDisk(objCouncilSession.MinutesHeaderInputStream)

                    End If

                    ' The stream is closed here once its content is stored, whichever branch ran.
                    objCouncilSession.MinutesHeaderInputStream.Close()
                End If

                'Est-ce qu'un fichier doit se rapporter a l'objet?
                If objCouncilSession.MinutesFooterInputStream IsNot Nothing Then
                    'Positionne le curseur au début du flux de données
                    objCouncilSession.MinutesFooterInputStream.Position = 0

                    ' Footer content takes the same two paths, filling either MinutesFooterID or
                    ' MinutesFooterNomUnique.
                    If Not isStoreFileIntoFileSystem Then

                        'Création d'un fichier data
                        Dim objRaw As DataFichier = New DataFichier()
                        objRaw.Data = objCouncilSession.MinutesFooterInputStream

                        'Sauvegarde du Raw
                        objRaw.Save(Me.Session)

                        objCouncilSession.MinutesFooterID = objRaw.Id
                    Else
                        'Save file on file system
                        objCouncilSession.MinutesFooterNomUnique = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.WriteFileToDisk(objCouncilSession.MinutesFooterInputStream)

                    End If

                    objCouncilSession.MinutesFooterInputStream.Close()
                End If

                ' AssemblyType must be set: its Id is read directly, and a Nothing reference
                ' raises an exception that the catch turns into DALException after any rollback.
                OracleCommon.AddParamToCommand(objCommand, "ASSEMBLYTYPEID", OracleDbType.Int64, objCouncilSession.AssemblyType.Id)
                OracleCommon.AddParamToCommand(objCommand, "COUNCILDATE", OracleDbType.Date, objCouncilSession.CouncilSessionDate)
                OracleCommon.AddParamToCommand(objCommand, "GENERALDIRECTOR", OracleDbType.Varchar2, objCouncilSession.GeneralDirector)
                ' ResolutionGenerate is bound with the Byte type straight from its value, whereas
                ' the flag columns below go through GetCharFromBoolean.
                OracleCommon.AddParamToCommand(objCommand, "RESOLUTIONGENERATE", OracleDbType.Byte, objCouncilSession.ResolutionGenerate)
                OracleCommon.AddParamToCommand(objCommand, "SESSIONPRESIDENT", OracleDbType.Varchar2, objCouncilSession.SessionPresident)

                ' A Date? without a value is bound as DBNull, so the column stores NULL rather
                ' than a default date.
                If Not objCouncilSession.ResolutionGenerateDate.HasValue Then
                    OracleCommon.AddParamToCommand(objCommand, "resolutiongeneratedate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "resolutiongeneratedate", OracleDbType.Date, objCouncilSession.ResolutionGenerateDate)
                End If

                ' Boolean flags are converted to characters by GetCharFromBoolean; the mapper
                ' turns them back into Booleans with SetBooleanFromChar.
                OracleCommon.AddParamToCommand(objCommand, "ISMAYOR", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.IsMayor))
                OracleCommon.AddParamToCommand(objCommand, "ISSUBSTITUTEMAYOR", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.IsSubstituteMayor))
                OracleCommon.AddParamToCommand(objCommand, "GENERALDIRECTORABSENT", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.GeneralDirectorAbsent))
                OracleCommon.AddParamToCommand(objCommand, "CLERK", OracleDbType.Varchar2, objCouncilSession.Clerk)
                OracleCommon.AddParamToCommand(objCommand, "CLERKABSENT", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.ClerkAbsent))
                OracleCommon.AddParamToCommand(objCommand, "ASSISTANTCLERK", OracleDbType.Varchar2, objCouncilSession.AssistantClerk)

                ' Zero stands for "no value" in the numeric fields: FirstNumPageMinutes 0 is
                ' stored as NULL, and a NULL read back leaves the property unset.
                If objCouncilSession.FirstNumPageMinutes = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "FIRSTNUMPAGE_MINUTES", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "FIRSTNUMPAGE_MINUTES", OracleDbType.Int64, objCouncilSession.FirstNumPageMinutes)
                End If

                If objCouncilSession.IdObjectMinutes = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDOBJECTMINUTES", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDOBJECTMINUTES", OracleDbType.Int64, objCouncilSession.IdObjectMinutes)
                End If

                ' Sets the audit properties on the object just before the four audit columns are
                ' bound from them.
                objCouncilSession.ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.Date, objCouncilSession.CreerLe)
                OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, objCouncilSession.CreerPar)
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objCouncilSession.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objCouncilSession.ModifiePar)


                ' Empty strings are stored as NULL rather than as empty text; every optional
                ' string column below follows the same rule.
                If String.IsNullOrEmpty(objCouncilSession.MinutesHTML) Then
                    OracleCommon.AddParamToCommand(objCommand, "minuteshtml", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minuteshtml", OracleDbType.Varchar2, objCouncilSession.MinutesHTML)
                End If

                ' Bound with the Byte type from its value, like ResolutionGenerate above.
                OracleCommon.AddParamToCommand(objCommand, "COUNCILCOMPLETED", OracleDbType.Byte, objCouncilSession.CouncilSessionCompleted)

                ' After database storage, MinutesHeaderID holds the new DataFichier id from above;
                ' otherwise 0 writes NULL, which DeleteMinutesContent later reads as "no
                ' dataFichier record".
                If objCouncilSession.MinutesHeaderID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "minheaderid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheaderid", OracleDbType.Int64, objCouncilSession.MinutesHeaderID)

                End If


                If String.IsNullOrEmpty(objCouncilSession.MinutesHeaderNomFichier) Then
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomfichier", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomfichier", OracleDbType.Varchar2, objCouncilSession.MinutesHeaderNomFichier)
                End If


                ' Filled by WriteFileToDisk when the content went to disk, or kept from the object
                ' as it was given.
                If String.IsNullOrEmpty(objCouncilSession.MinutesHeaderNomUnique) Then
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomunique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomunique", OracleDbType.Varchar2, objCouncilSession.MinutesHeaderNomUnique)
                End If


                If objCouncilSession.MinutesFooterID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooterid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooterid", OracleDbType.Int64, objCouncilSession.MinutesFooterID)
                End If


                If String.IsNullOrEmpty(objCouncilSession.MinutesFooterNomFichier) Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomfichier", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomfichier", OracleDbType.Varchar2, objCouncilSession.MinutesFooterNomFichier)
                End If


                If String.IsNullOrEmpty(objCouncilSession.MinutesFooterNomUnique) Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomunique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomunique", OracleDbType.Varchar2, objCouncilSession.MinutesFooterNomUnique)
                End If

                ' Free-text presence lists, like the other optional strings, become NULL when
                ' empty.
                If String.IsNullOrEmpty(objCouncilSession.OtherPresences) Then
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences", OracleDbType.Varchar2, objCouncilSession.OtherPresences)
                End If

                If String.IsNullOrEmpty(objCouncilSession.ResolutionNumberStaticPart) Then
                    OracleCommon.AddParamToCommand(objCommand, "resolution_number_static_part", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "resolution_number_static_part", OracleDbType.Varchar2, objCouncilSession.ResolutionNumberStaticPart)
                End If

                ' An IdFolder of 0 becomes NULL; such a session then drops out of every query here
                ' that joins OBJET, Get included.
                If objCouncilSession.IdFolder = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idfolder", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idfolder", OracleDbType.Int64, objCouncilSession.IdFolder)
                End If

                If String.IsNullOrEmpty(objCouncilSession.Name) Then
                    OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, objCouncilSession.Name)
                End If

                ' This flag is bound as Varchar2 holding the converted character rather than as
                ' Char, and is read back through SetBooleanFromChar.
                OracleCommon.AddParamToCommand(objCommand, "schedule_generate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objCouncilSession.ScheduleGenerate))

                ' Meeting times are kept as text, not as Date values, so no format is checked on
                ' the way in.
                If String.IsNullOrEmpty(objCouncilSession.DateTimeMeeting) Then
                    OracleCommon.AddParamToCommand(objCommand, "DateTimeMeeting", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DateTimeMeeting", OracleDbType.Varchar2, objCouncilSession.DateTimeMeeting)
                End If

                ' SHOWINCUSTOMVIEW is the flag that GetAllFolderID and GetAllInCustomView filter
                ' on.
                OracleCommon.AddParamToCommand(objCommand, "showincustomview", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objCouncilSession.ShowInCustomView))

                If String.IsNullOrEmpty(objCouncilSession.DateTimeMeeting2) Then
                    OracleCommon.AddParamToCommand(objCommand, "datetimemeeting_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "datetimemeeting_2", OracleDbType.Varchar2, objCouncilSession.DateTimeMeeting2)
                End If

                If String.IsNullOrEmpty(objCouncilSession.OtherPresences2) Then
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences_2", OracleDbType.Varchar2, objCouncilSession.OtherPresences2)
                End If

                If String.IsNullOrEmpty(objCouncilSession.CouncilNumber) Then
                    OracleCommon.AddParamToCommand(objCommand, "councilnumber", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councilnumber", OracleDbType.Varchar2, objCouncilSession.CouncilNumber)
                End If

                ' Receives the id produced by RETURNING in SQL_INSERT; it is added after all the
                ' input parameters.
                Dim outputParam As New OracleParameter(":Id", OracleDbType.Int64)
                outputParam.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(outputParam)

                'Exécution de la requête
                objCommand.ExecuteNonQuery()
                ' The new key is written back onto the object before the child saves run, so
                ' councillors and items are saved against it.
                objCouncilSession.Id = Long.Parse(outputParam.Value.ToString())
            Else
                'Est-ce qu'un fichier doit se rapporter a l'objet?
                If objCouncilSession.MinutesHeaderInputStream IsNot Nothing Then
                    'Positionne le curseur au début du flux de données
                    objCouncilSession.MinutesHeaderInputStream.Position = 0

                    ' The update path repeats the header and footer storage of the insert path:
                    ' each new stream creates a new dataFichier record or disk file, and its id or
                    ' unique name replaces the value bound below.
                    If Not isStoreFileIntoFileSystem Then
                        'Création d'un fichier data
                        Dim objRaw As DataFichier = New DataFichier()
                        objRaw.Data = objCouncilSession.MinutesHeaderInputStream

                        'Sauvegarde du Raw
                        objRaw.Save(Me.Session)

                        objCouncilSession.MinutesHeaderID = objRaw.Id
                    Else
                        'Save file on file system
                        objCouncilSession.MinutesHeaderNomUnique = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.WriteFileToDisk(objCouncilSession.MinutesHeaderInputStream)


                    End If
                    objCouncilSession.MinutesHeaderInputStream.Close()

                End If

                'Est-ce qu'un fichier doit se rapporter a l'objet?
                If objCouncilSession.MinutesFooterInputStream IsNot Nothing Then
                    'Positionne le curseur au début du flux de données
                    objCouncilSession.MinutesFooterInputStream.Position = 0

                    If Not isStoreFileIntoFileSystem Then
                        'Création d'un fichier data
                        Dim objRaw As DataFichier = New DataFichier()
                        objRaw.Data = objCouncilSession.MinutesFooterInputStream

                        'Sauvegarde du Raw
                        objRaw.Save(Me.Session)

                        objCouncilSession.MinutesFooterID = objRaw.Id
                    Else
                        'Save file on file system
                        objCouncilSession.MinutesFooterNomUnique = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.WriteFileToDisk(objCouncilSession.MinutesFooterInputStream)

                    End If

                    objCouncilSession.MinutesFooterInputStream.Close()

                End If

                'Mise à jour d'un objet existant
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                ' The UPDATE command is created only after content storage, so the ids and names
                ' bound below already reflect it.
                Me.Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "ASSEMBLYTYPEID", OracleDbType.Int64, objCouncilSession.AssemblyType.Id)
                OracleCommon.AddParamToCommand(objCommand, "COUNCILDATE", OracleDbType.Date, objCouncilSession.CouncilSessionDate)
                OracleCommon.AddParamToCommand(objCommand, "GENERALDIRECTOR", OracleDbType.Varchar2, objCouncilSession.GeneralDirector)
                OracleCommon.AddParamToCommand(objCommand, "RESOLUTIONGENERATE", OracleDbType.Byte, objCouncilSession.ResolutionGenerate)
                OracleCommon.AddParamToCommand(objCommand, "SESSIONPRESIDENT", OracleDbType.Varchar2, objCouncilSession.SessionPresident)
                ' Refreshes only the modification audit pair; CreerLe and CreerPar are neither
                ' changed nor bound on update.
                objCouncilSession.ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objCouncilSession.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objCouncilSession.ModifiePar)

                If Not objCouncilSession.ResolutionGenerateDate.HasValue Then
                    OracleCommon.AddParamToCommand(objCommand, "resolutiongeneratedate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "resolutiongeneratedate", OracleDbType.Date, objCouncilSession.ResolutionGenerateDate)
                End If


                OracleCommon.AddParamToCommand(objCommand, "ISMAYOR", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.IsMayor))
                OracleCommon.AddParamToCommand(objCommand, "ISSUBSTITUTEMAYOR", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.IsSubstituteMayor))
                OracleCommon.AddParamToCommand(objCommand, "GENERALDIRECTORABSENT", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.GeneralDirectorAbsent))
                OracleCommon.AddParamToCommand(objCommand, "CLERK", OracleDbType.Varchar2, objCouncilSession.Clerk)
                OracleCommon.AddParamToCommand(objCommand, "CLERKABSENT", OracleDbType.Char, OracleCommon.GetCharFromBoolean(objCouncilSession.ClerkAbsent))
                OracleCommon.AddParamToCommand(objCommand, "ASSISTANTCLERK", OracleDbType.Varchar2, objCouncilSession.AssistantClerk)

                If objCouncilSession.FirstNumPageMinutes = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "FIRSTNUMPAGE_MINUTES", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "FIRSTNUMPAGE_MINUTES", OracleDbType.Int64, objCouncilSession.FirstNumPageMinutes)
                End If

                If objCouncilSession.IdObjectMinutes = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDOBJECTMINUTES", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDOBJECTMINUTES", OracleDbType.Int64, objCouncilSession.IdObjectMinutes)
                End If


                If String.IsNullOrEmpty(objCouncilSession.MinutesHTML) Then
                    OracleCommon.AddParamToCommand(objCommand, "minuteshtml", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minuteshtml", OracleDbType.Varchar2, objCouncilSession.MinutesHTML)
                End If

                ' Bound with the Byte type from its value, as in the insert branch.
                OracleCommon.AddParamToCommand(objCommand, "COUNCILCOMPLETED", OracleDbType.Byte, objCouncilSession.CouncilSessionCompleted)

                If objCouncilSession.MinutesHeaderID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "minheaderid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheaderid", OracleDbType.Int64, objCouncilSession.MinutesHeaderID)

                End If

                If String.IsNullOrEmpty(objCouncilSession.MinutesHeaderNomFichier) Then
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomfichier", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomfichier", OracleDbType.Varchar2, objCouncilSession.MinutesHeaderNomFichier)
                End If

                If String.IsNullOrEmpty(objCouncilSession.MinutesHeaderNomUnique) Then
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomunique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minheadernomunique", OracleDbType.Varchar2, objCouncilSession.MinutesHeaderNomUnique)
                End If

                If objCouncilSession.MinutesFooterID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooterid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooterid", OracleDbType.Int64, objCouncilSession.MinutesFooterID)
                End If

                If String.IsNullOrEmpty(objCouncilSession.MinutesFooterNomFichier) Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomfichier", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomfichier", OracleDbType.Varchar2, objCouncilSession.MinutesFooterNomFichier)
                End If

                If String.IsNullOrEmpty(objCouncilSession.MinutesFooterNomUnique) Then
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomunique", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "minfooternomunique", OracleDbType.Varchar2, objCouncilSession.MinutesFooterNomUnique)
                End If

                If String.IsNullOrEmpty(objCouncilSession.OtherPresences) Then
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences", OracleDbType.Varchar2, objCouncilSession.OtherPresences)
                End If

                If String.IsNullOrEmpty(objCouncilSession.ResolutionNumberStaticPart) Then
                    OracleCommon.AddParamToCommand(objCommand, "resolution_number_static_part", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "resolution_number_static_part", OracleDbType.Varchar2, objCouncilSession.ResolutionNumberStaticPart)
                End If

                If objCouncilSession.IdFolder = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idfolder", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idfolder", OracleDbType.Int64, objCouncilSession.IdFolder)
                End If


                If String.IsNullOrEmpty(objCouncilSession.Name) Then
                    OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, objCouncilSession.Name)
                End If

                ' Same Varchar2 binding of the converted flag as in the insert branch.
                OracleCommon.AddParamToCommand(objCommand, "schedule_generate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objCouncilSession.ScheduleGenerate))

                If String.IsNullOrEmpty(objCouncilSession.DateTimeMeeting) Then
                    OracleCommon.AddParamToCommand(objCommand, "DateTimeMeeting", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DateTimeMeeting", OracleDbType.Varchar2, objCouncilSession.DateTimeMeeting)
                End If

                OracleCommon.AddParamToCommand(objCommand, "showincustomview", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(objCouncilSession.ShowInCustomView))

                If String.IsNullOrEmpty(objCouncilSession.DateTimeMeeting2) Then
                    OracleCommon.AddParamToCommand(objCommand, "datetimemeeting_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "datetimemeeting_2", OracleDbType.Varchar2, objCouncilSession.DateTimeMeeting2)
                End If

                If String.IsNullOrEmpty(objCouncilSession.OtherPresences2) Then
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences_2", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "otherpresences_2", OracleDbType.Varchar2, objCouncilSession.OtherPresences2)
                End If

                If String.IsNullOrEmpty(objCouncilSession.CouncilNumber) Then
                    OracleCommon.AddParamToCommand(objCommand, "councilnumber", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "councilnumber", OracleDbType.Varchar2, objCouncilSession.CouncilNumber)
                End If

                ' Bound last, to fill the WHERE Id = :id condition at the end of SQL_UPDATE.
                OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, objCouncilSession.Id)

                'Exécution de la requête
                objCommand.ExecuteNonQuery()
            End If


            ' Child rows are written only when the object asks for it, so callers can save session
            ' fields alone. Both collections use the session Id, which is set by this point on
            ' either path.
            If CouncilSession.UpdateDetailItems = True Then
                'Sauvegarde des councillors
                If CouncilSession.Councillors IsNot Nothing Then
                    ' A Nothing Councillors collection skips this step entirely; otherwise the
                    ' whole collection goes to SaveAll with the session Id.
                    Me.CouncilSession_CouncillorDAL.SaveAll(CouncilSession.Councillors, CouncilSession.Id, False)
                End If

                'Save Items
                Dim index As Integer = 1
                ' Items is enumerated without a Nothing check, so it must hold a collection
                ' whenever UpdateDetailItems is True.
                For Each councilItem As CouncilSession_Item In CouncilSession.Items
                    councilItem.CouncilSession = CouncilSession
                    ' Order numbers are rewritten from list position starting at 1: items in the
                    ' order A, B, C get 1, 2 and 3, whatever numbers they had before.
                    councilItem.OrderNumber = index
                    Me.CouncilSessionItemDAL.Save(councilItem)
                    index += 1
                Next
            End If

            ' Clears the alias only; the returned parameter still refers to the same object.
            objCouncilSession = Nothing

            ' Committed after the session row, its content and all child rows succeed, so a
            ' failing item save also undoes the session write when this call owns the transaction.
            If ownTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' When the caller owns the transaction, nothing is rolled back here; the wrapped
            ' exception leaves that decision to the caller.
            If ownTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Returns the parameter itself, so the caller's reference already carries any new Id,
        ' content ids and item order numbers.
        Return CouncilSession
    End Function

#Region " Methods "

    ''' <summary>
    ''' Builds flat report rows for one convention from SQL_CouncilDtl, ordered by session id and
    ''' then by item order number. Each joined row becomes its own CouncilSession, so one session
    ''' appears once per item, note and councillor combination.
    ''' </summary>
    Private Function GetCouncilSessionReport(ByVal idConvention As Long, ByVal withDtl As Boolean, ByVal asForm As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetCouncilSessionReport
        Dim list As New SortableBindingList(Of CouncilSession)()
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim sbWhere As New StringBuilder()

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(SQL_CouncilDtl, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            ' Bound before the text is extended; the :IdConvention placeholder is already in
            ' SQL_CouncilDtl.
            OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)

            ' When asForm is True, the filter binds Not asForm, that is False, so only sessions
            ' whose RESOLUTIONGENERATE matches that value remain; with asForm False, no resolution
            ' filter is added.
            If asForm Then
                objCommand.CommandText &= " AND CSP_COUNCIL.RESOLUTIONGENERATE = :ResolutionGenerate "
                OracleCommon.AddParamToCommand(objCommand, "ResolutionGenerate", OracleDbType.Byte, Not asForm)
            End If

            ' Appended last so it follows the optional resolution condition; the rows of one
            ' session stay together, with their items in order.
            objCommand.CommandText &= " ORDER BY CSP_COUNCIL.ID, CSP_COUNCILITEM.ORDERNUMBER "

            objReader = objCommand.ExecuteReader()
            ' No HasRows check is needed: an empty result simply returns an empty list.
            While objReader.Read()
                list.Add(CreateCouncilSessionReportFromDataReader(objReader, withDtl))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Lists one convention's sessions dated after cutoffDate, fully loaded with councillors and
    ''' items.
    ''' </summary>
    Public Function GetCouncilSessionListInFuture(ByVal idConvention As Long, ByVal cutoffDate As Date, ByVal withIdObjetMinutes As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetCouncilSessionListInFuture
        Dim list As New SortableBindingList(Of CouncilSession)()
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT_LIST_IN_FUTURE, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            ' With withIdObjetMinutes True, only sessions that have a minutes object are kept and
            ' rows are sorted by council date, ascending. Without it, no ORDER BY is added and row
            ' order is left to the database.
            If withIdObjetMinutes = True Then
                objCommand.CommandText &= " and CSP_Council.IDOBJECTMINUTES IS NOT NULL ORDER BY CSP_COUNCIL.COUNCILDATE ASC"
            End If

            ' Both placeholders are already in the base query, so the clause appended above adds
            ' no parameters.
            OracleCommon.AddParamToCommand(objCommand, "idconvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCommand, "cutoffDate", OracleDbType.Date, cutoffDate)

            objReader = objCommand.ExecuteReader()
            If objReader.HasRows Then
                While objReader.Read()
                    ' Each row triggers the child DAL loads for councillors and items plus the
                    ' assembly-type lookup, so the number of queries grows with the number of
                    ' sessions returned.
                    list.Add(CreateCouncilSessionFromDataReader(objReader, True))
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

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return list
    End Function


    ''' <summary>
    ''' Takes a comma-separated list of object ids, optionally quoted, and returns the Id of a
    ''' session whose IDFOLDER is among them, or 0 when none matches. Each id is parsed and bound as
    ''' its own parameter, so only generated placeholder names reach the SQL text.
    ''' </summary>
    Private Function GetIDCouncilSessionForObjectIds(ByVal objectIds As String) As Long Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionDAL.GetIDCouncilSessionForObjectIds
        Dim result As Long
        Dim sqlCommand As String

        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Try
            Dim idParams As New List(Of String)()
            Dim idValues As New List(Of Long)()
            ' Each piece is trimmed of spaces and then of single quotes, so " '12'" parses as 12.
            ' Any piece that isn't a whole number, including the single empty piece an empty
            ' string splits into, raises ArgumentException, which the catch wraps into
            ' DALException.
            For Each idText As String In objectIds.Split(","c)
                Dim idValue As Long
                If Not Long.TryParse(idText.Trim().Trim("'"c), idValue) Then
                    Throw New ArgumentException("Invalid object id: " & idText)
                End If
                ' Placeholders are numbered from the count of ids collected so far, so the input
                ' "12, '34'" yields :objectId0 and :objectId1, bound to 12 and 34.
                idParams.Add(":objectId" & idValues.Count)
                idValues.Add(idValue)
            Next

            ' For that input the text ends in "IN (:objectId0, :objectId1) "; a repeated id simply
            ' repeats a value in the list.
            sqlCommand = "SELECT CSP_COUNCIL.ID from CSP_COUNCIL WHERE CSP_Council.IDFOLDER IN (" & String.Join(", ", idParams) & ") "

            objCommand = OracleCommon.CreateOracleTextCommand(sqlCommand, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            ' Index i here matches the :objectId placeholder built with the same number above.
            For index As Integer = 0 To idValues.Count - 1
                OracleCommon.AddParamToCommand(objCommand, "objectId" & index, OracleDbType.Int64, idValues(index))
            Next

            objReader = objCommand.ExecuteReader()
            ' Without ORDER BY, which matching session comes first is up to the database; no match
            ' leaves the result at 0.
            If objReader.Read() Then
                result = objReader.GetInt64(0)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIDCouncilSessionForObjectIds'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIDCouncilSessionForObjectIds") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Finds the session that owns a given minutes object and returns it with councillors and
    ''' items, or Nothing when no row matches; unlike Get, a missing record is not an exception. The
    ''' INNER JOIN also hides a session whose folder has no OBJET row.
    ''' </summary>
    Public Function GetCouncilByIdObjectMinutes(idObject As Long) As CouncilSession Implements ICouncilSessionDAL.GetCouncilByIdObjectMinutes
        ' Either replaced by the mapped session or set to Nothing below.
        Dim result As New CouncilSession()
        Dim sqlCommand As String

        sqlCommand = "select CSP_Council.ID, CSP_Council.ASSEMBLYTYPEID, CSP_Council.COUNCILDATE, " & _
                     "CSP_Council.GENERALDIRECTOR, CSP_Council.SESSIONPRESIDENT, CSP_Council.RESOLUTIONGENERATE, " & _
                     "CSP_Council.CREELE, CSP_Council.CREEPAR, CSP_Council.MODIFIELE, CSP_Council.MODIFIEPAR, " & _
                     "CSP_Council.RESOLUTIONGENERATEDATE, CSP_Council.ISMAYOR, CSP_Council.ISSUBSTITUTEMAYOR, " & _
                     "CSP_Council.GENERALDIRECTORABSENT, " & _
                     "CSP_Council.CLERK, CSP_Council.CLERKABSENT, CSP_Council.ASSISTANTCLERK, " & _
                     "CSP_Council.FIRSTNUMPAGE_MINUTES, CSP_Council.IDOBJECTMINUTES, CSP_Council.MINUTESHTML, " & _
                     "CSP_Council.COUNCILCOMPLETED, CSP_Council.MINHEADERID, CSP_Council.MINHEADERNOMFICHIER, " & _
                     "CSP_Council.MINHEADERNOMUNIQUE, CSP_Council.MINFOOTERID, CSP_Council.MINFOOTERNOMFICHIER, " & _
                     "CSP_Council.MINFOOTERNOMUNIQUE, CSP_Council.OTHERPRESENCES, " & _
                     "CSP_Council.RESOLUTION_NUMBER_STATIC_PART, CSP_Council.IDFOLDER, CSP_Council.NAME, " & _
                     "CSP_Council.SCHEDULE_GENERATE, CSP_Council.DATETIMEMEETING, O.Titre as FolderName, " & _
                     "CSP_Council.SHOWINCUSTOMVIEW, CSP_Council.DATETIMEMEETING_2, CSP_Council.OTHERPRESENCES_2, " & _
                     "CSP_Council.COUNCIL_NUMBER " & _
                     "FROM CSP_Council " & _
                     "INNER JOIN OBJET O ON CSP_Council.IDFOLDER = O.ID " & _
                     " WHERE CSP_Council.IDOBJECTMINUTES = :idObject "

        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlCommand, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObject", OracleDbType.Int64, idObject)

            objReader = objCommand.ExecuteReader()
            ' If several sessions reference the same minutes object, only the first row read is
            ' returned.
            If objReader.Read() Then
                result = CreateCouncilSessionFromDataReader(objReader, True)
            Else
                result = Nothing
            End If
        Catch ex As DALException
            ' A DALException raised while mapping, for example by a child DAL load, is logged and
            ' rethrown unchanged.
            m_logger.Error("Erreur à l'exécution de la fonction GetCouncilByIdObjectMinutes", ex)
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction GetCouncilByIdObjectMinutes'", ex)
            ' Other failures are wrapped with the method name in the message.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCouncilByIdObjectMinutes") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns True when the object appears as an item in at least one session whose
    ''' RESOLUTIONGENERATE is '1', and False when there is none.
    ''' </summary>
    Public Function IsFormIncludeInCouncilWithGeneratedResolutions(idObject As Long) As Boolean Implements ICouncilSessionDAL.IsFormIncludeInCouncilWithGeneratedResolutions

        Dim result As Boolean

        Dim objCommand As OracleCommand = Nothing

        ' The command is built and bound before the Try, so only failures during execution are
        ' logged and wrapped below.
        objCommand = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM CSP_COUNCIL JOIN CSP_COUNCILITEM " & _
                                                          "ON CSP_COUNCIL.ID = CSP_COUNCILITEM.CSP_COUNCILID " & _
                                                          " WHERE RESOLUTIONGENERATE = '1' AND CSP_COUNCILITEM.OBJECTID = :idobjet", _
                                                          Me.DataSourceConnection)

        Me.Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "idobjet", OracleDbType.Int64, idObject)

        Try
            ' COUNT(*) always returns one row, so ExecuteScalar yields a number and CLng converts
            ' it.
            Dim countRes As Long = CLng(objCommand.ExecuteScalar)

            ' One matching item or ten both give True; zero leaves the default False.
            If countRes > 0 Then
                result = True
            End If
        Catch ex As Exception
            m_logger.Error("IsFormIncludedInCouncilWithGeneratedResolutions", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsFormIncludedInCouncilWithGeneratedResolutions") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return result

    End Function


#End Region


#Region " Méthodes "

    ''' <summary>
    ''' Méthode servant à l'hydratation d'un objet CouncilSession à partir de données contenues
    ''' dans le OracleDataReader (objReader)
    ''' </summary>
    ''' <param name="objReader">OracleDataReader</param>
    ''' <returns>CouncilSession</returns>
    Private Function CreateCouncilSessionFromDataReader(ByRef objReader As OracleDataReader, ByVal loadItems As Boolean) As CouncilSession

        ' Maps the current reader row to a new session by column name, so column order in the
        ' select text doesn't matter, but every name read here must be present in it. A NULL
        ' column leaves the matching property unset; text passes through EncodeString, and
        ' character flags pass through SetBooleanFromChar.
        Dim councilSession As New CouncilSession()

        With objReader
            'ATTENTION ATTENTION À PARTIR DE LA ON PASSE AU PIPO NON ENCOURAGEANT L'ACCÈS PAR INDEX
            councilSession.Id = .GetInt64(.GetOrdinal("Id"))

            If Not .IsDBNull(.GetOrdinal("GeneralDirector")) Then
                councilSession.GeneralDirector = EncodeString(.GetString(.GetOrdinal("GeneralDirector")))
            End If

            If Not .IsDBNull(.GetOrdinal("ResolutionGenerate")) Then
                councilSession.ResolutionGenerate = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ResolutionGenerate"))))
            End If

            If Not .IsDBNull(.GetOrdinal("SessionPresident")) Then
                councilSession.SessionPresident = EncodeString(.GetString(.GetOrdinal("SessionPresident")))
            End If

            ' Audit dates are read with GetDateTime; the matching user names are text.
            If Not .IsDBNull(.GetOrdinal("Creele")) Then
                councilSession.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            End If

            If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                councilSession.CreerPar = EncodeString(.GetString(.GetOrdinal("CreePar")))
            End If

            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                councilSession.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            End If

            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                councilSession.ModifiePar = EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            End If

            If Not .IsDBNull(.GetOrdinal("RESOLUTIONGENERATEDATE")) Then
                ' Dates come back as DateTime and are wrapped as Date? to fit the nullable
                ' properties.
                councilSession.ResolutionGenerateDate = CType(.GetDateTime(.GetOrdinal("RESOLUTIONGENERATEDATE")), Date?)
            End If

            If Not .IsDBNull(.GetOrdinal("COUNCILDATE")) Then
                councilSession.CouncilSessionDate = CType(.GetDateTime(.GetOrdinal("COUNCILDATE")), Date?)
            End If

            If Not .IsDBNull(.GetOrdinal("ASSEMBLYTYPEID")) Then
                ' Runs a separate query through the assembly-type DAL for every row, on the same
                ' session, while this reader is still open.
                councilSession.AssemblyType = CType((Me.councilSessionAssemblyTypeDAL.Get(.GetInt64(.GetOrdinal("ASSEMBLYTYPEID")), False)), CouncilSession_AssemblyType)
            End If

            If Not .IsDBNull(.GetOrdinal("ISMAYOR")) Then
                councilSession.IsMayor = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISMAYOR"))))
            End If

            If Not .IsDBNull(.GetOrdinal("ISSUBSTITUTEMAYOR")) Then
                councilSession.IsSubstituteMayor = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISSUBSTITUTEMAYOR"))))
            End If

            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTORABSENT")) Then
                councilSession.GeneralDirectorAbsent = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERALDIRECTORABSENT"))))
            End If

            If Not .IsDBNull(.GetOrdinal("CLERK")) Then
                councilSession.Clerk = EncodeString(.GetString(.GetOrdinal("CLERK")))
            End If

            If Not .IsDBNull(.GetOrdinal("CLERKABSENT")) Then
                councilSession.ClerkAbsent = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("CLERKABSENT"))))
            End If

            If Not .IsDBNull(.GetOrdinal("ASSISTANTCLERK")) Then
                councilSession.AssistantClerk = EncodeString(.GetString(.GetOrdinal("ASSISTANTCLERK")))
            End If

            If Not .IsDBNull(.GetOrdinal("FIRSTNUMPAGE_MINUTES")) Then
                ' Numeric ids and page numbers are read with GetInt64; a NULL keeps the property
                ' unset, mirroring how Save writes 0 as NULL.
                councilSession.FirstNumPageMinutes = .GetInt64(.GetOrdinal("FIRSTNUMPAGE_MINUTES"))
            End If

            If Not .IsDBNull(.GetOrdinal("IDOBJECTMINUTES")) Then
                councilSession.IdObjectMinutes = .GetInt64(.GetOrdinal("IDOBJECTMINUTES"))
            End If

            If Not .IsDBNull(.GetOrdinal("MINUTESHTML")) Then
                councilSession.MinutesHTML = EncodeString(.GetString(.GetOrdinal("MINUTESHTML")))
            End If

            ' Read as text and converted with SetBooleanFromChar, even though Save binds this
            ' value with the Byte type.
            If Not .IsDBNull(.GetOrdinal("COUNCILCOMPLETED")) Then
                councilSession.CouncilSessionCompleted = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("COUNCILCOMPLETED"))))
            End If

            If Not .IsDBNull(.GetOrdinal("MINHEADERID")) Then
                councilSession.MinutesHeaderID = .GetInt64(.GetOrdinal("MINHEADERID"))
            End If

            If Not .IsDBNull(.GetOrdinal("MINHEADERNOMFICHIER")) Then
                councilSession.MinutesHeaderNomFichier = EncodeString(.GetString(.GetOrdinal("MINHEADERNOMFICHIER")))
            End If

            If Not .IsDBNull(.GetOrdinal("MINHEADERNOMUNIQUE")) Then
                councilSession.MinutesHeaderNomUnique = EncodeString(.GetString(.GetOrdinal("MINHEADERNOMUNIQUE")))
            End If

            If Not .IsDBNull(.GetOrdinal("MINFOOTERID")) Then
                councilSession.MinutesFooterID = .GetInt64(.GetOrdinal("MINFOOTERID"))
            End If

            If Not .IsDBNull(.GetOrdinal("MINFOOTERNOMFICHIER")) Then
                councilSession.MinutesFooterNomFichier = EncodeString(.GetString(.GetOrdinal("MINFOOTERNOMFICHIER")))
            End If

            If Not .IsDBNull(.GetOrdinal("MINFOOTERNOMUNIQUE")) Then
                councilSession.MinutesFooterNomUnique = EncodeString(.GetString(.GetOrdinal("MINFOOTERNOMUNIQUE")))
            End If

            If Not .IsDBNull(.GetOrdinal("OTHERPRESENCES")) Then
                councilSession.OtherPresences = EncodeString(.GetString(.GetOrdinal("OTHERPRESENCES")))
            End If

            If Not .IsDBNull(.GetOrdinal("RESOLUTION_NUMBER_STATIC_PART")) Then
                councilSession.ResolutionNumberStaticPart = EncodeString(.GetString(.GetOrdinal("RESOLUTION_NUMBER_STATIC_PART")))
            End If

            If Not .IsDBNull(.GetOrdinal("IDFOLDER")) Then
                councilSession.IdFolder = .GetInt64(.GetOrdinal("IDFOLDER"))
            End If
            ' FolderName is not a CSP_Council column but the O.Titre alias from the joined OBJET
            ' row, so every query that uses this mapper must include that join and alias.
            If Not .IsDBNull(.GetOrdinal("FolderName")) Then
                councilSession.FolderName = EncodeString(.GetString(.GetOrdinal("FolderName")))
            End If
            If Not .IsDBNull(.GetOrdinal("NAME")) Then
                councilSession.Name = EncodeString(.GetString(.GetOrdinal("NAME")))
            End If
            If Not .IsDBNull(.GetOrdinal("SCHEDULE_GENERATE")) Then
                ' Converted back from the character that Save wrote through GetCharFromBoolean.
                councilSession.ScheduleGenerate = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("SCHEDULE_GENERATE"))))
            End If
            If Not .IsDBNull(.GetOrdinal("DATETIMEMEETING")) Then
                councilSession.DateTimeMeeting = EncodeString(.GetString(.GetOrdinal("DATETIMEMEETING")))
            End If

            If Not .IsDBNull(.GetOrdinal("SHOWINCUSTOMVIEW")) Then
                councilSession.ShowInCustomView = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("SHOWINCUSTOMVIEW"))))
            End If

            If Not .IsDBNull(.GetOrdinal("DATETIMEMEETING_2")) Then
                councilSession.DateTimeMeeting2 = EncodeString(.GetString(.GetOrdinal("DATETIMEMEETING_2")))
            End If

            If Not .IsDBNull(.GetOrdinal("OTHERPRESENCES_2")) Then
                councilSession.OtherPresences2 = EncodeString(.GetString(.GetOrdinal("OTHERPRESENCES_2")))
            End If

            If Not .IsDBNull(.GetOrdinal("COUNCIL_NUMBER")) Then
                councilSession.CouncilNumber = EncodeString(.GetString(.GetOrdinal("COUNCIL_NUMBER")))
            End If

            ' Child collections load only when requested; each one costs further queries through
            ' the child DALs, which also run while this reader is open.
            If loadItems = True Then
                'Load Councillors
                councilSession.Councillors = Me.CouncilSession_CouncillorDAL.GetAll(councilSession.Id)

                'Loader les items
                councilSession.Items = Me.CouncilSessionItemDAL.GetAll(councilSession)
            End If

        End With

        Return councilSession
    End Function

    ''' <summary>
    ''' Maps one row of SQL_CouncilDtl into a flat CouncilSession that carries session, item, note
    ''' and councillor columns together. Unlike the full mapper, it sets no Id, loads no child
    ''' collections, and reads the assembly type only as an id plus its title.
    ''' </summary>
    Private Function CreateCouncilSessionReportFromDataReader(ByRef objReader As OracleDataReader, ByVal withDtl As Boolean) As CouncilSession


        Dim councilSession As New CouncilSession

        With objReader


            ' Set to Nothing so report objects never carry a councillor collection; the councillor
            ' data sits in the flat CouncillorID, number and name properties.
            councilSession.Councillors = Nothing


            If Not .IsDBNull(.GetOrdinal("NAME")) Then
                councilSession.Name = EncodeString(.GetString(.GetOrdinal("NAME")))
            End If

            If Not .IsDBNull(.GetOrdinal("ASSEMBLYTYPEID")) Then
                ' Kept as a plain id with the joined TITLE beside it, so no extra assembly-type
                ' query runs per row.
                councilSession.AssemblyTypeId = .GetInt64(.GetOrdinal("ASSEMBLYTYPEID"))
            End If

            If Not .IsDBNull(.GetOrdinal("TITLE")) Then
                ' TITLE, ITEMTEXT, NOTES and NOTES_2 are assigned as read, without EncodeString,
                ' unlike the other text columns here.
                councilSession.AssemblyTypeTitleRpt = .GetString(.GetOrdinal("TITLE"))
            End If

            If Not .IsDBNull(.GetOrdinal("COUNCILDATE")) Then
                councilSession.CouncilSessionDate = CType(.GetDateTime(.GetOrdinal("COUNCILDATE")), Date?)
            End If

            If Not .IsDBNull(.GetOrdinal("SESSIONPRESIDENT")) Then
                councilSession.SessionPresident = EncodeString(.GetString(.GetOrdinal("SESSIONPRESIDENT")))
            End If

            If Not .IsDBNull(.GetOrdinal("ISMAYOR")) Then
                councilSession.IsMayor = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISMAYOR"))))
            End If

            If Not .IsDBNull(.GetOrdinal("ISSUBSTITUTEMAYOR")) Then
                councilSession.IsSubstituteMayor = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISSUBSTITUTEMAYOR"))))
            End If

            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTOR")) Then
                councilSession.GeneralDirector = EncodeString(.GetString(.GetOrdinal("GENERALDIRECTOR")))
            End If

            If Not .IsDBNull(.GetOrdinal("GENERALDIRECTORABSENT")) Then
                councilSession.GeneralDirectorAbsent = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("GENERALDIRECTORABSENT"))))
            End If


            If Not .IsDBNull(.GetOrdinal("CLERK")) Then
                councilSession.Clerk = EncodeString(.GetString(.GetOrdinal("CLERK")))
            End If

            If Not .IsDBNull(.GetOrdinal("CLERKABSENT")) Then
                councilSession.ClerkAbsent = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("CLERKABSENT"))))
            End If

            If Not .IsDBNull(.GetOrdinal("ASSISTANTCLERK")) Then
                councilSession.AssistantClerk = EncodeString(.GetString(.GetOrdinal("ASSISTANTCLERK")))
            End If

            ' CSP_COUNCILID comes from the item row and equals the session's id through the join;
            ' it is the only session id this mapper records.
            If Not .IsDBNull(.GetOrdinal("CSP_COUNCILID")) Then
                councilSession.CouncilId = .GetInt64(.GetOrdinal("CSP_COUNCILID"))
            End If

            ' NULL when the session has no linked councillor, because of the outer join, and the
            ' property then stays unset.
            If Not .IsDBNull(.GetOrdinal("CSP_COUNCILLORID")) Then
                councilSession.CouncillorID = .GetInt64(.GetOrdinal("CSP_COUNCILLORID"))
            End If


            If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NUMBER")) Then
                councilSession.CouncillorNumber = EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NUMBER")))
            End If

            If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NAME")) Then
                councilSession.CouncillorName = EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NAME")))
            End If
            If Not .IsDBNull(.GetOrdinal("NUMBERLINE")) Then
                councilSession.NumberLine = EncodeString(.GetString(.GetOrdinal("NUMBERLINE")))
            End If
            If Not .IsDBNull(.GetOrdinal("ITEMTEXT")) Then
                councilSession.ItemText = .GetString(.GetOrdinal("ITEMTEXT"))
            End If
            If Not .IsDBNull(.GetOrdinal("RESOLUTIONNUMBER")) Then
                councilSession.ResolutionNumber = EncodeString(.GetString(.GetOrdinal("RESOLUTIONNUMBER")))
            End If
            If Not .IsDBNull(.GetOrdinal("PROPOSEDBYID")) Then
                ' Proposer and supporter ids come from the item row; their names come from the two
                ' aliased councillor joins and are NULL when no councillor matches.
                councilSession.ProposedById = .GetInt64(.GetOrdinal("PROPOSEDBYID"))
            End If
            If Not .IsDBNull(.GetOrdinal("CNameProposedBy")) Then
                councilSession.CNameProposedBy = EncodeString(.GetString(.GetOrdinal("CNameProposedBy")))
            End If
            If Not .IsDBNull(.GetOrdinal("SUPPORTEDBYID")) Then
                councilSession.SupportedById = .GetInt64(.GetOrdinal("SUPPORTEDBYID"))
            End If
            If Not .IsDBNull(.GetOrdinal("CNameSupportedBy")) Then
                councilSession.CNameSupportedBy = EncodeString(.GetString(.GetOrdinal("CNameSupportedBy")))
            End If


            If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                councilSession.Notes = .GetString(.GetOrdinal("NOTES"))
            End If

            If Not .IsDBNull(.GetOrdinal("NOTETYPE")) Then
                ' NOTETYPE and ORDERNUMBER are read as Decimal, Oracle's NUMBER mapping, and
                ' converted with CInt.
                councilSession.NoteType = CInt(.GetDecimal(.GetOrdinal("NOTETYPE")))
            End If
            If Not .IsDBNull(.GetOrdinal("ORDERNUMBER")) Then
                councilSession.OrderNumber = CInt(.GetDecimal(.GetOrdinal("ORDERNUMBER")))
            End If

            If Not .IsDBNull(.GetOrdinal("NOTES_2")) Then
                councilSession.Notes2 = .GetString(.GetOrdinal("NOTES_2"))
            End If

            If Not .IsDBNull(.GetOrdinal("COUNCIL_NUMBER")) Then
                councilSession.CouncilNumber = EncodeString(.GetString(.GetOrdinal("COUNCIL_NUMBER")))
            End If

        End With

        Return councilSession

    End Function
#End Region

End Class
End Namespace
