' Sortable, bindable list of ObjetRef values with two shared lookups that fetch the references of
' an object by the side it sits on. GetObjetRefObjet1 queries the object as first end and
' GetObjetRefObjet2 as second end, each through IObjetRefDAL on the caller's session.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class ObjetRefList
  Inherits SortableBindingList(Of ObjetRef)

#Region " Constructors "

    Public Sub New()

    End Sub
#End Region

#Region " Methods "

  Public Shared Function GetObjetRefObjet1(ByVal ObjSession As DALSession, ByVal IdObjet As Long) As ObjetRefList

    Dim ObjetRefDAL As IObjetRefDAL = CType(GEDEntite.DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.FetchObjetRefObjet1List(IdObjet)

  End Function

  Public Shared Function GetObjetRefObjet2(ByVal ObjSession As DALSession, ByVal IdObjet As Long) As ObjetRefList

    Dim ObjetRefDAL As IObjetRefDAL = CType(GEDEntite.DALFactory.GetDAL(ObjSession, "ObjetRef"), IObjetRefDAL)

    Return ObjetRefDAL.FetchObjetRefObjet2List(IdObjet)
  End Function

#End Region

End Class
