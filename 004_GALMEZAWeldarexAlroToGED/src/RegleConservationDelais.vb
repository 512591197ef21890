' Carries one retention rule and its delays as plain text: an Id, code, titre and descripteur,
' then twenty-four delay strings. The delay strings form two parallel sets, grouped in the regions
' Sans chiffre significatif and Avec chiffre significatif, the second marked by Num in its names.
' Inside each set there is a Primaire and a Secondaire series, each with a Code and a Description
' for the Actif, SemiActif and Inactif states, giving 2 × 2 × 3 = 12 strings per set. Properties
' only pass values through, and RegleConservationDelaisList gives the type a list class.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' No member of this class reads or writes the database; the imported DAL namespaces go unused
''' here, so instances are filled and read entirely by outside code.
''' </summary>
Public Class RegleConservationDelais
    ''' <summary>
    ''' Id starts at 0 and nothing in this class assigns it, so 0 remains until a caller sets it.
    ''' </summary>
    Private m_id As Long = 0
    ''' <summary>
    ''' Every String field is initialised to String.Empty, so a fresh instance returns empty strings
    ''' rather than Nothing until a caller explicitly stores Nothing.
    ''' </summary>
    Private m_code As String = String.Empty
    Private m_titre As String = String.Empty
    Private m_descripteur As String = String.Empty
    ''' <summary>
    ''' Primaire codes for the three states of the first set; each has a matching Description field
    ''' below with the same state suffix.
    ''' </summary>
    Private m_delaisPrimaireCodeActif As String = String.Empty
    Private m_delaisPrimaireCodeSemiActif As String = String.Empty
    Private m_delaisPrimaireCodeInactif As String = String.Empty
    Private m_delaisPrimaireDescriptionActif As String = String.Empty
    Private m_delaisPrimaireDescriptionSemiActif As String = String.Empty
    Private m_delaisPrimaireDescriptionInactif As String = String.Empty
    ''' <summary>
    ''' Secondaire series of the first set, mirroring the six Primaire fields one for one.
    ''' </summary>
    Private m_delaisSecondaireCodeActif As String = String.Empty
    Private m_delaisSecondaireCodeSemiActif As String = String.Empty
    Private m_delaisSecondaireCodeInactif As String = String.Empty
    Private m_delaisSecondaireDescriptionActif As String = String.Empty
    Private m_delaisSecondaireDescriptionSemiActif As String = String.Empty
    Private m_delaisSecondaireDescriptionInactif As String = String.Empty

    ''' <summary>
    ''' Second set: same layout as the fields above with Num inserted after Primaire or Secondaire,
    ''' so each field here has exactly one counterpart there.
    ''' </summary>
    Private m_delaisPrimaireNumCodeActif As String = String.Empty
    Private m_delaisPrimaireNumCodeSemiActif As String = String.Empty
    Private m_delaisPrimaireNumCodeInactif As String = String.Empty
    Private m_delaisPrimaireNumDescriptionActif As String = String.Empty
    Private m_delaisPrimaireNumDescriptionSemiActif As String = String.Empty
    Private m_delaisPrimaireNumDescriptionInactif As String = String.Empty
    ''' <summary>
    ''' Secondaire series of the Num set, closing the twenty-four delay fields.
    ''' </summary>
    Private m_delaisSecondaireNumCodeActif As String = String.Empty
    Private m_delaisSecondaireNumCodeSemiActif As String = String.Empty
    Private m_delaisSecondaireNumCodeInactif As String = String.Empty
    Private m_delaisSecondaireNumDescriptionActif As String = String.Empty
    Private m_delaisSecondaireNumDescriptionSemiActif As String = String.Empty
    Private m_delaisSecondaireNumDescriptionInactif As String = String.Empty
    ''' <summary>
    ''' Id is a Long with no range check; zero or negative values are stored as given.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property
    ''' <summary>
    ''' VB names are case-insensitive, so this lower-case code property is also reached as Code; it
    ''' stores the value unchanged, including Nothing.
    ''' </summary>
    Public Property code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            m_code = Value
        End Set
    End Property
    ''' <summary>
    ''' titre is stored unchanged, with no trimming or length limit.
    ''' </summary>
    Public Property titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal Value As String)
            m_titre = Value
        End Set
    End Property


    ''' <summary>
    ''' descripteur follows the same pass-through pattern as code and titre.
    ''' </summary>
    Public Property descripteur() As String
        Get
            Return m_descripteur
        End Get
        Set(ByVal Value As String)
            m_descripteur = Value
        End Set
    End Property

#Region "Sans chiffre significatif"

    ''' <summary>
    ''' Each property in this region maps one-to-one onto the first-set field of the same name with
    ''' an m_ prefix; setters neither mark the object dirty nor raise any event.
    ''' </summary>
    Public Property delaisPrimaireCodeActif() As String
        Get
            Return m_delaisPrimaireCodeActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireCodeActif = Value
        End Set
    End Property
    ''' <summary>
    ''' Each state appears once as Code and once as Description, so a new state needs four
    ''' properties per set: Primaire and Secondaire, each with Code and Description.
    ''' </summary>
    Public Property delaisPrimaireCodeSemiActif() As String
        Get
            Return m_delaisPrimaireCodeSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireCodeSemiActif = Value
        End Set
    End Property
    Public Property delaisPrimaireCodeInactif() As String
        Get
            Return m_delaisPrimaireCodeInactif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireCodeInactif = Value
        End Set
    End Property
    ''' <summary>
    ''' Description properties are independent of their Code counterparts; setting
    ''' delaisPrimaireCodeActif leaves delaisPrimaireDescriptionActif untouched, so callers keep
    ''' each pair consistent themselves.
    ''' </summary>
    Public Property delaisPrimaireDescriptionActif() As String
        Get
            Return m_delaisPrimaireDescriptionActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireDescriptionActif = Value
        End Set
    End Property
    Public Property delaisPrimaireDescriptionSemiActif() As String
        Get
            Return m_delaisPrimaireDescriptionSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireDescriptionSemiActif = Value
        End Set
    End Property
    Public Property delaisPrimaireDescriptionInactif() As String
        Get
            Return m_delaisPrimaireDescriptionInactif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireDescriptionInactif = Value
        End Set
    End Property


    ''' <summary>
    ''' Secondaire properties repeat the Primaire layout for the same three states and touch only
    ''' their own fields.
    ''' </summary>
    Public Property delaisSecondaireCodeActif() As String
        Get
            Return m_delaisSecondaireCodeActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireCodeActif = Value
        End Set
    End Property
    Public Property delaisSecondaireCodeSemiActif() As String
        Get
            Return m_delaisSecondaireCodeSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireCodeSemiActif = Value
        End Set
    End Property
    Public Property delaisSecondaireCodeInactif() As String
        Get
            Return m_delaisSecondaireCodeInactif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireCodeInactif = Value
        End Set
    End Property
    Public Property delaisSecondaireDescriptionActif() As String
        Get
            Return m_delaisSecondaireDescriptionActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireDescriptionActif = Value
        End Set
    End Property
    Public Property delaisSecondaireDescriptionSemiActif() As String
        Get
            Return m_delaisSecondaireDescriptionSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireDescriptionSemiActif = Value
        End Set
    End Property
    ''' <summary>
    ''' Last property of the first set; the region holds twelve properties, one per field declared
    ''' from m_delaisPrimaireCodeActif to m_delaisSecondaireDescriptionInactif.
    ''' </summary>
    Public Property delaisSecondaireDescriptionInactif() As String
        Get
            Return m_delaisSecondaireDescriptionInactif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireDescriptionInactif = Value
        End Set
    End Property
#End Region

#Region "Avec chiffre significatif"
    ''' <summary>
    ''' This region mirrors the one above property for property; a change to the shape of one set
    ''' needs the same change here to keep the two sets parallel.
    ''' </summary>
    Public Property delaisPrimaireNumCodeActif() As String
        Get
            Return m_delaisPrimaireNumCodeActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumCodeActif = Value
        End Set
    End Property
    Public Property delaisPrimaireNumCodeSemiActif() As String
        Get
            Return m_delaisPrimaireNumCodeSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumCodeSemiActif = Value
        End Set
    End Property
    Public Property delaisPrimaireNumCodeInactif() As String
        Get
            Return m_delaisPrimaireNumCodeInactif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumCodeInactif = Value
        End Set
    End Property
    ''' <summary>
    ''' Num description properties, like the plain ones, have no link to their Num code
    ''' counterparts.
    ''' </summary>
    Public Property delaisPrimaireNumDescriptionActif() As String
        Get
            Return m_delaisPrimaireNumDescriptionActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumDescriptionActif = Value
        End Set
    End Property
    Public Property delaisPrimaireNumDescriptionSemiActif() As String
        Get
            Return m_delaisPrimaireNumDescriptionSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumDescriptionSemiActif = Value
        End Set
    End Property
    Public Property delaisPrimaireNumDescriptionInactif() As String
        Get
            Return m_delaisPrimaireNumDescriptionInactif
        End Get
        Set(ByVal Value As String)
            m_delaisPrimaireNumDescriptionInactif = Value
        End Set
    End Property


    ''' <summary>
    ''' Secondaire Num properties complete the second set of twelve.
    ''' </summary>
    Public Property delaisSecondaireNumCodeActif() As String
        Get
            Return m_delaisSecondaireNumCodeActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumCodeActif = Value
        End Set
    End Property
    Public Property delaisSecondaireNumCodeSemiActif() As String
        Get
            Return m_delaisSecondaireNumCodeSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumCodeSemiActif = Value
        End Set
    End Property
    Public Property delaisSecondaireNumCodeInactif() As String
        Get
            Return m_delaisSecondaireNumCodeInactif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumCodeInactif = Value
        End Set
    End Property
    Public Property delaisSecondaireNumDescriptionActif() As String
        Get
            Return m_delaisSecondaireNumDescriptionActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumDescriptionActif = Value
        End Set
    End Property
    Public Property delaisSecondaireNumDescriptionSemiActif() As String
        Get
            Return m_delaisSecondaireNumDescriptionSemiActif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumDescriptionSemiActif = Value
        End Set
    End Property
    ''' <summary>
    ''' Final Num property; its empty-string default is returned until a caller assigns it.
    ''' </summary>
    Public Property delaisSecondaireNumDescriptionInactif() As String
        Get
            Return m_delaisSecondaireNumDescriptionInactif
        End Get
        Set(ByVal Value As String)
            m_delaisSecondaireNumDescriptionInactif = Value
        End Set
    End Property
#End Region

End Class


''' <summary>
''' Collection type for these rules; it adds no members to the project's SortableBindingList, so all
''' list behaviour comes from that base class.
''' </summary>
Public Class RegleConservationDelaisList : Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of RegleConservationDelais)
End Class
