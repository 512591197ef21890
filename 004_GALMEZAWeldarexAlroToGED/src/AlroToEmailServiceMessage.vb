''' <summary>
''' Holds one received message as a plain data object: two numeric identifiers, a reception time,
''' personal and contact fields (sex, first name, name, email, organisation, city, postal code,
''' residence, telephone, address), plus language, subject, body, public info, form text and a
''' message kind. Every property reads and writes its own backing field with no validation or
''' conversion, so a caller gets back exactly what was stored.
''' </summary>
Public Class AlroToEmailServiceMessage
  ''' <summary>
  ''' Commentaire has value 0, so a new instance reports TypeMesssage as Commentaire until a caller
  ''' sets it. Outside code refers to it as AlroToEmailServiceMessage.MessageType.
  ''' </summary>
  Public Enum MessageType
    Commentaire
    Question
  End Enum

  ''' <summary>
  ''' The two Int64 fields start at 0 and mDateReception starts at DateTime.MinValue until set.
  ''' </summary>
  Private mID As Int64
  Private mObjectID As Int64
  Private mDateReception As DateTime
  ''' <summary>
  ''' The string fields have no initializer, so an unset field reads as Nothing, not String.Empty.
  ''' </summary>
  Private mSexe As String
  Private mPrenom As String
  Private mNom As String
  Private mCourriel As String
  Private mOrganisme As String
  Private mVille As String
  Private mCodePostal As String
  Private mLieuResidence As String
  Private mTypeMessage As MessageType
  Private mLangue As String
  Private mSujet As String
  Private mMessage As String
  Private mPublicInfo As String
  Private mFormText As String
  Private mTelephone As String
  Private mAdresse As String

  Public Property ID() As Int64
    Get
      Return mID
    End Get
    Set(ByVal value As Int64)
      mID = value
    End Set
  End Property

  Public Property ObjectID() As Int64
    Get
      Return mObjectID
    End Get
    Set(ByVal value As Int64)
      mObjectID = value
    End Set
  End Property

  Public Property DateReception() As DateTime
    Get
      Return mDateReception
    End Get
    Set(ByVal value As DateTime)
      mDateReception = value
    End Set
  End Property

  Public Property Sexe() As String
    Get
      Return mSexe
    End Get
    Set(ByVal value As String)
      mSexe = value
    End Set
  End Property

  Public Property Prenom() As String
    Get
      Return mPrenom
    End Get
    Set(ByVal value As String)
      mPrenom = value
    End Set
  End Property

  Public Property Nom() As String
    Get
      Return mNom
    End Get
    Set(ByVal value As String)
      mNom = value
    End Set
  End Property

  Public Property Courriel() As String
    Get
      Return mCourriel
    End Get
    Set(ByVal value As String)
      mCourriel = value
    End Set
  End Property

  Public Property Organisme() As String
    Get
      Return mOrganisme
    End Get
    Set(ByVal value As String)
      mOrganisme = value
    End Set
  End Property

  Public Property Ville() As String
    Get
      Return mVille
    End Get
    Set(ByVal value As String)
      mVille = value
    End Set
  End Property

  Public Property CodePostal() As String
    Get
      Return mCodePostal
    End Get
    Set(ByVal value As String)
      mCodePostal = value
    End Set
  End Property

  Public Property LieuResidence() As String
    Get
      Return mLieuResidence
    End Get
    Set(ByVal value As String)
      mLieuResidence = value
    End Set
  End Property

  Public Property TypeMesssage() As MessageType
    Get
      Return mTypeMessage
    End Get
    Set(ByVal value As MessageType)
      mTypeMessage = value
    End Set
  End Property

  Public Property Langue() As String
    Get
      Return mLangue
    End Get
    Set(ByVal value As String)
      mLangue = value
    End Set
  End Property

  Public Property Sujet() As String
    Get
      Return mSujet
    End Get
    Set(ByVal value As String)
      mSujet = value
    End Set
  End Property

  Public Property Message() As String
    Get
      Return mMessage
    End Get
    Set(ByVal value As String)
      mMessage = value
    End Set
  End Property

  Public Property PublicInfo() As String
    Get
      Return mPublicInfo
    End Get
    Set(ByVal value As String)
      mPublicInfo = value
    End Set
  End Property

  Public Property FormText() As String
    Get
      Return mFormText
    End Get
    Set(ByVal value As String)
      mFormText = value
    End Set
  End Property

  Public Property Telephone() As String
    Get
      Return mTelephone
    End Get
    Set(ByVal value As String)
      mTelephone = value
    End Set
  End Property

  Public Property Adresse() As String
    Get
      Return mAdresse
    End Get
    Set(ByVal value As String)
      mAdresse = value
    End Set
  End Property
End Class
