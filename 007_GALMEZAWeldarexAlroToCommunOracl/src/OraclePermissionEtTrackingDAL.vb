' Stores access-control lists as PGDOC_ACL rows and their entries as PGDOC_ACE rows in Oracle,
' reads them back, and records user logins and logouts in User_LogTime. Each writing method checks
' the session: with no transaction open it starts one and commits or rolls back itself, otherwise
' it joins the caller's transaction and leaves the outcome to the caller. CreerACL and UpdateACL
' write the ACL row first, then pass each entry to InsertACE. FetchACL reads the row, then asks
' FetchACElist for its entries, and FetchACElist can in turn call FetchACL to climb to parent
' lists. Every failure is logged and rethrown as a DALException.
Imports System.Data.Common
Imports System.Text
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun.OutilsCollections
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.DAO
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils
Imports GALMEZA.Weldarex.AlroTo.Commun.SignatureElectronique

#Region "OraclePermissionDAL"
Partial Public Class OraclePermissionDAL
    Inherits BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL

#Region "membres"

    ''' <summary>
    ''' Inserts one ACL row; :idparent receives DBNull when the list has no parent, so a root ACL is
    ''' stored with a NULL IdAclParent.
    ''' </summary>
    Private Const CREER_ACL_SQL As String = " insert into PGDOC_ACL (Id, IdAclParent, proprietaire) " & _
                                    " values (:id, :idparent, :proprietaire)"

    ''' <summary>
    ''' Rewrites only the parent link and owner of an existing ACL row; the entries are replaced
    ''' separately by DELETE_ALL_ACE_SQL followed by fresh inserts.
    ''' </summary>
    Private Const UPDATE_ACL_SQL As String = " update PGDOC_ACL " & _
                                      " set IdAclParent = : idAclParent, Proprietaire = :proprietaire" & _
                                      " where Id = :idAcl "

    ''' <summary>
    ''' Deletes only the ACL row itself; nothing in this statement removes the PGDOC_ACE rows that
    ''' point at it.
    ''' </summary>
    Private Const DELETE_ACL_SQL As String = " delete from PGDOC_ACL" & _
                                     " where Id = :aclid"


    ''' <summary>
    ''' Column order (0 id, 1 parent, 2 owner) is the order GetACLFromDataReader reads by position,
    ''' so the two must change together.
    ''' </summary>
    Private Const FETCH_ACL_SQL As String = " select id, IdAclParent, proprietaire" & _
                                            " from PGDOC_ACL" & _
                                            " where id = :aclid"

    ''' <summary>
    ''' Has no WHERE clause, because each caller appends its own filter (by ACL, by entry id, or by
    ''' ACL plus identity). The INNER JOIN returns an entry only when some OBJET row has
    ''' OBJETSECURESID equal to the entry's ACL, and columns 7 and 8 come from that OBJET row.
    ''' </summary>
    Private Const FETCH_ACE_SQL As String = "select ACE.id, ACE.idAcl, ACE.identite, ACE.typeIdentite, ACE.grantedPermissionMask, ACE.deniedPermissionMask, ACE.transmissionMask, OBJET.ID, OBJET.TITRE from PGDOC_ACE ACE " & _
                                            "INNER JOIN OBJET ON OBJET.OBJETSECURESID = ACE.IDACL "

    ''' <summary>
    ''' Removes every entry of one ACL; UpdateACL runs it before re-inserting the current entries,
    ''' so a list is always replaced as a whole.
    ''' </summary>
    Private Const DELETE_ALL_ACE_SQL As String = " delete from PGDOC_ACE" & _
                                                 " where idAcl = :idAcl "


    ''' <summary>
    ''' The insert sits in an anonymous PL/SQL block so that its RETURNING clause can write the key
    ''' of the new row into the :aceid output bind, which InsertACE reads after execution.
    ''' </summary>
    Private Const CREER_ACE_SQL As String = " DECLARE " & _
                                             "  aceid NUMBER(16);" & _
                                             " BEGIN " & _
                                             "  insert into PGDOC_ACE (Id, IdAcl, Identite, TypeIdentite, GrantedPermissionMask, DeniedPermissionMask, TransmissionMask) " & _
                                             "   values (:Id, :IdAcl, :Identite, :TypeIdentite, :GrantedPermissionMask, :DeniedPermissionMask, :TransmissionMask) " & _
                                             "  returning Id into :aceid;" & _
                                             " END;"

    ''' <summary>
    ''' One logger shared by every instance of this class; each catch block writes to it before
    ''' wrapping the exception.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()


#End Region

#Region "Methodes Interface"

    ''' <summary>
    ''' Creation d'un ACL
    ''' </summary>
    ''' <param name="theACL"></param>
    ''' <remarks></remarks>
    ''' 
    Private Sub CreerACL(ByVal theACL As ACL.ACL) Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.CreerACL
        Dim cmd As OracleCommand = Nothing
        Dim mustCommit As Boolean

        ' mustCommit is True only when this call opened the transaction, so commit and rollback
        ' below happen only here; under a caller's transaction the ACL row and its entries stay
        ' pending until the caller commits.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' demarrer une nouvelle transaction
            mustCommit = True
            Session.BeginTransaction()
        End If

        Try

            ' creation de l'acl parent
            cmd = OracleCommon.CreateOracleTextCommand(CREER_ACL_SQL, Session.Connection)
            ' The command must be bound to the session transaction before execution, so that the
            ' rollback in the catch block also undoes this insert.
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Varchar2, theACL.SID)

            ' A missing parent becomes DBNull.Value, so root ACLs are stored with SQL NULL in
            ' IdAclParent.
            If theACL.SIDParent Is Nothing Then
                OracleCommon.AddParamToCommand(cmd, "idparent", OracleDbType.Varchar2, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "idparent", OracleDbType.Varchar2, theACL.SIDParent)
            End If
            OracleCommon.AddParamToCommand(cmd, "proprietaire", OracleDbType.Varchar2, theACL.Proprietaire)
            cmd.ExecuteNonQuery()

            'creation des ace de l'acl
            Dim enumerateur As IEnumerator(Of ACL.ACE) = theACL.ACEEnumeraor
            While enumerateur.MoveNext()
                Dim currentACE As ACL.ACE = enumerateur.Current
                ' The key generated by the database is written back onto the in-memory entry, so
                ' callers see real ids after the call; an ACL with no entries inserts only its
                ' row.
                currentACE.Id = InsertACE(currentACE)
            End While

            If mustCommit Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' A failure inside InsertACE arrives here already logged and wrapped in a
            ' DALException; it is logged again and wrapped once more, keeping the same message.
            m_logger.Error("erreur lors de la creation d'un ACL: ", ex)
            If mustCommit Then
                Session.RollbackTransaction()
            End If
            ' Rollback runs before the rethrow, so when this method owns the transaction neither
            ' the ACL row nor any entry inserted so far remains.
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Supprime un ACL.
    ''' </summary>
    ''' <param name="sid">sid de l'acl a supprimer</param>
    ''' <remarks></remarks>
    Private Sub DetruireACL(ByVal sid As String) Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.DetruireACL
        Dim cmd As OracleCommand = Nothing
        Dim mustCommit As Boolean
        ' Same ownership rule as CreerACL: only a transaction opened here is committed or rolled
        ' back here.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' demarrer une nouvelle transaction
            mustCommit = True
            Session.BeginTransaction()
        End If

        Try
            ' suppression de l'acl
            cmd = OracleCommon.CreateOracleTextCommand(DELETE_ACL_SQL, Session.Connection)
            Session.BindToTransaction(cmd)
            ' Deleting an SID that does not exist affects no rows and raises no error.
            OracleCommon.AddParamToCommand(cmd, "aclid", OracleDbType.Varchar2, sid)
            cmd.ExecuteNonQuery()

            If mustCommit Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            m_logger.Error("erreur lors de la destruction d'un ACL: ", ex)
            If mustCommit Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Lecture d'un Acl (retour null si non existant)
    ''' </summary>
    ''' <param name="sid">Identifiant de l'acl.</param>
    ''' <returns>l'Acl</returns>
    ''' <remarks></remarks>
    Private Function FetchACL(ByVal sid As String) As ACL.ACL Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.FetchACL
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        ' Stays Nothing when no row matches, and Nothing is what the method returns for an unknown
        ' SID.
        Dim theACL As ACL.ACL = Nothing

        Try

            cmd = OracleCommon.CreateOracleTextCommand(FETCH_ACL_SQL, Session.Connection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "aclid", OracleDbType.Varchar2, sid)

            ' SingleRow reads at most the first matching row; the reader is closed at once so that
            ' FetchACElist can open its own reader on the same connection.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                theACL = GetACLFromDataReader(reader)
                reader.Close()
            End If

            ' Entries are loaded only for an existing ACL; an unknown SID skips the entry query
            ' entirely.
            If theACL IsNot Nothing Then
                Dim listeACE As New ACL.ACEList
                Dim level As Integer
                ' recursivePermission is False here, so only this ACL's own entries are read, all
                ' at level 0; level is passed by reference but stays 0 because no ancestor is
                ' visited.
                FetchACElist(theACL.SID, theACL.SIDParent, False, listeACE, level)


                Dim identities As New List(Of String)

                ' Keeps the first entry read for each identity and drops later ones, by exact
                ' string match on Identite. For example, rows read in order (alice, grant 4),
                ' (bob, grant 1), (alice, grant 8) give an ACL holding only alice/4 and bob/1.
                For Each currentACE As ACL.ACE In listeACE
                    If identities.IndexOf(currentACE.Identite) = -1 Then
                        ' on applique le filtre sur la direction 
                        ' Comme on lit du plus vers le moins, on voit que si l'on dispose déjà 
                        ' de cette personne dans le dictionnaire.
                        ' alors on peut passer à la suivante.
                        theACL.AjouterACE(currentACE)
                        identities.Add(currentACE.Identite)
                    End If

                Next

            End If

        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACL: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' Returns Nothing for an unknown SID and otherwise an ACL carrying its deduplicated
        ' entries; errors raise a DALException instead of returning Nothing.
        Return theACL

    End Function

    ''' <summary>
    ''' Mise a jour d'un Acl
    ''' </summary>
    ''' <param name="theACL">les valeurs mises a jour</param>
    ''' <remarks></remarks>
    Private Sub UpdateACL(ByVal theACL As ACL.ACL) Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.UpdateACL
        Dim cmd As OracleCommand = Nothing
        Dim cmdAce As OracleCommand = Nothing
        Dim mustCommit As Boolean

        ' A transaction opened here is needed because the row update, the entry delete and the
        ' re-inserts must succeed or fail together; under a caller's transaction the caller
        ' decides.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' demarrer une nouvelle transaction
            mustCommit = True
            Session.BeginTransaction()
        End If

        Try

            ' mise a jour de l'acl parent
            cmd = OracleCommon.CreateOracleTextCommand(UPDATE_ACL_SQL, Session.Connection)
            Session.BindToTransaction(cmd)

            ' Parameters are added in a different order from the placeholders in UPDATE_ACL_SQL,
            ' so matching depends on the names the helper gives them.
            OracleCommon.AddParamToCommand(cmd, "idAcl", OracleDbType.Varchar2, theACL.SID)
            OracleCommon.AddParamToCommand(cmd, "idAclParent", OracleDbType.Varchar2, theACL.SIDParent)
            OracleCommon.AddParamToCommand(cmd, "proprietaire", OracleDbType.Varchar2, theACL.Proprietaire)
            cmd.ExecuteNonQuery()

            'Delete all ACE associate to the current ACL
            cmdAce = OracleCommon.CreateOracleTextCommand(DELETE_ALL_ACE_SQL, Session.Connection)
            Session.BindToTransaction(cmdAce)
            OracleCommon.AddParamToCommand(cmdAce, "idAcl", OracleDbType.Varchar2, theACL.SID)
            ' Entries are replaced as a whole rather than diffed, so every entry gets a new
            ' database key after an update, even when it did not change.
            cmdAce.ExecuteNonQuery()

            'updating ace de l'acl
            Dim enumerateur As IEnumerator(Of ACL.ACE) = theACL.ACEEnumeraor
            While enumerateur.MoveNext()
                Dim currentACE As ACL.ACE = enumerateur.Current
                ' Each entry's Id is overwritten with its new key, so ids held from an earlier
                ' fetch no longer point at stored rows once the update commits.
                currentACE.Id = InsertACE(currentACE)
            End While

            If mustCommit Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'update d'un ACL: ", ex)
            If mustCommit Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If cmdAce IsNot Nothing Then
                cmdAce.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Creation d'une ACE. Runs in the session's transaction, if any, like the twin of the SQL Server
    ''' back-end: the caller (CreerACL, UpdateACL) decides whether the entries are kept together. The Id is
    ''' bound NULL, so the database gives the key, which RETURNING ... INTO hands back.
    ''' </summary>
    ''' <param name="theACE">L'ACE a creer</param>
    ''' <returns>l'identifiant de l'ACE creee</returns>
    Private Function InsertACE(ByVal theACE As ACL.ACE) As Long Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.InsertACE
        Dim cmd As OracleCommand = Nothing

        ' Opens no transaction of its own: the insert joins whatever transaction the session
        ' holds, so an entry written with no transaction open is committed on its own.
        Try
            cmd = OracleCommon.CreateOracleTextCommand(CREER_ACE_SQL, Session.Connection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, DBNull.Value)
            OracleCommon.AddParamToCommand(cmd, "IdAcl", OracleDbType.Varchar2, theACE.IdACL)
            OracleCommon.AddParamToCommand(cmd, "Identite", OracleDbType.Varchar2, theACE.Identite)
            ' The identity type enumeration is stored as its integer value; GetACEFromDataReader
            ' converts the integer back with CType.
            OracleCommon.AddParamToCommand(cmd, "TypeIdentite", OracleDbType.Int32, CInt(theACE.IdentiteType))
            OracleCommon.AddParamToCommand(cmd, "GrantedPermissionMask", OracleDbType.Int64, theACE.GrantedPermissionMask)
            OracleCommon.AddParamToCommand(cmd, "DeniedPermissionMask", OracleDbType.Int64, theACE.DeniedPermissionMask)
            OracleCommon.AddParamToCommand(cmd, "TransmissionMask", OracleDbType.Int32, theACE.TransmissionMask)

            ' The output parameter's name matches the :aceid bind in the PL/SQL block, and the
            ' database fills it with the new key after execution.
            Dim idParam As New OracleParameter("aceid", OracleDbType.Int64)
            idParam.Direction = ParameterDirection.Output
            cmd.Parameters.Add(idParam)

            cmd.ExecuteNonQuery()

            ' The output value is an Oracle provider type, so it is turned into a Long through its
            ' string form; a null output makes Parse throw, which the catch turns into a
            ' DALException.
            Return Long.Parse(idParam.Value.ToString())

        Catch ex As Exception
            m_logger.Error("erreur lors de la creation d'un ACE: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Retourne toutes les ACEs associées à un ACL et à ses ACL parents s'il le faut
    ''' </summary>
    ''' <param name="sid">Identifiant de l'ACL (->idAcl dans la table PGDOC_ACL)</param>
    ''' <param name="sidParent">Identifiant de l'ACL parent</param>
    ''' <param name="recursivePermission">True si on veut charger les ACEs des ancetres</param>
    ''' <remarks></remarks>

    Private Sub FetchACElist(ByVal sid As String, _
                             ByVal sidParent As String, _
                             ByVal recursivePermission As Boolean, _
                             ByRef listeACE As ACL.ACEList, _
                             ByRef level As Integer) Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.FetchACElist

        ' listeACE is never cleared here: rows are appended to whatever the caller passes in, and
        ' each recursive step adds its ancestor's entries after those already present.
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Try

            cmd = OracleCommon.CreateOracleTextCommand(FETCH_ACE_SQL, Session.Connection)
            Session.BindToTransaction(cmd)
            ' Filters on the ACL this call is reading; because of the INNER JOIN, entries of an
            ' ACL that no OBJET row points at are not returned.
            cmd.CommandText &= " where ACE.idACL = :aclid"

            OracleCommon.AddParamToCommand(cmd, "aclid", OracleDbType.Varchar2, sid)
            reader = cmd.ExecuteReader()

            While reader.Read()
                ' Each entry is stamped with the current depth: 0 for the ACL itself, 1 for its
                ' parent, 2 for the grandparent, and so on.
                listeACE.Add(GetACEFromDataReader(reader, level))
            End While

            ' Ancestors are walked only when recursivePermission is True, and an empty or Nothing
            ' sidParent ends the walk, as does a parent row that no longer exists (FetchACL
            ' returns Nothing), since its SID and SIDParent are read from what FetchACL returns.
            If recursivePermission AndAlso Not String.IsNullOrEmpty(sidParent) Then
                ' FetchACL builds the parent object, including its own entries, but only the
                ' parent's SID and SIDParent are used here; the entries added to listeACE come
                ' from the recursive call.
                Dim aclParent As ACL.ACL = FetchACL(sidParent)
                If aclParent IsNot Nothing Then
                    ' level is ByRef, so the increment is seen by the recursive call and by the
                    ' original caller, which ends up holding the depth of the last ancestor
                    ' reached. Example: ACL C with parent B with parent A gives C's entries at 0,
                    ' B's at 1, A's at 2, and level ends at 2.
                    level += 1
                    FetchACElist(aclParent.SID, aclParent.SIDParent, recursivePermission, listeACE, level)
                End If
            End If


        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACEList: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' lecture d'une ace
    ''' </summary>
    ''' <param name="id">Identifiant de l'ace.</param>
    ''' <returns>une ace</returns>
    ''' <remarks></remarks>
    Private Function FetchACE(ByVal id As Long) As ACL.ACE Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.FetchACE
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim theACE As ACL.ACE = Nothing

        Try

            cmd = OracleCommon.CreateOracleTextCommand(FETCH_ACE_SQL, Session.Connection)
            Session.BindToTransaction(cmd)
            ' Filters by the entry's primary key; an id with no row, or whose ACL has no OBJET
            ' row, returns Nothing.
            cmd.CommandText &= " where ACE.id = :id"

            OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, id)

            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                ' A single entry read outside any ancestor walk is given level 0.
                theACE = GetACEFromDataReader(reader, 0)
                reader.Close()
            End If

        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACE: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return theACE

    End Function

    ''' <summary>
    ''' lecture d'une ace
    ''' </summary>
    ''' <param name="idACL">Identifiant de l'acl.</param>
    ''' <param name="identity">Identifiant de l'entite</param>
    ''' <returns>une ace</returns>
    ''' <remarks>Renvoie la premiere trouvee...</remarks>
    Private Function FetchACE(ByVal idACL As String, _
                              ByVal identity As String) As ACL.ACE Implements GALMEZA.Weldarex.AlroTo.Commun.ACL.IPermissionDAL.FetchACE

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim theACE As ACL.ACE = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(FETCH_ACE_SQL, Session.Connection)
            Session.BindToTransaction(cmd)
            ' With several entries for the same ACL and identity, SingleRow returns only the first
            ' row the database produces, in no specified order.
            cmd.CommandText &= " where ACE.idacl = :idacl and ACE.identite = :identity"

            OracleCommon.AddParamToCommand(cmd, "idacl", OracleDbType.Varchar2, idACL)
            OracleCommon.AddParamToCommand(cmd, "identity", OracleDbType.Varchar2, identity)

            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                theACE = GetACEFromDataReader(reader, 0)
            End If

        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACE: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return theACE

    End Function

#End Region

#Region "Methodes privees"

    ''' <summary>
    ''' fabrique un Acl a partir du reader
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetACLFromDataReader(ByVal reader As OracleDataReader) As ACL.ACL
        ' Reads by position in the FETCH_ACL_SQL column order; the SID and owner columns are read
        ' without a null check, so a NULL there throws and the caller wraps it.
        Dim theACL As New ACL.ACL
        theACL.SID = reader.GetString(0)

        ' A NULL parent column leaves SIDParent unset, which FetchACElist treats as the top of the
        ' chain.
        If Not reader.IsDBNull(1) Then
            theACL.SIDParent = reader.GetString(1)
        End If
        theACL.Proprietaire = reader.GetString(2)

        Return theACL

    End Function

    ''' <summary>
    ''' fabrique une ace a partir du reader
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <param name="level"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetACEFromDataReader(ByVal reader As OracleDataReader, _
                                          ByVal level As Integer) As ACL.ACE
        Dim theACE As New ACL.ACE
        ' Ordinals 0 to 8 follow the FETCH_ACE_SQL select list; adding or reordering columns there
        ' requires changing these indexes.
        theACE.Id = reader.GetInt64(0)
        theACE.IdACL = reader.GetString(1)
        theACE.Identite = reader.GetString(2)
        ' The stored integer is cast directly to the enumeration, so a value with no matching
        ' member still converts without error.
        theACE.IdentiteType = CType(reader.GetInt32(3), ACL.IdentiteType)
        theACE.GrantedPermissionMask = reader.GetInt64(4)
        theACE.DeniedPermissionMask = reader.GetInt64(5)
        theACE.TransmissionMask = reader.GetInt32(6)

        ' The object columns are read only when not NULL; otherwise IdObject and TitleObject keep
        ' the defaults of a new ACE.
        If Not reader.IsDBNull(7) Then
            theACE.IdObject = reader.GetInt64(7)
        End If
        If Not reader.IsDBNull(8) Then
            theACE.TitleObject = reader.GetString(8)
        End If
        ' Level comes from the caller, not from the database: FetchACElist passes the ancestor
        ' depth, and the single-entry fetches pass 0.
        theACE.Level = level

        Return theACE
    End Function
#End Region

End Class
#End Region

#Region "OracleTrackingDAL"
''' <summary>
''' Records logins as rows of User_LogTime and removes them at logout, using the same rule as the
''' permission class: a transaction is opened and settled here only when the session has none. Both
''' methods log failures and rethrow them as a DALException whose message names the command.
''' </summary>
Public Class OracleTrackingDAL
    Inherits BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.ITrackingDAL

#Region "membres"

    ''' <summary>
    ''' {0} receives the method name ("LogIN" or "LogOUT"), and the original exception message is
    ''' appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the oracle data source: "
    ''' <summary>
    ''' The insert is wrapped in a PL/SQL block so that its RETURNING clause can fill an output bind
    ''' with the new row's key.
    ''' </summary>
    Private Const INSERER_LOGTIME As String = " DECLARE " & _
                                              "   id NUMBER(16);" & _
                                              " BEGIN " & _
                                              "  insert into User_LogTime (userid, LoginTime, usertype, sessionid, userguid) " & _
                                              "   values (:userid, :logintime, :usertype, :sessionid, :userguid) " & _
                                              "   returning Id into :id;" & _
                                              " END;"

    ''' <summary>
    ''' Removes every row matching both the user id and the GUID, so repeated logins that share a
    ''' GUID are all cleared by one logout.
    ''' </summary>
    Private Const DETRUIRE_LOGTIME As String = "Delete User_LogTime where userid = :userid and userguid = :userguid"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Méthodes Interface"

    ''' <summary>
    ''' Classe l utilisateur comme connecté dans la table User_LogTime
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <remarks></remarks>
    Public Sub LogIN(ByVal userID As String, ByVal userType As String, ByVal sessionId As String, ByVal userGUID As String) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.ITrackingDAL.LogIN
        Dim mustCommit As Boolean
        Dim cmd As OracleCommand = Nothing

        ' mustCommit is True only when no transaction was open, so a login recorded inside a
        ' caller's transaction stays pending until that caller commits.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' demarrer une nouvelle transaction
            mustCommit = True
            Session.BeginTransaction()
        End If

        Try
            ' The command is built by hand rather than through OracleCommon, so the connection,
            ' the transaction binding and the binding mode are all set explicitly below.
            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = INSERER_LOGTIME
            cmd.Connection = Me.Session.Connection
            Me.Session.BindToTransaction(cmd)

            ' la requête échoue si BindByName est absent
            cmd.BindByName = True
            OracleCommon.AddParamToCommand(cmd, "userid", OracleDbType.Varchar2, userID)
            ' Login time is the local clock of the process running this code, not the database
            ' server's time.
            OracleCommon.AddParamToCommand(cmd, "logintime", OracleDbType.Date, Now)
            OracleCommon.AddParamToCommand(cmd, "usertype", OracleDbType.Varchar2, userType)
            OracleCommon.AddParamToCommand(cmd, "sessionid", OracleDbType.Varchar2, sessionId)
            OracleCommon.AddParamToCommand(cmd, "userguid", OracleDbType.Varchar2, userGUID)

            Dim idParam As New OracleParameter(":Id", OracleDbType.Int64)
            idParam.Direction = ParameterDirection.Output
            cmd.Parameters.Add(idParam)

            cmd.ExecuteNonQuery()

            ' The key read back is parsed, which throws if the output value is null; that failure
            ' rolls back the insert when this method owns the transaction.
            Dim id As Long = Long.Parse(idParam.Value.ToString())

            If mustCommit Then
                Me.Session.CommitTransaction()
            End If

        Catch oException As Exception
            If mustCommit Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'LogIN'", oException)
            Throw New DALException(String.Format(ERRORMESSAGE, "LogIN") + oException.Message, oException)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Permet de détruire l'entrée de connexion de l'utilisateur dans la table user_logtime
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <remarks></remarks>
    Public Sub LogOUT(ByVal userID As String, ByVal userGUID As String) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.ITrackingDAL.LogOUT
        ' A Nothing user id returns before any transaction or command is created, so nothing is
        ' deleted and no error is raised.
        If userID Is Nothing Then
            Exit Sub
        End If
        Dim mustCommit As Boolean
        Dim cmd As OracleCommand = Nothing

        ' As in LogIN, only a transaction opened here is committed or rolled back here.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' demarrer une nouvelle transaction
            mustCommit = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = DETRUIRE_LOGTIME
            cmd.Connection = Session.Connection
            Session.BindToTransaction(cmd)

            ' la requête échoue si BindByName est absent
            cmd.BindByName = True

            OracleCommon.AddParamToCommand(cmd, "userid", OracleDbType.Varchar2, userID)
            OracleCommon.AddParamToCommand(cmd, "userguid", OracleDbType.Varchar2, userGUID)

            ' Deleting when no row matches affects nothing and raises no error, so calling LogOUT
            ' twice is harmless.
            cmd.ExecuteNonQuery()

            If mustCommit Then
                Session.CommitTransaction()
            End If

        Catch oException As Exception
            If mustCommit Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'LogOUT'", oException)
            Throw New DALException(String.Format(ERRORMESSAGE, "LogOUT") + oException.Message, oException)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

    End Sub


#End Region

End Class
#End Region
