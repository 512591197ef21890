' Models one loan or reservation of a physical item and checks it before it is stored. Save runs
' Validate, which calls ValidateEtats, and hands the object to the data layer only when IsValid
' holds. Save and Delete get that layer from GetDAL, which throws in this base class, so only
' subclasses that override it can persist. ValidateEtats uses the previous loan set through
' DernierEmprunt, both to default Sortie and to require that a new exit not come before that
' loan's return day, so that property should be set before validating. Shared functions fetch GED
' object lists per item kind straight from the DAL factory.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class Circulation
    Inherits GEDEntite
    Implements IDisposable

#Region "Private"
    Private m_idConvention As Long
    Private m_idCirculation As Long
    ''' <summary>
    ''' Defaults to RETOUR (0), so a new object counts as returned until a state is assigned, and
    ''' ValidateEtats would then close it into history.
    ''' </summary>
    Private m_reservationEmprunt As ETATRESERVATION = ETATRESERVATION.RETOUR
    Private m_emprunteur As String
    Private m_telephone As String
    Private m_poste As String
    Private m_sortie As Date
    Private m_retourPrevu As Date
    Private m_retour As Date
    Private m_enHistorique As Boolean
    ''' <summary>
    ''' Protected so each subclass's own id property (IdDossierPhysique, IdContenuSommaire,
    ''' IdDocumentPhysique) reads and writes this same value, which is also exposed as IdType.
    ''' </summary>
    Protected m_idType As Long
    Private m_courriel As String
    Private m_remarque As String
    ''' <summary>
    ''' Becomes True on the first Sortie assignment and is never reset; from then on Sortie no
    ''' longer follows the previous loan.
    ''' </summary>
    Private dejaAssigne As Boolean = False
    ''' <summary>
    ''' Previous loan of the same item, supplied through DernierEmprunt; Nothing means no earlier
    ''' loan is known, which turns off both the Sortie default and the exit-date check.
    ''' </summary>
    Protected m_dernierEmprunt As Circulation
    Protected m_derniereReservation As Circulation
#End Region

#Region "Public Property"
    ''' <summary>
    ''' Values 0 and -1 mark closed states (returned, cancelled); 1 and 2 mark open states, which
    ''' ValidateEtats checks in full.
    ''' </summary>
    Public Enum ETATRESERVATION
        EMPRUNTE = 2
        RESERVE = 1
        RETOUR = 0
        ANNULE = -1
    End Enum
    Public Property IdConvention() As Long
        Get
            Return m_idConvention
        End Get
        Set(ByVal Value As Long)
            m_idConvention = Value
        End Set
    End Property

    Public Property Id() As Long
        Get
            Return m_idCirculation
        End Get
        Set(ByVal Value As Long)
            m_idCirculation = Value
        End Set
    End Property

    Public Property ReservationEmprunt() As ETATRESERVATION
        Get
            Return m_reservationEmprunt
        End Get
        Set(ByVal Value As ETATRESERVATION)
            m_reservationEmprunt = Value
        End Set
    End Property
    Public Property Emprunteur() As String
        Get
            Return m_emprunteur
        End Get
        Set(ByVal Value As String)
            m_emprunteur = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return m_telephone
        End Get
        Set(ByVal Value As String)
            m_telephone = Value
        End Set
    End Property

    Public Property Poste() As String
        Get
            Return m_poste
        End Get
        Set(ByVal Value As String)
            m_poste = Value
        End Set
    End Property

    Public Property Sortie() As Date
        Get
            ' Until Sortie is set explicitly, reading it copies the previous loan's planned return
            ' into m_sortie, so a new loan starts where the last one was due back; this getter
            ' therefore writes state.
            If (Not dejaAssigne AndAlso Not m_dernierEmprunt Is Nothing) Then
                m_sortie = m_dernierEmprunt.RetourPrevu
            End If
            Return m_sortie
        End Get
        Set(ByVal Value As Date)
            m_sortie = Value
            dejaAssigne = True
        End Set
    End Property

    Public Property RetourPrevu() As Date
        Get
            Return m_retourPrevu
        End Get
        Set(ByVal Value As Date)
            m_retourPrevu = Value
        End Set
    End Property

    Public ReadOnly Property RetourPrevuTxt() As String
        Get
            ' Year 1 is the Date default, so an unset planned return shows N/A instead of a
            ' first-century date.
            If (m_retourPrevu.Year = 1) Then
                Return "N/A"
            Else
                Return m_retourPrevu.ToShortDateString
            End If
        End Get
    End Property

    Public Property Retour() As Date
        Get
            Return m_retour
        End Get
        Set(ByVal Value As Date)
            m_retour = Value
        End Set
    End Property

    Public Property EstHistorique() As Boolean
        Get
            Return m_enHistorique
        End Get
        Set(ByVal Value As Boolean)
            m_enHistorique = Value
        End Set
    End Property

    Public Property Courriel() As String
        Get
            Return m_courriel
        End Get
        Set(ByVal Value As String)
            m_courriel = Value
        End Set
    End Property

    Public Property Remarque() As String
        Get
            Return m_remarque
        End Get
        Set(ByVal Value As String)
            m_remarque = Value
        End Set
    End Property

    Public Overridable Property IdType() As Long
        Get
            Return m_idType
        End Get
        Set(ByVal Value As Long)
            m_idType = Value
        End Set
    End Property


#End Region

#Region "Public Shared Function"

    ''' <summary>
    ''' This base version always throws; Save and Delete only work on a subclass that returns its
    ''' own ICirculationDAL.
    ''' </summary>
    Protected Overridable Overloads Function GetDAL(ByVal objSession As DALSession) As DAL.ICirculationDAL
        Throw New NotSupportedException(" CirculationDAL n'est pas supporte. Instanciez un objet des classes d'enfant")
    End Function

    ''' <summary>
    ''' Each shared lookup resolves a DAL by its registered key, casts it to the kind-specific
    ''' interface, and passes the convention id and the list of item ids straight through; nothing
    ''' is validated here.
    ''' </summary>
    Public Shared Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As Generic.List(Of Long), ByVal objsession As DALSession) As ArrayList
        Return CType(DALFactory.GetDAL(objsession, "DossierPhysiqueCirculation"), DAL.IDossierPhysiqueCirculation).GetDossierPhysiqueObjetGedList(idConvention, idList)
    End Function

    Public Shared Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, idList As Generic.List(Of Long), ByVal objsession As DALSession) As ArrayList
        Return CType(DALFactory.GetDAL(objsession, "ContenuSommaireCirculation"), DAL.IContenuSommaireCirculation).GetContenuSommaireObjetGedList(idConvention, idList)
    End Function


    Public Shared Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, idList As Generic.List(Of Long), ByVal objsession As DALSession) As ArrayList
        Return CType(DALFactory.GetDAL(objsession, "DocumentPhysiqueCirculation"), DAL.IDocumentPhysiqueCirculation).GetDocumentPhysiqueObjetGedList(idConvention, idList)
    End Function

#End Region

#Region "Public Function"

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        ' Note : rien à valider : les enregistrement associé doivent être supprimer
        GetDAL(objSession).SupprimerUneCirculation(Me)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)

        Validate()
        ' Errors collected by ValidateEtats decide this; an invalid object is dropped without any
        ' exception, so callers must check IsValid themselves.
        If [IsValid] Then

            GetDAL(objSession).MettreAJourUneCirculation(Me)
        End If
    End Sub

    Protected Overrides Sub Validate()

        ValidateEtats()

    End Sub

    Public Sub ValidateEtats()
        ' Closing states skip all checks: the return is stamped with the current time and the row
        ' moves to history, overwriting any Retour already set.
        If Me.ReservationEmprunt = Circulation.ETATRESERVATION.RETOUR Or Me.ReservationEmprunt = Circulation.ETATRESERVATION.ANNULE Then
            Me.Retour = Date.Now
            Me.EstHistorique = True
        Else
            ' Open states (reserved or borrowed) collect every failing rule instead of stopping at
            ' the first, so one call can report up to three errors.
            If Not EmprunteurValid() Then
                AjouterErreurValidation(My.Resources.Circulation.message_EmprunteurNull)
            End If
            If Not EstRetourPrevuValide() Then
                AjouterErreurValidation(My.Resources.Circulation.message_EmpruntPlusRetour)
            End If
            If Not EstSortieValide() Then
                ' EstSortieValide can only fail when m_dernierEmprunt is set, so reading its
                ' Retour here is covered by that condition.
                AjouterErreurValidation(String.Format(My.Resources.Circulation.message_DateEmprunt, m_dernierEmprunt.Retour.ToString("yyyy-MM-dd")))
            End If

        End If
    End Sub

    Public Function EstRetourPrevuValide() As Boolean
        ' An unset planned return (the Date default) is accepted; otherwise it must fall on or
        ' after Sortie, which may itself be the value defaulted from the previous loan.
        If (Me.RetourPrevu = CDate("01-01-0001")) Then
            Return True
        Else
            Return Me.RetourPrevu >= Me.Sortie
        End If
    End Function

    Public WriteOnly Property DernierEmprunt() As Circulation
        Set(ByVal value As Circulation)
            m_dernierEmprunt = value
        End Set
    End Property

    Public WriteOnly Property DernierReservation() As Circulation
        Set(ByVal value As Circulation)
            m_derniereReservation = value
        End Set
    End Property

    Public Function EstSortieValide() As Boolean

        Dim valide As Boolean = True
        If Not m_dernierEmprunt Is Nothing Then
            ' Skipped when the previous loan is this same record, so re-saving an existing loan is
            ' not compared with itself. Formatting to yyyy/MM/dd and parsing back drops the time,
            ' so an exit at 09:00 on the day the last loan came back at 15:00 still passes.
            If Not m_dernierEmprunt.Id = Me.Id Then
                ' On s'assure que la sortie est plus grande que le dernier emprunt retour
                valide = Date.Parse(Me.Sortie.ToString("yyyy/MM/dd")) >= Date.Parse(m_dernierEmprunt.Retour.ToString("yyyy/MM/dd"))
            End If

        End If
        Return valide
    End Function
    Public Function EmprunteurValid() As Boolean
        Dim valide As Boolean = True
        ' In Visual Basic a Nothing string equals "", so a missing borrower fails just like an
        ' empty one, while a name made only of spaces passes.
        If Me.Emprunteur = "" Then
            valide = False
        End If
        Return valide
    End Function

#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

#End Region


End Class
