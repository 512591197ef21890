' Stores access control lists and their entries in SQL Server. An ACL is one PGDOC_ACL row keyed
' by its SID, with an optional parent SID and an owner. Each entry is a PGDOC_ACE row that holds
' an identity, its type and three integer masks. CreerACL and UpdateACL both pass each entry to
' InsertACE and store the generated identity back on the entry. FetchACL, FetchACElist and
' FetchACE share one SELECT and map its rows through GetACEFromDataReader. Every command runs on
' the inherited Session connection and is bound to its transaction, and the write methods open
' their own transaction only when the caller has none.
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient

''' <summary>
''' The Session used by every method is inherited from BaseDAL, so one instance works on exactly one
''' connection and its current transaction.
''' </summary>
Public Class MssqlPermissionDAL
    Inherits BaseDAL
    Implements IPermissionDAL

#Region "Private Fields"

    ''' <summary>
    ''' A NULL IdAclParent marks a root ACL; the write methods send DBNull for a missing parent, and
    ''' GetACLFromDataReader leaves SIDParent as Nothing for it.
    ''' </summary>
    Private Const CREER_ACL_SQL As String = "insert into PGDOC_ACL (Id, IdAclParent, proprietaire) values (@id, @idparent, @proprietaire)"
    Private Const UPDATE_ACL_SQL As String = "update PGDOC_ACL set IdAclParent = @idAclParent, Proprietaire = @proprietaire where Id = @idAcl "
    Private Const DELETE_ACL_SQL As String = "delete from PGDOC_ACL where Id = @aclid"
    Private Const FETCH_ACL_SQL As String = "select id, IdAclParent, proprietaire from PGDOC_ACL where id = @aclid"

    ''' <summary>
    ''' Has no WHERE clause on purpose: each reader appends its own filter. Because of the INNER
    ''' JOIN, an entry is returned only when some OBJET row has OBJETSECURESID equal to its ACL id,
    ''' and once per such row. The column order is the ordinal contract used by
    ''' GetACEFromDataReader.
    ''' </summary>
    Private Const FETCH_ACE_SQL As String = "select ACE.id, ACE.idAcl, ACE.identite, ACE.typeIdentite, ACE.grantedPermissionMask, ACE.deniedPermissionMask, ACE.transmissionMask, " _
                                            & "OBJET.ID, OBJET.TITRE " _
                                            & "from PGDOC_ACE ACE " _
                                            & "INNER JOIN OBJET ON OBJET.OBJETSECURESID = ACE.IDACL "

    ''' <summary>
    ''' Used by UpdateACL to clear every entry of an ACL before the current list is inserted again.
    ''' </summary>
    Private Const DELETE_ALL_ACE_SQL As String = "delete from PGDOC_ACE where idAcl = @idAcl "

    Private Const CREER_ACE_SQL As String = "insert into PGDOC_ACE (IdAcl, Identite, TypeIdentite, GrantedPermissionMask, DeniedPermissionMask, TransmissionMask)" _
                                            & " values (@IdAcl, @Identite, @TypeIdentite, @GrantedPermissionMask, @DeniedPermissionMask, @TransmissionMask) set @id = SCOPE_IDENTITY()"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Constructeurs"


#End Region

#Region "Méthodes Act"


    ''' <summary>
    ''' permet de créer un ACL dans la base de données
    ''' </summary>
    ''' <param name="theACL">L'ACL à persister</param>
    ''' <remarks></remarks>
    Private Sub CreerACL(ByVal theACL As ACL.ACL) Implements IPermissionDAL.CreerACL
        Dim cmd As SqlCommand = Nothing
        Dim isInternalTransaction As Boolean
        ' If a caller already started a transaction, this method joins it and leaves commit and
        ' rollback to that caller; only a transaction it opened itself is committed or rolled back
        ' here.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInternalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            ' The ACL row is inserted before its entries so that their IdAcl values point at an
            ' existing row.
            cmd = MssqlCommun.CreateMssqlTextCommand(CREER_ACL_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.NVarChar, theACL.SID)
            If theACL.SIDParent Is Nothing Then
                MssqlCommun.AddParamToCommand(cmd, "idparent", SqlDbType.NVarChar, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(cmd, "idparent", SqlDbType.NVarChar, theACL.SIDParent)
            End If
            MssqlCommun.AddParamToCommand(cmd, "proprietaire", SqlDbType.NVarChar, theACL.Proprietaire)

            cmd.ExecuteNonQuery()

            'insertion de la liste des ACE
            Dim aceEnum As IEnumerator(Of ACE) = theACL.ACEEnumeraor
            While aceEnum.MoveNext
                Dim myAce As ACE = aceEnum.Current
                ' InsertACE uses each entry's own IdACL, not theACL.SID, so the caller must have
                ' set it to this ACL's SID. The returned identity replaces the entry's Id, so
                ' after the call the in-memory entries match their database rows.
                myAce.Id = InsertACE(myAce)
            End While

            If isInternalTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The failure is logged and then rethrown as a DALException that keeps the original
            ' message and inner exception, so callers only need to catch that type.
            m_logger.Error("erreur lors de la creation d'un ACL: ", ex)
            If isInternalTransaction Then
                Me.Session.RollbackTransaction()
            End If
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Supprime un ACL 
    ''' </summary>
    ''' <param name="sid">SID de l'ACL</param>
    ''' <remarks></remarks>
    Private Sub DetruireACL(ByVal sid As String) Implements IPermissionDAL.DetruireACL
        ' Only the PGDOC_ACL row whose Id equals the SID is targeted by this statement. An unknown
        ' SID deletes nothing and does not raise an error.
        Dim cmd As SqlCommand = Nothing
        Dim isInternalTransaction As Boolean
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInternalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(DELETE_ACL_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "aclid", SqlDbType.NVarChar, sid)

            cmd.ExecuteNonQuery()

            If isInternalTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            m_logger.Error("erreur lors de la destruction d'un ACL: ", ex)
            If isInternalTransaction Then
                Me.Session.RollbackTransaction()
            End If
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creer un nouvel ACE
    ''' </summary>
    ''' <param name="theAce">L'ACE à créer</param>        
    ''' <remarks></remarks>
    Private Function InsertACE(ByVal theAce As ACE) As Long Implements IPermissionDAL.InsertACE

        ' Unlike the other write methods, this one never opens a transaction; it relies on the
        ' caller's Session transaction, which CreerACL and UpdateACL provide.
        Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(CREER_ACE_SQL, Me.Session.Connection)

        Me.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "IdAcl", SqlDbType.NVarChar, theAce.IdACL)
        MssqlCommun.AddParamToCommand(cmd, "Identite", SqlDbType.NVarChar, theAce.Identite)
        MssqlCommun.AddParamToCommand(cmd, "TypeIdentite", SqlDbType.Int, CInt(theAce.IdentiteType))
        MssqlCommun.AddParamToCommand(cmd, "GrantedPermissionMask", SqlDbType.Int, theAce.GrantedPermissionMask)
        MssqlCommun.AddParamToCommand(cmd, "DeniedPermissionMask", SqlDbType.Int, theAce.DeniedPermissionMask)
        MssqlCommun.AddParamToCommand(cmd, "TransmissionMask", SqlDbType.Int, theAce.TransmissionMask)

        Dim idOutputParam As New SqlParameter("@id", SqlDbType.BigInt)
        idOutputParam.Direction = ParameterDirection.Output
        cmd.Parameters.Add(idOutputParam)

        cmd.ExecuteNonQuery()
        If cmd IsNot Nothing Then
            cmd.Dispose()
        End If
        ' The output value is read after the command is disposed; the parameter object still holds
        ' the value that ExecuteNonQuery returned.
        Return CLng(idOutputParam.Value)

    End Function

    ''' <summary>
    ''' Lit un ACL dans la base de données
    ''' </summary>
    ''' <param name="sid">L'identifiant de l'ACL à lire</param>
    ''' <returns>Une instance d'un ACL</returns>
    ''' <remarks></remarks>
    Private Function FetchACL(ByVal sid As String) As ACL.ACL Implements IPermissionDAL.FetchACL
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim theACL As ACL.ACL = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(FETCH_ACL_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "aclid", SqlDbType.NVarChar, sid)
            ' SingleRow is enough because Id identifies one ACL. If no row matches, theACL stays
            ' Nothing and the method returns Nothing without loading entries.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                theACL = Me.GetACLFromDataReader(reader)
                ' The reader is closed before FetchACElist runs a second command on the same
                ' connection, which would otherwise still have an open reader on it.
                reader.Close()
            End If
            Dim listeACE As New ACEList
            Dim level As Integer
            If theACL IsNot Nothing Then
                ' recursivePermission is False, so only this ACL's own entries are loaded, all
                ' with level 0. Inherited entries come only from calling FetchACElist with
                ' recursion on.
                FetchACElist(theACL.SID, theACL.SIDParent, False, listeACE, level)
                For Each ace As ACE In listeACE
                    theACL.AjouterACE(ace)
                Next
            End If
        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACL: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
        End Try

        Return theACL
    End Function

    ''' <summary>
    ''' Modifie un ACL
    ''' </summary>
    ''' <param name="theACL">L'ACL à modifier</param>
    ''' <remarks></remarks>
    Private Sub UpdateACL(ByVal theACL As ACL.ACL) Implements IPermissionDAL.UpdateACL
        Dim cmd As SqlCommand = Nothing
        Dim cmdAce As SqlCommand = Nothing

        Dim isInternalTransaction As Boolean
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInternalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(UPDATE_ACL_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)

            'Je mets à jour les champs Proprio , Proprio parent et IdAcl
            MssqlCommun.AddParamToCommand(cmd, "idAcl", SqlDbType.NVarChar, theACL.SID)
            If theACL.SIDParent Is Nothing Then
                MssqlCommun.AddParamToCommand(cmd, "idAclParent", SqlDbType.NVarChar, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(cmd, "idAclParent", SqlDbType.NVarChar, theACL.SIDParent)
            End If
            MssqlCommun.AddParamToCommand(cmd, "proprietaire", SqlDbType.NVarChar, theACL.Proprietaire)
            cmd.ExecuteNonQuery()


            'suppression de toutes les ACE du ACL
            cmdAce = MssqlCommun.CreateMssqlTextCommand(DELETE_ALL_ACE_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmdAce)
            MssqlCommun.AddParamToCommand(cmdAce, "idAcl", SqlDbType.NVarChar, theACL.SID)
            cmdAce.ExecuteNonQuery()

            'insertion de la liste des ACE
            Dim aceEnum As IEnumerator(Of ACE) = theACL.ACEEnumeraor
            While aceEnum.MoveNext
                Dim myAce As ACE = aceEnum.Current
                myAce.Id = InsertACE(myAce)
            End While

            If isInternalTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'update d'un ACL: ", ex)
            If isInternalTransaction Then
                Me.Session.RollbackTransaction()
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
    ''' Lit la liste des ACE à partir des identifiants d'un ACL(self and Parent)
    ''' </summary>
    ''' <param name="sid">Identifiant de l'ACL</param>
    ''' <param name="sidParent">Identifiant de l'ACL parent</param>
    ''' <param name="ACElist">ACEList les droit de l'ACL recursivement</param>
    ''' <remarks></remarks>
    Private Sub FetchACElist(ByVal sid As String, ByVal sidParent As String, ByVal recursivePermission As Boolean, ByRef ACElist As ACEList, ByRef level As Integer) Implements IPermissionDAL.FetchACElist
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(FETCH_ACE_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            ' Filters the shared SELECT down to the entries of the ACL being visited.
            cmd.CommandText &= " where ACE.idACL = @aclid"
            MssqlCommun.AddParamToCommand(cmd, "aclid", SqlDbType.NVarChar, sid)

            reader = cmd.ExecuteReader

            While reader.Read
                ' Each entry is tagged with the current depth. For example, with level 0 on entry
                ' and recursion on, this ACL's entries get 0, its parent's get 1 and its
                ' grandparent's get 2. Since level is ByRef, the caller can read the final depth
                ' afterwards.
                ACElist.Add(GetACEFromDataReader(reader, level))
            End While

            ' The walk ends when sidParent is Nothing or an empty string, or when the parent
            ' ACL row no longer exists (FetchACL returns Nothing).
            If recursivePermission AndAlso Not String.IsNullOrEmpty(sidParent) Then
                ' FetchACL is used here mainly to learn the parent's own parent SID for the next
                ' step. The parent's entries are then read by the recursive call with the
                ' incremented level.
                Dim ParentACL As ACL.ACL = Me.FetchACL(sidParent)
                If ParentACL IsNot Nothing Then
                    level = level + 1
                    Me.FetchACElist(ParentACL.SID, ParentACL.SIDParent, recursivePermission, ACElist, level)
                End If
            End If
        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACEList: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lit un ACE 
    ''' </summary>
    ''' <param name="id">identifiant de l'ACE à lire</param>
    ''' <returns>une instance de l'ACE</returns>
    ''' <remarks></remarks>
    Private Function FetchACE(ByVal id As Long) As ACE Implements IPermissionDAL.FetchACE
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim theAce As ACE = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(FETCH_ACE_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            cmd.CommandText &= " where ACE.id = @id"
            ' Runs the shared SELECT filtered by the entry's Id. If no row matches, the method
            ' returns Nothing.
            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                theAce = GetACEFromDataReader(reader, 0)
            End If
        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACE: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
        End Try
        Return theAce
    End Function

    ''' <summary>
    ''' Lit un ACE par rapport à l'idACL et l'identity
    ''' </summary>
    ''' <param name="idACL">SID de l'ACL</param>
    ''' <param name="identity">ID de l'utilisateur</param>
    ''' <returns>une instance de l'ACE</returns>
    ''' <remarks></remarks>
    Private Function FetchACE(ByVal idACL As String, ByVal identity As String) As ACE Implements IPermissionDAL.FetchACE
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim theAce As ACE = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(FETCH_ACE_SQL, Me.Session.Connection)
            Me.Session.BindToTransaction(cmd)
            ' With SingleRow, only the first matching entry is returned if the pair matches
            ' several rows; Nothing is returned if none match.
            cmd.CommandText &= " where ACE.idacl = @idacl and ACE.identite = @identity"
            MssqlCommun.AddParamToCommand(cmd, "idacl", SqlDbType.VarChar, idACL)
            MssqlCommun.AddParamToCommand(cmd, "identity", SqlDbType.VarChar, identity)
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                theAce = GetACEFromDataReader(reader, 0)
            End If
        Catch ex As Exception
            m_logger.Error("erreur lors de la lecture d'un ACE: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
        End Try
        Return theAce
    End Function
#End Region

#Region "Méthodes Privées"

    ''' <summary>
    ''' Renvoi une instance de l'ACL à partir du DataReader
    ''' </summary>
    ''' <param name="reader">Le datareader contenant les données</param>
    ''' <returns>Une instance de l'ACL</returns>
    ''' <remarks></remarks>
    Private Function GetACLFromDataReader(ByVal reader As SqlDataReader) As ACL.ACL
        Dim theACL As New ACL.ACL()
        ' Ordinals follow FETCH_ACL_SQL: 0 id, 1 IdAclParent, 2 proprietaire. GetString throws on
        ' a NULL owner, so the owner column must be filled.
        theACL.SID = reader.GetString(0)
        If Not reader.IsDBNull(1) Then
            theACL.SIDParent = reader.GetString(1)
        End If
        theACL.Proprietaire = reader.GetString(2)

        Return theACL
    End Function

    ''' <summary>
    ''' Renvoi une instance de ACE à partir d'un DataReader
    ''' </summary>
    ''' <param name="reader">Le datareader contenant les données</param>
    ''' <returns>Une instance de l'ACE</returns>
    ''' <remarks></remarks>
    Private Function GetACEFromDataReader(ByVal reader As SqlDataReader, ByVal level As Integer) As ACE
        Dim theAce As New ACE

        ' Ordinals follow FETCH_ACE_SQL. The typed getters require bigint columns at 0, 4, 5 and 7
        ' and decimal or numeric columns at 3 and 6; any other column type makes them throw an
        ' InvalidCastException.
        theAce.Id = reader.GetInt64(0)
        theAce.IdACL = reader.GetString(1)
        theAce.Identite = reader.GetString(2)
        ' The stored number is converted to the IdentiteType enumeration by value, so it must
        ' match one of that enumeration's values to be meaningful.
        theAce.IdentiteType = CType(Convert.ToInt32(reader.GetDecimal(3)), IdentiteType)
        theAce.GrantedPermissionMask = reader.GetInt64(4)
        theAce.DeniedPermissionMask = reader.GetInt64(5)
        theAce.TransmissionMask = Convert.ToInt32(reader.GetDecimal(6))
        ' The object columns are read only when not NULL, so IdObject and TitleObject otherwise
        ' keep the defaults of a new ACE.
        If Not reader.IsDBNull(7) Then
            theAce.IdObject = reader.GetInt64(7)
        End If
        If Not reader.IsDBNull(8) Then
            theAce.TitleObject = reader.GetString(8)
        End If
        theAce.Level = level


        Return theAce
    End Function

#End Region


End Class
