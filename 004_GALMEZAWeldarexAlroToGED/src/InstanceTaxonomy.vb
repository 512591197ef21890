' Represents a taxonomy instance tied to an owner and a model, and records which kinds of object
' it applies to as a text list of TypeObjetApplique names. Instances are read by owner id and are
' saved or deleted through the DAL registered as TaxonomyInstance. Save inserts when ID is 0 and
' updates otherwise.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Public Class InstanceTaxonomy
   Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite : Implements IDisposable

   Private m_id As Long
   Private m_idProprietaire As Long
   Private m_idModele As Long
   ''' <summary>
   ''' Empty by default, so a new instance applies to no object type.
   ''' </summary>
   Private m_lstTypeObjets As String = String.Empty

   Public Enum TypeObjetApplique
      Fichier
      DosClassement
      DosGid
      Url
      DosPhysique
      Courriel
   End Enum

#Region "Propriétés"
   Public Property ID As Long
      Get
         Return m_id
      End Get
      Set(value As Long)
         m_id = value
      End Set
   End Property

   Public Property IdProprietaire As Long
      Get
         Return m_idProprietaire
      End Get
      Set(value As Long)
         m_idProprietaire = value
      End Set
   End Property

   Public Property IdModele As Long
      Get
         Return m_idModele
      End Get
      Set(value As Long)
         m_idModele = value
      End Set
   End Property

   Public Property LstTypeObjets As String
      Get
         Return m_lstTypeObjets
      End Get
      Set(value As String)
         m_lstTypeObjets = value
      End Set
   End Property
#End Region

   Private Shared Function GetInstanceDAL(session As DALSession) As ITaxonomyInstanceDAL
      Return DirectCast(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "TaxonomyInstance"), ITaxonomyInstanceDAL)
   End Function

   Public Shared Function GetTaxonomyInstance(ownerId As Long, session As DALSession) As InstanceTaxonomy
      Return GetInstanceDAL(session).FetchInstanceTaxonomy(ownerId)
   End Function

   Public Function IsUsingTypeObjet(type As TypeObjetApplique) As Boolean
      ' Matches the member name as a substring, so the separator in the list does not matter. With
      ' "Fichier;Url", Url and Fichier return True and Courriel returns False. If the list is set
      ' to Nothing, this call throws.
      Return m_lstTypeObjets.Contains(type.ToString())
   End Function

   Public Overrides Sub Save(objSession As DALSession)
      Dim instanceDAL = GetInstanceDAL(objSession)
      If ID = 0 Then
         instanceDAL.SaveInstanceTaxonomy(Me)
      Else
         instanceDAL.UpdatInstanceTaxonomy(Me)
      End If
   End Sub

   Public Overrides Sub Delete(objSession As DALSession)
      GetInstanceDAL(objSession).DeleteInstanceTaxonomy(ID)
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      GC.SuppressFinalize(Me)
   End Sub
End Class
