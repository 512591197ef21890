' Declares fetch by id or by code, insert, update and delete of DelaisConservation entries. It
' also declares lists scoped by convention, including variants named Actif, Inactif and SemiActif,
' and raw IDataReader access.
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Interface IDelaisConservationDAL

    Function FetchDelais(ByVal IdDelaisConservaiton As Long) As DelaisConservation
    Function FetchDelaisByCode(ByVal codeDelais As String, ByVal idConvention As Long) As DelaisConservation
    Sub DeleteDelais(ByVal IdDelaisConservation As Long)
    Function InsertDelais(ByVal NewDelaisConservation As DelaisConservation) As DelaisConservation
    Sub UpdateDelais(ByVal ObjDelaisConservation As DelaisConservation)
    Function FetchDelaisList(ByVal IdConvention As Long) As DelaisConservationList
    Function FetchDelaisActifList(ByVal IdConvention As Long) As DelaisConservationList
    Function FetchDelaisInactifList(ByVal IdConvention As Long) As DelaisConservationList
    Function FetchDelaisSemiActifList(ByVal IdConvention As Long) As DelaisConservationList
    ''' <summary>
    ''' IDataReader is IDisposable and arrives open, so the caller should dispose it to release its
    ''' resources. The overload on the next line takes no convention id.
    ''' </summary>
    Function FetchDelaisConservationReader(ByVal idConvention As Long) As IDataReader

    Function FetchDelaisConservationReader() As IDataReader
End Interface
End Namespace
