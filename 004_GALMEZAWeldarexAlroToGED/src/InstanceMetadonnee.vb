' Holds one metadata value attached to an owner object, together with the model it was created
' from and its display and validation settings. The two lists behind ValeurList and ModelMetadata
' are loaded on first read, each through its own short-lived DAL session, and stay cached on the
' instance until Dispose releases them. Save inserts the row when ID is 0 and updates it
' otherwise. It then reloads the owner object, optionally rewrites that object's properties, and
' always sends an indexing request for it. The private GetInstanceDAL helper gives every database
' call here the same "metadataInstance" DAL.
Imports system.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command

''' <summary>
''' Instances are usually saved in bulk by InstanceMetadonneeList, which resets ID to 0 first so
''' that Save takes the insert path.
''' </summary>
Public Class InstanceMetadonnee
    Inherits Commun.GEDEntite
    Implements IDisposable

#Region "Members"

    Private m_id As Long
    Private m_idObjetPropriétaire As Long
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so an instance that was never given a value
    ''' still holds a string.
    ''' </summary>
    Private m_valeur As String = String.Empty
    Private m_valeurOriginale As String
    Private m_titre As String
    Private m_taille As Integer
    Private m_obligatoire As Boolean
    Private m_type As MetadataTypes
    ''' <summary>
    ''' The default PropagationInterdite makes visibityPropagation return False until another mode
    ''' is set.
    ''' </summary>
    Private mPropagation As TypesPropagation = TypesPropagation.PropagationInterdite
    ''' <summary>
    ''' Cache behind ValeurList: Nothing until the first read of a list-typed instance or an
    ''' explicit assignment, and released by Dispose.
    ''' </summary>
    Private m_valeurList As ModeleMetadonneeValeurList = Nothing
    Private m_EditMask As String = String.Empty
    Private m_idModeleMetadonnee As Long
    Private m_uppercase As Boolean
    Private m_idCreatedEvent As Long
    Private m_originalID As Long
    Private m_isNewInstance As Boolean = False
    Private m_instanceAddedByUser As Boolean = False
    ''' <summary>
    ''' Cache behind ModelMetadata, released by Dispose.
    ''' </summary>
    Private m_modelMetadata As ModeleMetadonnee = Nothing
    Private m_updateObjProperties As Boolean = False
    Private m_unique As Boolean
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, and InfosTooltip compares against that value to treat
    ''' the date as unset.
    ''' </summary>
    Private m_inactiveDate As Date = Nothing
    Private m_PropagationSupp As Boolean = False
    Private m_InstAlrotoPrincipal As AlrotoPrincipal
    Private m_multiline As Boolean
    Private m_valeurReelle As String
    Private m_typeReel As MetadataTypes

#End Region

#Region "Enums"
    ''' <summary>
    ''' visibityPropagation treats DossiersSeulement (2) and Tous (3) as visible, and
    ''' PropagationInterdite (0) and AucunePropagation (1) as not.
    ''' </summary>
    Public Enum TypesPropagation
        PropagationInterdite = 0
        AucunePropagation = 1
        DossiersSeulement = 2
        Tous = 3
    End Enum
#End Region

#Region "Accessors"

    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property IdObjetProprietaire() As Long
        Get
            Return m_idObjetPropriétaire
        End Get
        Set(ByVal Value As Long)
            m_idObjetPropriétaire = Value
        End Set
    End Property

    Public Property Valeur() As String
        Get
            Return m_valeur
        End Get
        Set(ByVal Value As String)
            m_valeur = Value
        End Set
    End Property

    Public Property ValeurOriginale() As String
        Get
            Return m_valeurOriginale
        End Get
        Set(ByVal Value As String)
            m_valeurOriginale = Value
        End Set
    End Property

    Public Property ValeurReelle() As String
        Get
            Return m_valeurReelle
        End Get
        Set(ByVal Value As String)
            m_valeurReelle = Value
        End Set
    End Property

    Public Property Nom() As String
        Get
            Return m_titre
        End Get
        Set(ByVal Value As String)
            m_titre = Value
        End Set
    End Property

    Public Property Taille() As Integer
        Get
            Return m_taille
        End Get
        Set(ByVal Value As Integer)
            m_taille = Value
        End Set
    End Property

    Public Property Type() As MetadataTypes
        Get
            Return m_type
        End Get
        Set(ByVal Value As MetadataTypes)
            m_type = Value
        End Set
    End Property

    Public Property TypeReel() As MetadataTypes
        Get
            Return Me.m_typeReel
        End Get
        Set(ByVal Value As MetadataTypes)
            Me.m_typeReel = Value
        End Set
    End Property

    Public Property Obligatoire() As Boolean
        Get
            Return m_obligatoire
        End Get
        Set(ByVal Value As Boolean)
            m_obligatoire = Value
        End Set
    End Property

    Public Property Propagation() As TypesPropagation
        Get
            Return mPropagation
        End Get
        Set(ByVal value As TypesPropagation)
            mPropagation = value
        End Set
    End Property

    ''' <summary>
    ''' Loads from the database only for the ListeValeurs and ListeUsagers types, and only while the
    ''' cache is empty. Because the result is then cached, isAddMode and insertBlankItem only affect
    ''' the first read, and later calls get the same list whatever arguments they pass. For any
    ''' other type the getter returns whatever was last assigned, which is Nothing by default.
    ''' </summary>
    Public Property ValeurList(Optional ByVal isAddMode As Boolean = False, Optional ByVal insertBlankItem As Boolean = False) As ModeleMetadonneeValeurList
        Get
            If Type = MetadataTypes.ListeValeurs OrElse Type = MetadataTypes.ListeUsagers Then
                If m_valeurList Is Nothing Then
                    Using session As DALSession = GEDEntite.DALFactory.OpenSession
                        m_valeurList = New ModeleMetadonneeValeurList()

                        If Type = MetadataTypes.ListeValeurs Then
                            ' A value list is fetched by IDModeleMetadonnee, so that ID must be
                            ' set before the first read.
                            m_valeurList = ModeleMetadonneeValeurList.GetModeleMetadonneeValeurList(session, IDModeleMetadonnee, insertBlankItem)
                        ElseIf Type = MetadataTypes.ListeUsagers Then
                            ' A user list does not depend on the model ID, only on the two flags.
                            m_valeurList = ModeleMetadonneeValeurList.GetModeleMetadonneeUsagerList(session, isAddMode, insertBlankItem)
                        End If
                    End Using
                End If
            End If
            Return m_valeurList
        End Get
        Set(ByVal Value As ModeleMetadonneeValeurList)
            m_valeurList = Value
        End Set
    End Property


    Public Property EditMask() As String
        Get
            Return m_EditMask
        End Get
        Set(ByVal Value As String)
            m_EditMask = Value
        End Set
    End Property

    Public Property IDModeleMetadonnee() As Long
        Get
            Return m_idModeleMetadonnee
        End Get
        Set(ByVal Value As Long)
            m_idModeleMetadonnee = Value
        End Set
    End Property

    Public Property UpperCase() As Boolean
        Get
            Return m_uppercase
        End Get
        Set(ByVal Value As Boolean)
            m_uppercase = Value
        End Set
    End Property

    Public Property IdCreatedEvent() As Long
        Get
            Return m_idCreatedEvent
        End Get
        Set(ByVal value As Long)
            m_idCreatedEvent = value
        End Set
    End Property

    Public Property OriginalID() As Long
        Get
            Return m_originalID
        End Get
        Set(ByVal value As Long)
            m_originalID = value
        End Set
    End Property

    Public Property IsNewInstance() As Boolean
        Get
            Return m_isNewInstance
        End Get
        Set(ByVal value As Boolean)
            m_isNewInstance = value
        End Set
    End Property

    Public Property InstanceAddedByUser() As Boolean
        Get
            Return m_instanceAddedByUser
        End Get
        Set(ByVal value As Boolean)
            m_instanceAddedByUser = value
        End Set
    End Property

    Public Property ModelMetadata() As ModeleMetadonnee
        Get
            ' The result is cached in both branches. An instance read while IDModeleMetadonnee is
            ' 0 keeps its blank ModeleMetadonnee even if a model ID is assigned later, unless
            ' ModelMetadata is set explicitly.
            If m_modelMetadata Is Nothing Then
                If IDModeleMetadonnee > 0 Then
                    Using session As DALSession = GEDEntite.DALFactory.OpenSession
                        m_modelMetadata = ModeleMetadonnee.GetModeleMetadonnee(session, IDModeleMetadonnee)
                    End Using
                Else
                    m_modelMetadata = New ModeleMetadonnee
                End If
            End If

            Return m_modelMetadata
        End Get
        Set(ByVal value As ModeleMetadonnee)
            m_modelMetadata = value
        End Set
    End Property

    Public Property UpdateObjProperties() As Boolean
        Get
            Return Me.m_updateObjProperties
        End Get
        Set(ByVal Value As Boolean)
            Me.m_updateObjProperties = Value
        End Set
    End Property

    Public Property Unique() As Boolean
        Get
            Return Me.m_unique
        End Get
        Set(ByVal value As Boolean)
            Me.m_unique = value
        End Set
    End Property

    Public Property InactiveDate() As Date
        Get
            Return Me.m_inactiveDate
        End Get
        Set(ByVal value As Date)
            Me.m_inactiveDate = value
        End Set
    End Property

    Public Property PropagationSupp() As Boolean
        Get
            Return Me.m_PropagationSupp
        End Get
        Set(ByVal value As Boolean)
            Me.m_PropagationSupp = value
        End Set
    End Property

     Public Property InstAlrotoPrincipal() As AlrotoPrincipal
        Get
            Return Me.m_InstAlrotoPrincipal
        End Get
        Set(ByVal value As AlrotoPrincipal)
            Me.m_InstAlrotoPrincipal = value
        End Set
    End Property

    Public ReadOnly Property InfosTooltip() As String
        Get
            Dim infos As New StringBuilder

            ' Produces the quoted name on the first line, then the creation label followed by
            ' CreerLe as a short date, for example "Client" and then the label and a date such as
            ' 03/02/2020 in the current culture.
            infos.Append("""" + Me.Nom + """" + vbCrLf)
            infos.Append(My.Resources.InstanceMetadonnee.ModelCreatedOn + " ")
            infos.Append(Me.CreerLe.ToString("d"))

            ' The inactive line is appended only when InactiveDate differs from Date.MinValue.
            If Me.InactiveDate <> Nothing Then
                infos.Append(vbCrLf + My.Resources.InstanceMetadonnee.ModelInactiveOn + " ")
                infos.Append(Me.InactiveDate.ToString("d"))
            End If

            Return infos.ToString
        End Get
    End Property

    Public ReadOnly Property visibityPropagation() As Boolean
        Get
            If Me.mPropagation = TypesPropagation.Tous OrElse
                Me.mPropagation = TypesPropagation.DossiersSeulement Then

                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property MultiLine() As Boolean
        Get
            Return Me.m_multiline
        End Get
        Set(value As Boolean)
            ' Unlike the other setters in this class, this one calls MarkDirty, and only when the
            ' value actually changes, so assigning the current value leaves the entity's state
            ' untouched.
            If value <> Me.m_multiline Then
                Me.m_multiline = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

#End Region

#Region "Methodes"

    ''' <summary>
    ''' Removes only this instance's row, by ID; an ID of 0 reaches the DAL unchanged.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        InstanceMetadonnee.GetInstanceDAL(objSession).DeleteInstanceMetadonnee(Me.ID)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Try
            ' ID 0 marks a row not yet stored.
            If Me.ID = 0 Then
                InstanceMetadonnee.GetInstanceDAL(objSession).SaveInstanceMetadonnee(Me)
            Else
                InstanceMetadonnee.GetInstanceDAL(objSession).UpdateInstanceMetadonnee(Me)
            End If
            ' The owner is loaded on every save, because the indexing request below needs its ID
            ' and IdConvention even when UpdateObjProperties is False.
            Dim objObj As GEDObjet = ObjetSysteme.GetObjet(Me.IdObjetProprietaire, objSession)
            If Me.UpdateObjProperties Then
                CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), IObjetDAL).UpdateObjet(objObj, True, False)
            End If
            ' One indexing request is sent per saved instance. A bulk save of N instances through
            ' InstanceMetadonneeList.SaveListAsMetadataSet therefore sends N requests for the same
            ' owner, all within that call's session.
            Dim cmdIndexingRequest = New SendIndexingRequestCommand(objObj.ID, objObj.IdConvention, objSession)
            cmdIndexingRequest.Executer()
        Catch exe As DALException
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Renames every stored instance carrying oldTitle in one DAL call, at the same time setting
    ''' its type and model ID to the new values.
    ''' </summary>
    Public Shared Sub UpdateTitreInstancesMetadonnee(ByVal oldTitle As String, ByVal newTitle As String, ByVal newType As Integer, ByVal newIdModel As Long, ByVal objSession As DALSession)
        InstanceMetadonnee.GetInstanceDAL(objSession).UpdateTitreInstancesMetadonnee(oldTitle, newTitle, newType, newIdModel)
    End Sub

    Public Shared Function GetIdObjLstWithTheTitle(ByVal objSession As DALSession, ByVal title As String) As List(Of Long)
           Return InstanceMetadonnee.GetInstanceDAL(objSession).GetIdObjLstWithTheTitle(title)
    End Function

    Public Shared Function GetIdInstanceLstByTitleAndConvention(ByVal objSession As DALSession, ByVal title As String, ByVal idConvention As Long, ByVal idObjetProp As Long) As InstanceMetadonneeList
        Return InstanceMetadonnee.GetInstanceDAL(objSession).GetIdInstanceLstByTitleAndConvention(title, idConvention, idObjetProp)
    End Function

    ''' <summary>
    ''' InstanceMetadonneeList resolves the same "metadataInstance" key directly for its own fetches
    ''' and bulk saves.
    ''' </summary>
    Private Shared Function GetInstanceDAL(ByVal session As DALSession) As IMetadataInstanceDAL
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL)
    End Function

    ''' <summary>
    ''' Disposes each cached list item and then the list itself, followed by the cached model.
    ''' Caches that were never loaded are skipped. Nothing else is released, so a later read of
    ''' ValeurList or ModelMetadata sees the disposed objects still cached.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Me.m_valeurList IsNot Nothing Then
            For Each item As ModeleMetadonneeValeur In m_valeurList
                item.Dispose()
            Next
            Me.m_valeurList.Dispose()
        End If

        If Not Me.m_modelMetadata Is Nothing Then
            Me.m_modelMetadata.Dispose()
        End If

        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
