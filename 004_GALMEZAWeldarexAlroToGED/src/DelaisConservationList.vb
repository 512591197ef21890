' Sortable list of retention delays for one convention, built through shared factory methods. Each
' method resolves the DAL registered under "DelaisConservation" for the given session and returns
' the list its fetch produces. That list holds either all delays or only those for the active,
' inactive or semi-active phase.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class DelaisConservationList
    Inherits SortableBindingList(Of DelaisConservation)

    ''' <summary>
    ''' The DAL is resolved again on every call; DirectCast throws InvalidCastException if the
    ''' resolved object does not implement IDelaisConservationDAL.
    ''' </summary>
    Public Shared Function GetDelaisConservationList(ByVal ObjSession As DALSession, ByVal idConvention As Long) As DelaisConservationList
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(GEDEntite.DALFactory.GetDAL(ObjSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisList(idConvention)
    End Function

    Public Shared Function GetDelaisConservationActifList(ByVal ObjSession As DALSession, ByVal idConvention As Long) As DelaisConservationList
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(GEDEntite.DALFactory.GetDAL(ObjSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisActifList(idConvention)
    End Function

    Public Shared Function GetDelaisConservationInactifList(ByVal ObjSession As DALSession, ByVal idConvention As Long) As DelaisConservationList
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(GEDEntite.DALFactory.GetDAL(ObjSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisInactifList(idConvention)
    End Function

    Public Shared Function GetDelaisConservationSemiActifList(ByVal ObjSession As DALSession, ByVal idConvention As Long) As DelaisConservationList
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(GEDEntite.DALFactory.GetDAL(ObjSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisSemiActifList(idConvention)
    End Function


    ''' <summary>
    ''' Runs the same FetchDelaisList as GetDelaisConservationList but returns the result typed as
    ''' the base SortableBindingList.
    ''' </summary>
    Public Shared Function ObtenirDelaisConservationList(ByVal objSession As DALSession, ByVal idConvention As Long) As SortableBindingList(Of DelaisConservation)
        Dim iDelais As DAL.IDelaisConservationDAL = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "DelaisConservation"), DAL.IDelaisConservationDAL)
        Return iDelais.FetchDelaisList(idConvention)
    End Function

End Class
