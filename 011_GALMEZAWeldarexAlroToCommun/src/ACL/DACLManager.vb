' Builds, stores and evaluates ACLs through the data-access object registered under "Permission",
' shared through one process-wide instance. The write and fetch methods use the caller's
' DALSession, but GetACL opens and closes its own, so each level of a permission check opens a
' fresh session. PermissionEstAccorde puts the user ahead of its groups and checks each identity
' against the object's ACL. If none matches, it repeats the check on the parent ACL named by
' SIDParent until an entry decides or no ACL or parent is left.
Option Explicit On
Option Strict On

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports log4net

Namespace ACL
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Orchestrator du systeme de permission et d'ACL
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class DACLManager

#Region "Champs"

        ''' <summary>
        ''' Created when the type is first used; GetInstance always returns this object.
        ''' </summary>
        Private Shared m_instance As New DACLManager()
        Private m_adminGroup As String

        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Constructeurs et destructeurs"

#End Region

#Region "Proprietes"

#End Region

#Region "Méthodes"

        Public Shared Function GetInstance() As DACLManager
            Return m_instance
        End Function

        Public Sub Init(ByVal adminGroup As String)
            m_adminGroup = adminGroup
        End Sub

        ''' <summary>
        ''' The resulting ACL has one entry, giving the owner granted and transmission masks of 7,
        ''' and is persisted with the caller's session before it is returned. A Nothing parent
        ''' leaves SIDParent unset, so inherited checks stop at this ACL.
        ''' </summary>
        Public Function CreerACLStandard(ByVal session As DALSession, ByVal objet As IObjetSecure, ByVal objetParent As IObjetSecure) As ACL
            Dim acl As New ACL()

            acl.Proprietaire = objet.GetProprietaire()
            acl.SID = objet.GetSID()

            If (objetParent IsNot Nothing) Then
                acl.SIDParent = objetParent.GetSID()
            End If

            Dim ace As New ACE()

            ace.Identite = objet.GetProprietaire()
            ace.IdentiteType = IdentiteType.USAGER
            ace.TransmissionMask = 7
            ace.GrantedPermissionMask = 7

            ' Runs after SID is set, so AjouterACE stamps the entry with this ACL's SID.
            acl.AjouterACE(ace)

            InsererACL(session, acl)
            Return acl
        End Function

        Public Sub InsererACL(ByVal session As DALSession, ByVal theACL As ACL)
            ' DirectCast throws InvalidCastException if the object the factory returns does not
            ' implement IPermissionDAL.
            DirectCast(DALFactory.GetInstance().GetDAL(session, "Permission"), IPermissionDAL).CreerACL(theACL)
        End Sub

        Public Sub UpdateACL(ByVal session As DALSession, ByVal theACL As ACL)
            DirectCast(DALFactory.GetInstance().GetDAL(session, "Permission"), IPermissionDAL).UpdateACL(theACL)
        End Sub

        Public Sub InsertACE(ByVal session As DALSession, ByVal theACE As ACE)
            DirectCast(DALFactory.GetInstance().GetDAL(session, "Permission"), IPermissionDAL).InsertACE(theACE)
        End Sub

        Public Function GetACL(ByVal sid As String) As ACL
            Dim objDALFactory As DALFactory = DALFactory.GetInstance()

            ' The Using block disposes the session on both the return and the rethrow paths.
            Using session As DALSession = objDALFactory.OpenSession()
                Try
                    Return DirectCast(objDALFactory.GetDAL(session, "Permission"), IPermissionDAL).FetchACL(sid)
                Catch ex As DALException
                    m_logger.Error("impossible de charger l'acl " & sid, ex)
                    ' Rethrows the original exception after logging it.
                    Throw
                End Try
            End Using
        End Function


        Public Function GetACElist(ByVal objSession As DALSession, ByVal sid As String, ByVal sidParent As String, ByVal recursivePermission As Boolean) As ACEList
            Dim theList As New ACEList()

            ' The DAL fills theList in place; the final argument is passed as Nothing.
            DirectCast(DALFactory.GetInstance().GetDAL(objSession, "Permission"), IPermissionDAL).FetchACElist(sid, sidParent, recursivePermission, theList, Nothing)

            Return theList
        End Function

        Public Function GetACE(ByVal objSession As DALSession, ByVal id As Long) As ACE
            Return DirectCast(DALFactory.GetInstance().GetDAL(objSession, "Permission"), IPermissionDAL).FetchACE(id)
        End Function

        Public Function GetACE(ByVal objSession As DALSession, ByVal idACL As String, ByVal identity As String) As ACE
            Return DirectCast(DALFactory.GetInstance().GetDAL(objSession, "Permission"), IPermissionDAL).FetchACE(idACL, identity)
        End Function


        Public Sub DeleteACL(ByVal session As DALSession, ByVal sid As String)
            Dim objDALFactory As DALFactory = DALFactory.GetInstance()
            Try
                DirectCast(objDALFactory.GetDAL(session, "Permission"), IPermissionDAL).DetruireACL(sid)
            Catch ex As DALException
                m_logger.Error("impossible de detruire l'acl " & sid, ex)
                Throw
            End Try

        End Sub

        Public Function PermissionEstAccorde(ByVal maskPermissionDemande As Long, ByVal identity As String, ByVal groupes As String(), ByVal objetSecure As IObjetSecure) As Boolean
            ' The array has one slot more than the group list. For example, groups {"g1","g2"}
            ' give {identity,"g1","g2"}, and an empty group list gives just {identity}.
            Dim identities As String() = New String(groupes.Length) {}
            System.Array.Copy(groupes, 0, identities, 1, groupes.Length)
            identities(0) = identity

            ' A request for AJOUT is evaluated as a request for MODIFICATION.
            If maskPermissionDemande = PermissionType.AJOUT Then
                maskPermissionDemande = PermissionType.MODIFICATION
            End If

            Return PermissionEstAccorde(maskPermissionDemande, identities, objetSecure.GetSID(), objetSecure.GetTypeObjetSecure(), 0)
        End Function

        Private Function PermissionEstAccorde(ByVal maskPermissionDemande As Long, ByVal identities As String(), ByVal sidObjet As String, ByVal typeObjet As ObjetSecureType, ByVal inheritanceLevel As Integer) As Boolean
            Dim theACL As ACL = GetACL(sidObjet)

            If theACL Is Nothing Then
                Return False
            End If

            Dim pe As PermissionEvaluation

            pe = PermissionEvaluation.NOMATCH

            ' Identities are tried in order, and the first one that any entry matches decides, so
            ' an entry for the user overrides entries for its groups.
            For Each identity As String In identities
                pe = EvaluatePermission(identity.ToLower(), maskPermissionDemande, inheritanceLevel, typeObjet, theACL)

                If pe <> PermissionEvaluation.NOMATCH Then
                    Exit For
                End If
            Next identity

            ' NOMATCH falls out of the Select with no return and goes on to the parent; the other
            ' two results decide immediately.
            Select Case pe
                Case PermissionEvaluation.DENIED
                    Return False
                Case PermissionEvaluation.GRANTED
                    Return True
                Case PermissionEvaluation.NOMATCH
                Case Else
                    Return False
            End Select

            Dim sid As String

            sid = theACL.SIDParent

            If String.IsNullOrEmpty(sid) Then
                Return False
            End If

            ' inheritanceLevel is passed unchanged. The walk ends at an ACL with no parent SID or
            ' at a SID with no stored ACL, and both end with a refusal.
            Return PermissionEstAccorde(maskPermissionDemande, identities, sid, typeObjet, inheritanceLevel)
        End Function

        Private Function EvaluatePermission(ByVal identite As String, ByVal maskPermissionDemande As Long, ByVal inheritanceLevel As Integer, ByVal typeObjet As ObjetSecureType, ByVal theACL As ACL) As PermissionEvaluation
            Dim pe As PermissionEvaluation = PermissionEvaluation.NOMATCH
            Dim it As System.Collections.Generic.IEnumerator(Of ACE) = theACL.ACEEnumeraor

            While it.MoveNext()
                Dim currentACE As ACE = it.Current
                ' Any shared bit denies. For example, with a request of 2 and a denied mask of 3,
                ' 3 And 2 = 2 > 0 gives DENIED. Neither this test nor the grant test checks
                ' IdentiteType.
                If (currentACE.Identite.ToLower().CompareTo(identite) = 0 AndAlso (currentACE.DeniedPermissionMask And maskPermissionDemande) > 0) Then
                    pe = PermissionEvaluation.DENIED
                    Exit While
                End If
            End While

            If pe = PermissionEvaluation.DENIED Then
                Return pe
            End If

            ' A fresh enumerator is needed because the first one is exhausted or stopped partway.
            it = theACL.ACEEnumeraor
            While it.MoveNext()
                Dim currentACE As ACE = it.Current
                ' Granting needs every requested bit. With a request of 3 and a granted mask of 1,
                ' 1 And 3 = 1 ≠ 3, so this entry does not grant. Because the deny pass runs first,
                ' a denial always wins within one ACL.
                If (currentACE.Identite.ToLower().CompareTo(identite) = 0 AndAlso (currentACE.GrantedPermissionMask And maskPermissionDemande) = maskPermissionDemande) Then
                    pe = PermissionEvaluation.GRANTED
                    Exit While
                End If
            End While

            ' Returns NOMATCH when no entry for this identity denies or fully grants, which sends
            ' the caller to the next identity.
            Return pe
        End Function

#End Region
    End Class
End Namespace
