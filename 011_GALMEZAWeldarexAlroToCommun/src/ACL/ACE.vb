' Holds one access-control entry: an identity and its type, the SID of the owning ACL, and three
' bit masks for granted, denied and inherited permissions, plus level and target-object fields. A
' new entry grants and transmits 7 and denies nothing until a caller changes the masks.
' DACLManager reads an entry's denied mask before its granted mask when the entry's identity
' matches. ACEList is a sortable binding list of these entries.
Namespace ACL
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Représente une Access control entry
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class ACE

#Region "Champs"

        Private m_id As Long
        ''' <summary>
        ''' A string rather than a number: ACL.AjouterACE fills it with the owning ACL's SID when
        ''' the entry is added.
        ''' </summary>
        Private m_idACL As String
        Private m_identite As String
        Private m_identiteType As IdentiteType
        ''' <summary>
        ''' Starts at 7, the same value DACLManager.CreerACLStandard sets explicitly, so an entry
        ''' built with the default constructor grants that mask unless it is changed.
        ''' </summary>
        Private m_grantedPermissionMask As Long = 7
        ''' <summary>
        ''' Starts at zero, so a new entry denies nothing; EvaluatePermission treats any bit shared
        ''' with the requested mask as a denial.
        ''' </summary>
        Private m_deniedPermissionMask As Long
        ''' <summary>
        ''' An Integer, unlike the two Long permission masks, with the same default of 7.
        ''' </summary>
        Private m_transmissionMask As Integer = 7
        Private m_level As Integer

        Private m_idObject As Long
        ''' <summary>
        ''' Starts as an empty string rather than Nothing.
        ''' </summary>
        Private m_titleObject As String = String.Empty
#End Region

#Region "Constructeur"

#End Region

#Region "Propriétés"

        Public Property Id() As Long
            Get
                Return m_id
            End Get
            Set(ByVal Value As Long)
                m_id = Value
            End Set
        End Property


        Public Property IdACL() As String
            Get
                Return m_idACL
            End Get
            Set(ByVal Value As String)
                m_idACL = Value
            End Set
        End Property

        ''' <summary>
        ''' DACLManager matches this value case-insensitively by lowering both sides, while
        ''' ACL.FindACEByIdentity compares it case-sensitively and also checks IdentiteType.
        ''' </summary>
        Public Property Identite() As String
            Get
                Return m_identite
            End Get
            Set(ByVal Value As String)
                m_identite = Value
            End Set
        End Property

        Public Property IdentiteType() As IdentiteType
            Get
                Return m_identiteType
            End Get
            Set(ByVal Value As IdentiteType)
                m_identiteType = Value
            End Set
        End Property

        ''' <value>Masque de permission</value>
        ''' <returns>Masque de permission</returns>
        ''' <remarks>
        ''' UTILISÉ POUR INDIQUER QUELLES PERMISSION SONT ACCORDÉES
        ''' </remarks>
        Public Property GrantedPermissionMask() As Long
            Get
                Return m_grantedPermissionMask
            End Get
            Set(ByVal Value As Long)
                m_grantedPermissionMask = Value
            End Set
        End Property

        ''' <value>Masque de permission</value>
        ''' <returns>Masque de permission</returns>
        ''' <remarks>
        ''' UTILISÉ POUR INDIQUER QUELLES PERMISSION SONT REFUSÉES
        ''' </remarks>
        Public Property DeniedPermissionMask() As Long
            Get
                Return m_deniedPermissionMask
            End Get
            Set(ByVal Value As Long)
                m_deniedPermissionMask = Value
            End Set
        End Property

        ''' <value>Masque de permission</value>
        ''' <returns>Masque de permission</returns>
        ''' <remarks>
        ''' Quand on applique la permission dans un dossier Cabinet ou Dossier 
        ''' cette propriété indique quelles permissions seront appliquées par 
        ''' héritage aux objets de type dessous
        ''' </remarks>
        Public Property TransmissionMask() As Integer
            Get
                Return m_transmissionMask
            End Get
            Set(ByVal Value As Integer)
                m_transmissionMask = Value
            End Set
        End Property

        Public Property Level() As Integer
            Get
                Return m_level
            End Get
            Set(ByVal Value As Integer)
                m_level = Value
            End Set
        End Property

        Public Property IdObject() As Long
            Get
                Return m_idObject
            End Get
            Set(ByVal Value As Long)
                m_idObject = Value
            End Set
        End Property


        Public Property TitleObject() As String
            Get
                Return m_titleObject
            End Get
            Set(ByVal Value As String)
                m_titleObject = Value
            End Set
        End Property
#End Region

#Region "Méthodes"

#End Region

    End Class

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste de type ACEBindingList
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class ACEList
        Inherits SortableBindingList(Of ACE)
    End Class
End Namespace
