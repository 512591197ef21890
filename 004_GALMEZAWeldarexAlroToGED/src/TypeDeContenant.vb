Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' L'usage clu le type de contenant.
''' </summary>
''' <remarks></remarks>
''' <history>
''' 	11/02/2006	Created
''' 	11/02/2006	Modified
''' </history>
''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees>    
Public Class TypeDeContenant
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " DECLARATION DES VARIABLES LOCALES "

    ''' <summary>
    ''' Only Save and Delete reach the store, through ITypeDeContenantDAL. Neither constructor
    ''' sets IdConvention, so it stays 0 unless assigned.
    ''' </summary>
    Private m_id As Long
    Private m_description As String
    Private m_code As String
    Private m_idconvention As Long

#End Region


#Region " PROPRIETES "

    ''' <summary>
    ''' Obtient ou dfini L'ID du type de contenant.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou dfini la description.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou dfini le code de type de contenant.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Property Code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            m_code = Value
        End Set
    End Property

    Public Property IdConvention() As Long
        Get
            Return m_idconvention
        End Get
        Set(ByVal Value As Long)
            m_idconvention = Value
        End Set

    End Property

#End Region

#Region " NEW, LOAD ET SAVE "

    ''' <summary>
    ''' Leaves Id at 0, so Save on a fresh instance creates a row.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Instancie un nouveau TypeDeContenant.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Sub New(ByVal id As Long, ByVal code As String, ByVal description As String)
        ' IdConvention is not set here and stays 0.
        Me.m_id = id
        Me.m_code = code
        Me.m_description = description
    End Sub

    ''' <summary>
    ''' Supprimer le type de contenant.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        ' Deletes by Id only; the other fields are not read.
        GetIDAL(objSession).SupprimerUnTypeDeContenant(Me.Id)
    End Sub

    ''' <summary>
    ''' Sauvegarder un nouveau type de contenant ou modifie un type de contenant existant.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">20/03/2006</metadonnee></metadonnees> 
    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        ' Id is converted to Boolean: 0 creates a new row, and any other value, negative
        ' included, updates the existing one.
        If Me.Id Then
            GetIDAL(objSession).MettreAJourUnTypeDeContenant(Me)
        Else
            GetIDAL(objSession).CreerUnTypeDeContenant(Me)
        End If
    End Sub

#End Region


#Region " FONCTIONS DIVERSES "

    ''' <summary>
    ''' Retourne un DAL "TypeDeContenant".
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	11/02/2006	Created
    ''' 	11/02/2006	Modified
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">11/02/2006</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">11/02/2006</metadonnee></metadonnees> 
    Public Overloads Shared Function GetIDAL(ByVal objSession As Commun.DAL.DALSession) As ITypeDeContenantDAL
        ' The DAL is looked up by name on the session passed in, at each call, so the work
        ' runs on the caller's session.
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "TypeDeContenant"), ITypeDeContenantDAL)
    End Function

#End Region

#Region " IMPLEMENTATION IDisposable "

    Public Sub Dispose() Implements IDisposable.Dispose
        ' No resources are released here; this only stops finalization.
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
