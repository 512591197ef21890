' Holds a link between two objects, identified by IdObjet1 and IdObjet2, with a reference type, a
' rank, a diary-inclusion flag and display data such as title, path, icon and tooltip. Each
' instance and shared method gets an IObjetRefDAL from DALFactory for the caller's DALSession and
' forwards the work to it. The session is never opened or disposed here, so its lifetime stays
' with the caller. Constructors set the tooltip, class code and navigation URL to empty strings
' and diary inclusion to True. All other fields keep their type defaults until assigned.
Imports System
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Public Class ObjetRef
  Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
  Implements IDisposable

#Region " Constructeur "

  ''' <summary>
  ''' Parameterless form for callers that fill properties afterwards; string fields other than
  ''' tooltip, class code and URL stay Nothing until set.
  ''' </summary>
  Public Sub New()
    _InfosTooltip = String.Empty
    _CodeClass = String.Empty
    _NavigateURL = String.Empty
    _IsIncludeInDiary = True

  End Sub
  ''' <summary>
  ''' Links the two objects with TypeRef and Rank left at 0.
  ''' </summary>
  Public Sub New(ByVal idObjet1 As Long, ByVal idObjet2 As Long)
    _InfosTooltip = String.Empty
    _CodeClass = String.Empty
    _NavigateURL = String.Empty
    _IsIncludeInDiary = True
    _IdObjet1 = idObjet1
    _IdObjet2 = idObjet2

  End Sub
  Public Sub New(ByVal idObjet1 As Long, ByVal idObjet2 As Long, ByVal typeRef As Integer)
    _InfosTooltip = String.Empty
    _CodeClass = String.Empty
    _NavigateURL = String.Empty
    _IsIncludeInDiary = True
    _IdObjet1 = idObjet1
    _IdObjet2 = idObjet2
    _TypeRef = typeRef

  End Sub

  ''' <summary>
  ''' _IsIncludeInDiary is first set to True like in the other constructors and then replaced by the
  ''' isIncludeInDiary argument, so the argument decides the final value.
  ''' </summary>
  Public Sub New(ByVal idObjet1 As Long, ByVal idObjet2 As Long, ByVal typeRef As Integer, ByVal isIncludeInDiary As Boolean, ByVal rank As Integer)
    _InfosTooltip = String.Empty
    _CodeClass = String.Empty
    _NavigateURL = String.Empty
    _IsIncludeInDiary = True
    _IdObjet1 = idObjet1
    _IdObjet2 = idObjet2
    _TypeRef = typeRef
    _IsIncludeInDiary = isIncludeInDiary
    _Rank = rank

  End Sub

#End Region

#Region " Variables "

  ''' <summary>
  ''' The two ends of the link; Delete, DeleteBiDirection and IsTaskObjectReference read them from
  ''' these fields.
  ''' </summary>
  Private _IdObjet1 As Long
  Private _IdObjet2 As Long
  Private _TypeRef As Integer
  ''' <summary>
  ''' No constructor sets this field or the ones below it up to _PathText, nor
  ''' _IdUniteAdministrative or _IsPrincipalRef; they stay at 0, Nothing or False unless assigned
  ''' through their properties.
  ''' </summary>
  Private _IdObjetRef As Long
  Private _ObjetType As Integer
  Private _NoIcone As String
  Private _Titre As String
  Private _Description As String
  Private _Path As String
  Private _PathText As String
  Private _InfosTooltip As String
  Private _IdUniteAdministrative As Long
  Private _CodeClass As String
  Private _NavigateURL As String
  Private _IsPrincipalRef As Boolean
  ''' <summary>
  ''' True in every constructor; only the five-argument constructor or the setter can make it False.
  ''' </summary>
  Private _IsIncludeInDiary As Boolean
  Private _Rank As Integer

#End Region

#Region " Proprietés "

  Public Property IdObjet1() As Long
    Get
      Return _IdObjet1
    End Get
    Set(ByVal value As Long)
      _IdObjet1 = value
    End Set
  End Property
  Public Property IdObjet2() As Long
    Get
      Return _IdObjet2
    End Get
    Set(ByVal value As Long)
      _IdObjet2 = value
    End Set
  End Property


  Public Property TypeRef() As Integer
    Get
      Return _TypeRef
    End Get
    Set(ByVal value As Integer)
      _TypeRef = value
    End Set
  End Property

  Public Property IdObjetRef() As Long
    Get
      Return _IdObjetRef
    End Get
    Set(ByVal Value As Long)
      _IdObjetRef = Value
    End Set
  End Property

  Public Property ObjetType() As Integer
    Get
      Return _ObjetType
    End Get
    Set(ByVal Value As Integer)
      _ObjetType = Value
    End Set
  End Property

  Public Property NoIcone() As String
    Get
      Return _NoIcone
    End Get
    Set(ByVal Value As String)
      _NoIcone = Value
    End Set
  End Property


  Public Property Titre() As String
    Get
      Return _Titre
    End Get
    Set(ByVal Value As String)
      _Titre = Value
    End Set
  End Property

  Public Property Description() As String
    Get
      Return _Description
    End Get
    Set(ByVal Value As String)
      _Description = Value
    End Set
  End Property

  Public Property Path() As String
    Get
      Return _Path
    End Get
    Set(ByVal Value As String)
      _Path = Value
    End Set
  End Property

  Public Property PathText() As String
    Get
      Return _PathText
    End Get
    Set(ByVal Value As String)
      _PathText = Value
    End Set
  End Property

  Public Property InfosTooltip() As String
    Get
      Return _InfosTooltip
    End Get
    Set(ByVal value As String)
      _InfosTooltip = value
    End Set
  End Property

  Public Property IdUniteAdministrative() As Long
    Get
      Return _IdUniteAdministrative
    End Get
    Set(ByVal value As Long)
      _IdUniteAdministrative = value
    End Set
  End Property

  Public Property CodeClass() As String
    Get
      Return _CodeClass
    End Get
    Set(ByVal Value As String)
      _CodeClass = Value
    End Set
  End Property

  Public Property NavigateURL() As String
    Get
      Return _NavigateURL
    End Get
    Set(ByVal Value As String)
      _NavigateURL = Value
    End Set
  End Property

  Public Property IsPrincipalRef() As Boolean
    Get
      Return _IsPrincipalRef
    End Get
    Set(ByVal Value As Boolean)
      _IsPrincipalRef = Value
    End Set
  End Property

  Public Property IsIncludeInDiary() As Boolean
    Get
      Return _IsIncludeInDiary
    End Get
    Set(ByVal Value As Boolean)
      _IsIncludeInDiary = Value
    End Set
  End Property

  Public Property Rank() As Integer
    Get
      Return _Rank
    End Get
    Set(ByVal Value As Integer)
      _Rank = Value
    End Set
  End Property

#End Region

#Region " Méthodes "

  ''' <summary>
  ''' Passes only IdObjet1 to the one-argument DeleteObjetRef, unlike DeleteBiDirection, which
  ''' passes both ends; which rows match is decided by the DAL.
  ''' </summary>
  Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

    Dim objDAL As IObjetRefDAL = CType(DALFactory.GetDAL(objSession, "ObjetRef"), IObjetRefDAL)
    objDAL.DeleteObjetRef(_IDObjet1)

  End Sub

  ''' <summary>
  ''' Passes both identifiers to the two-argument DeleteObjetRef overload, so the deletion is tied
  ''' to this exact pair.
  ''' </summary>
  Public Sub DeleteBiDirection(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

    Dim objDAL As IObjetRefDAL = CType(DALFactory.GetDAL(objSession, "ObjetRef"), IObjetRefDAL)
    objDAL.DeleteObjetRef(_IDObjet1, _IDObjet2)

  End Sub

  Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

    Throw (New System.NotImplementedException())

  End Sub

#End Region

#Region " Shared "

  ''' <summary>
  ''' Looks up the link for the exact pair (IDObjet1, IDObjet2); what comes back when no link exists
  ''' is up to FetchObjetRef.
  ''' </summary>
  Public Shared Function GetObjetRefObjet(ByVal ObjSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal IDObjet1 As Long, ByVal IDObjet2 As Long) As ObjetRef

    Dim ObjetRefDAL As IObjetRefDAL = CType(DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.FetchObjetRef(IDObjet1, IDObjet2)

  End Function

  ''' <summary>
  ''' Same query as the three-argument overload below, but forwards -1 as the type argument where
  ''' that overload forwards the caller's typeRef.
  ''' </summary>
  Public Shared Function GetObjetRefBiDirection(ByVal ObjSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal IDObjet As Long) As ObjetRefList

    Dim ObjetRefDAL As IObjetRefDAL = CType(DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.FetchObjetRefBiDirection(IDObjet, -1)

  End Function

  ''' <summary>
  ''' Delegates the existence test for IDObjet to the DAL and returns its Boolean unchanged.
  ''' </summary>
  Public Shared Function HasReferences(ByVal ObjSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal IDObjet As Long) As Boolean

    Dim ObjetRefDAL As IObjetRefDAL = CType(DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.HasReferences(IDObjet)

  End Function

  Public Shared Function GetObjetRefBiDirection(ByVal ObjSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal IDObjet As Long, ByVal typeRef As Integer) As ObjetRefList

    Dim ObjetRefDAL As IObjetRefDAL = CType(DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.FetchObjetRefBiDirection(IDObjet, typeRef)

  End Function

  ''' <summary>
  ''' True when either end of objRef has type GEDObjetTypes.Task. IdObjet1 is checked first, and
  ''' IdObjet2 is loaded only when the first object is not a task. For example, a link whose first
  ''' object is a task costs one GetObjetSimple call instead of two.
  ''' </summary>
  Public Shared Function IsTaskObjectReference(ByVal objSession As DALSession, ByVal objRef As ObjetRef) As Boolean

    Dim isTaskObj As Boolean = False
    If ObjetSysteme.GetObjetSimple(objRef.IdObjet1, objSession).Type = GEDObjetTypes.Task Then
      isTaskObj = True
    End If

    If Not isTaskObj Then
      If ObjetSysteme.GetObjetSimple(objRef.IdObjet2, objSession).Type = GEDObjetTypes.Task Then
        isTaskObj = True
      End If
    End If

    Return isTaskObj

  End Function

  ''' <summary>
  ''' Hands the whole ObjetRef to IObjetRefDAL.InsertObjetRef on the caller's session.
  ''' </summary>
  Public Shared Sub InsertObjetRef(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal newObjetRef As ObjetRef)
    Dim objDAL As IObjetRefDAL = CType(DALFactory.GetDAL(objSession, "ObjetRef"), IObjetRefDAL)
    objDAL.InsertObjetRef(newObjetRef)
  End Sub

  ''' <summary>
  ''' Sends only diary inclusion and rank for the pair named by idObjet1 and idObjet2; TypeRef and
  ''' the display fields are not passed.
  ''' </summary>
  Public Shared Sub UpdateObjetRef(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idObjet1 As Long, ByVal idObjet2 As Long, ByVal isIncludeInDiary As Boolean, ByVal rank As Integer)
    Dim objDAL As IObjetRefDAL = CType(DALFactory.GetDAL(objSession, "ObjetRef"), IObjetRefDAL)
    objDAL.UpdateObjetRef(idObjet1, idObjet2, isIncludeInDiary, rank)
  End Sub

#End Region

#Region " Implements IDisposable "

  ''' <summary>
  ''' Only suppresses finalization; no field is released or reset.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
