' Groups ACE entries under one SID, with an optional parent SID and an owner. AjouterACE stamps
' each entry with the current SID, so SID should be set before entries are added.
' FindACEByIdentity scans the list in order and returns the first entry that matches both identity
' and type, and RemoveACE removes only that entry. DACLManager reads the entries through
' ACEEnumeraor and follows SIDParent when no entry decides a request.
Namespace ACL

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Conteneur de ACE
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class ACL : Implements IDisposable
#Region "Champs"

        Private m_sid As String
        Private m_sidParent As String
        Private m_proprietaire As String

        ''' <summary>
        ''' Created once with the ACL and never replaced, so the ACEList property exposes this same
        ''' live list, and items added through it are not stamped by AjouterACE.
        ''' </summary>
        Private m_aceList As New SortableBindingList(Of ACE)
#End Region

#Region "Constructeur"

#End Region

#Region "Propriétés"


        Public Property SID() As String
            Get
                Return m_sid
            End Get
            Set(ByVal Value As String)
                m_sid = Value
            End Set
        End Property


        ''' <summary>
        ''' When no entry matches, DACLManager continues the permission check with the ACL stored
        ''' under this SID; Nothing or empty ends the walk with a refusal.
        ''' </summary>
        Public Property SIDParent() As String
            Get
                Return m_sidParent
            End Get
            Set(ByVal Value As String)
                m_sidParent = Value
            End Set
        End Property


        Public Property Proprietaire() As String
            Get
                Return m_proprietaire
            End Get
            Set(ByVal Value As String)
                m_proprietaire = Value
            End Set
        End Property

#End Region

#Region "Méthodes"

        Public Sub AjouterACE(ByVal newACE As ACE)
            ' Copies the SID as it is now; changing SID afterwards does not update entries already
            ' added.
            newACE.IdACL = m_sid
            m_aceList.Add(newACE)
        End Sub

        Public Sub Reset()
            m_aceList.Clear()
        End Sub

        ''' <summary>
        ''' Each read returns a new enumerator over the live list, which lets DACLManager scan the
        ''' entries twice.
        ''' </summary>
        Public ReadOnly Property ACEEnumeraor() As System.Collections.Generic.IEnumerator(Of ACE)
            Get
                Return m_aceList.GetEnumerator()
            End Get
        End Property

        Public ReadOnly Property ACEList() As SortableBindingList(Of ACE)
            Get
                Return m_aceList
            End Get
        End Property

        ''' <summary>
        ''' Only the first matching entry is removed; any duplicates for the same identity and type
        ''' stay in the list.
        ''' </summary>
        Public Sub RemoveACE(ByVal identite As String, ByVal type As IdentiteType)
            Dim toRemove As ACE = FindACEByIdentity(identite, type)

            If toRemove IsNot Nothing Then
                m_aceList.Remove(toRemove)
            End If
        End Sub

        Public Function FindACEByIdentity(ByVal identity As String, ByVal type As IdentiteType) As ACE
            Dim result As ACE = Nothing
            For Each fetchedACE As ACE In m_aceList
                ' String.CompareTo is case-sensitive here, unlike DACLManager's lowered
                ' comparison, and the non-short-circuit And evaluates both conditions for every
                ' entry.
                If fetchedACE.Identite.CompareTo(identity) = 0 And fetchedACE.IdentiteType = type Then
                    result = fetchedACE
                    Exit For
                End If
            Next fetchedACE
            Return result
        End Function

#End Region


        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Releases nothing; it only suppresses finalization.
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
