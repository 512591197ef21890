' Retention delay for one convention: a code, a description, a delay type and three phase flags
' (active, semi-active, inactive), with change tracking through MarkDirty. Save first checks
' IsValid and throws the joined validation messages. It then derives DelaisJours from the code for
' the three numeric types and inserts or updates through the DAL resolved under the
' "DelaisConservation" key. Validate records one message per failing rule: the code must be a
' non-negative integer under a per-type ceiling, and each phase flag must suit the delay type.
' Descripteur builds a display label from the type's resource text.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class DelaisConservation
    Inherits GEDEntite
    Implements IDisposable

#Region " Champs "

    Private m_id As Long
    Private m_conventionId As Long
    Private m_code As String = String.Empty
    Private m_description As String = String.Empty
    Private m_actif As Boolean
    Private m_semiActif As Boolean
    Private m_inactif As Boolean
    Private m_typeDelais As DelaisType
    ''' <summary>
    ''' Save overwrites this each time, writing -1 again for every type other than ANNEES, MOIS and
    ''' JOURS.
    ''' </summary>
    Private m_delaisJours As Integer = -1 ' Délai exprimé en jours. Pour la validation

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Unlike the setters below, Id and ConventionId do not call MarkDirty, so changing only them
    ''' leaves the dirty state as it was.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property


    Public Property ConventionId() As Long
        Get
            Return m_conventionId
        End Get
        Set(ByVal value As Long)
            m_conventionId = value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            ' Assigning the current value does nothing, so MarkDirty fires only on an actual
            ' change; the setters below follow the same pattern.
            If Value <> m_code Then
                m_code = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            If Value <> m_description Then
                m_description = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property IsActif() As Boolean
        Get
            Return m_actif
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_actif Then
                m_actif = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property IsInactif() As Boolean
        Get
            Return m_inactif
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_inactif Then
                m_inactif = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property IsSemiActif() As Boolean
        Get
            Return m_semiActif
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_semiActif Then
                m_semiActif = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property TypeDelais() As DelaisType
        Get
            Return m_typeDelais
        End Get
        Set(ByVal Value As DelaisType)
            If m_typeDelais <> Value Then
                m_typeDelais = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property DelaisJours() As Integer
        Get
            Return m_delaisJours
        End Get
        Set(ByVal Value As Integer)
            If m_delaisJours <> Value Then
                m_delaisJours = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' non persistée
    ''' </summary>
    Public ReadOnly Property Descripteur() As String
        Get
            ' Numeric types prefix the code to the label: Code "5" with ANNEES gives "5 " followed
            ' by the ANNEES resource text. The other types show the resource text alone.
            Select Case m_typeDelais
                Case DelaisType.ANNEES
                    Return m_code + " " + My.Resources.DelaisConservationTypes.DelaisTypeANNEES
                Case DelaisType.CONSERVATION
                    Return My.Resources.DelaisConservationTypes.DelaisTypeCONSERVATION
                Case DelaisType.DESTRUCTION
                    Return My.Resources.DelaisConservationTypes.DelaisTypeDESTRUCTION
                Case DelaisType.ECHANTILLONNAGE
                    Return My.Resources.DelaisConservationTypes.DelaisTypeECHANTILLONNAGE
                Case DelaisType.JOURS
                    Return m_code + " " + My.Resources.DelaisConservationTypes.DelaisTypeJOURS
                Case DelaisType.MISEAJOUR
                    Return My.Resources.DelaisConservationTypes.DelaisTypeMISAJOURS
                Case DelaisType.MOIS
                    Return m_code + " " + My.Resources.DelaisConservationTypes.DelaisTypeMOIS
                Case DelaisType.TRI
                    Return My.Resources.DelaisConservationTypes.DelaisTypeTRI
                Case DelaisType.VERIFICATION
                    Return My.Resources.DelaisConservationTypes.DelaisTypeVERIFICATION
                Case DelaisType.VIGUEUR
                    Return My.Resources.DelaisConservationTypes.DelaisTypeVIGUEUR
                Case Else
                    ' A type value outside the ten listed cases makes reading the label throw.
                    Throw New Exception("type de delais non supporte")
            End Select
        End Get
    End Property

#End Region

#Region " Methodes Publiques "

    ''' <summary>
    ''' Each shared lookup resolves the DAL for the given session and returns whatever its fetch
    ''' returns.
    ''' </summary>
    Public Shared Function GetDelaisConservation(ByVal ObjSession As DALSession, ByVal id As Long) As DelaisConservation
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(DALFactory.GetDAL(ObjSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelais(id)
    End Function

    Public Shared Function GetDelaisConservationByCode(ByVal objSession As DALSession, ByVal code As String, ByVal idConvention As Long) As DelaisConservation
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(DALFactory.GetDAL(objSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisByCode(code, idConvention)
    End Function

    ''' <summary>
    ''' Deletion is keyed only on m_id; the other fields of the instance play no part.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(DALFactory.GetDAL(objSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        iDelais.DeleteDelais(m_id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' Validation failure stops Save before any DAL call. Messages are joined with " - ", so
        ' errors A, B and C give the resource prefix followed by "A - B - C".
        If Not IsValid Then
            Dim textErreur As String = ""
            Dim erreurValidationList As New List(Of ErreurValidation)
            erreurValidationList = Erreurs
            For i As Integer = 1 To erreurValidationList.Count
                textErreur = textErreur & erreurValidationList(i - 1).Message
                If i < erreurValidationList.Count Then
                    textErreur = textErreur & " - "
                End If
            Next
            Throw New ErreurValidationException(My.Resources.DelaisConservation.ResourceManager.GetString("MessageErreur") + textErreur)
        End If

        'calcul le delais en jours : utilisé par la validation et peut aussi servir a sauvegarder le delais en jours en base
        Select Case TypeDelais
            Case DelaisType.ANNEES
                ' Code "2" gives 2 × 365 = 730 days; the ValidateCode ceiling of 273972 keeps this
                ' product within Integer range.
                DelaisJours = Integer.Parse(Code) * 365 'en jours

            Case DelaisType.MOIS
                ' Months count as 30 days, so Code "6" gives 180.
                DelaisJours = Integer.Parse(Code) * 30 'approximatif

            Case DelaisType.JOURS
                DelaisJours = Integer.Parse(Code)

            Case Else
                ' Types with no numeric code store -1, the same as the field's initial value.
                DelaisJours = -1
        End Select

        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(DALFactory.GetDAL(objSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        ' An Id of 0 means the delay is not yet stored, so it is inserted; otherwise the existing
        ' record is updated.
        If m_id = 0 Then
            iDelais.InsertDelais(Me)
        Else
            iDelais.UpdateDelais(Me)
        End If
    End Sub

    ''' <summary>
    ''' Each helper returns an empty string when its rule holds, and only non-blank messages are
    ''' recorded. Several messages can build up in one pass, in the order code, active, inactive,
    ''' semi-active.
    ''' </summary>
    Protected Overrides Sub Validate()
        MyBase.Validate()

        Dim resultMessage As String = ValidateCode()
        If resultMessage.Trim.Length > 0 Then
            AjouterErreurValidation(resultMessage)
        End If
        resultMessage = ValidateActif()
        If resultMessage.Trim.Length > 0 Then
            AjouterErreurValidation(resultMessage)
        End If
        resultMessage = ValidateInactif()
        If resultMessage.Trim.Length > 0 Then
            AjouterErreurValidation(resultMessage)
        End If
        resultMessage = ValidateSemiActif()
        If resultMessage.Trim.Length > 0 Then
            AjouterErreurValidation(resultMessage)
        End If
    End Sub

    ''' <summary>
    ''' Only numeric types are checked. The whole code is parsed as a Decimal so long codes
    ''' do not overflow. The limits keep the day count within 99999999: 273972 ×
    ''' 365 = 99999780 and 3333333 × 30 = 99999990. A code IsNumeric accepts but the parse
    ''' rejects, such as "1.5", lands in the Catch and is reported as non-numeric.
    ''' </summary>
    Function ValidateCode() As String
        If TypeDelais = DelaisType.ANNEES OrElse TypeDelais = DelaisType.JOURS OrElse TypeDelais = DelaisType.MOIS Then
            Try
                ' A code such as "abc" fails here before parsing. Codes are not checked at all for
                ' the non-numeric types.
                If Not IsNumeric(Code) Then
                    Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeInvalideNumerique")
                End If
                Dim valeur As Decimal = Decimal.Parse(Code, System.Globalization.NumberStyles.Integer)
                ' NumberStyles.Integer accepts a leading sign, so "-3" parses and is rejected here
                ' rather than in the Catch.
                If valeur < 0 Then
                    Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeInvalideNumerique")
                End If
                ' Each type has its own ceiling: a year code of 273973 fails, while 273972 passes.
                If valeur > 273972 And TypeDelais = DelaisType.ANNEES Then
                    Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeNumeriqueMaxAnnee")
                End If
                If valeur > 3333333 And TypeDelais = DelaisType.MOIS Then
                    Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeNumeriqueMaxMois")
                End If
                If valeur > 99999999 And TypeDelais = DelaisType.JOURS Then
                    Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeNumeriqueMaxJour")
                End If
            Catch ex As Exception
                Return My.Resources.DelaisConservation.ResourceManager.GetString("CodeInvalideNumerique")
            End Try
        End If
        Return ""
    End Function

    Function ValidateActif() As String
        ' Active is allowed only with VERIFICATION, VIGUEUR, MISEAJOUR, JOURS, MOIS or ANNEES;
        ' when the flag is unset, the check passes.
        If IsActif Then
            If TypeDelais = DelaisType.VERIFICATION OrElse TypeDelais = DelaisType.VIGUEUR OrElse TypeDelais = DelaisType.MISEAJOUR OrElse TypeDelais = DelaisType.JOURS OrElse TypeDelais = DelaisType.MOIS OrElse TypeDelais = DelaisType.ANNEES Then
                Return ""
            Else
                Return My.Resources.DelaisConservation.ResourceManager.GetString("ActifInvalide")
            End If
        Else
            Return ""
        End If
    End Function

    Function ValidateSemiActif() As String
        ' Semi-active accepts exactly the same six types as the active rule.
        If IsSemiActif Then
            If TypeDelais = DelaisType.VERIFICATION OrElse TypeDelais = DelaisType.VIGUEUR OrElse TypeDelais = DelaisType.MISEAJOUR OrElse TypeDelais = DelaisType.JOURS OrElse TypeDelais = DelaisType.MOIS OrElse TypeDelais = DelaisType.ANNEES Then
                Return ""
            Else
                Return My.Resources.DelaisConservation.ResourceManager.GetString("SemiactifInvalide")
            End If
        Else
            Return ""
        End If
    End Function

    Function ValidateInactif() As String
        ' Inactive accepts only CONSERVATION, DESTRUCTION, ECHANTILLONNAGE or TRI. Among the ten
        ' types Descripteur handles, these are exactly the ones the active rule rejects, so an
        ' entry flagged both active and inactive always yields a message.
        If IsInactif Then
            If TypeDelais = DelaisType.CONSERVATION OrElse TypeDelais = DelaisType.DESTRUCTION OrElse TypeDelais = DelaisType.ECHANTILLONNAGE OrElse TypeDelais = DelaisType.TRI Then
                Return ""
            Else
                Return My.Resources.DelaisConservation.ResourceManager.GetString("InactifInvalide")
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The instance holds no resources of its own; disposing only tells the garbage collector to
    ''' skip finalization for it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
