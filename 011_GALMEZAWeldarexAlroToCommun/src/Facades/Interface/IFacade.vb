' Generic facade contract over one entity type: load, list, save and delete, with every member
' taking the DALSession it runs in from the caller.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Facades.Interface
    ''' <summary>
    ''' Interface de facade
    ''' </summary>
    ''' <typeparam name="TIdentifierType"></typeparam>
    ''' <remarks></remarks>
    Public Interface IFacade(Of TIdentifierType)
        ''' <summary>
        ''' An entity can be deleted either as an object or by its Long id.
        ''' </summary>
        Sub Delete(ByVal entity As TIdentifierType, ByVal session As DALSession)
        Sub Delete(ByVal id As Long, ByVal session As DALSession)
        Function [Get](ByVal id As Long, ByVal session As DALSession) As TIdentifierType
        Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean, ByVal session As DALSession) As TIdentifierType
        ''' <summary>
        ''' All GetAll overloads need idConvention; others add optional search type, search text and
        ''' the loadAllChild flag.
        ''' </summary>
        Function GetAll(ByVal idConvention As Long, ByVal session As DALSession) As SortableBindingList(Of TIdentifierType)
        Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean, ByVal session As DALSession) As SortableBindingList(Of TIdentifierType)
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal session As DALSession) As SortableBindingList(Of TIdentifierType)
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long, ByVal session As DALSession) As SortableBindingList(Of TIdentifierType)
        ''' <summary>
        ''' Save is a Sub, unlike IBaseDal.Save, so no entity comes back to the caller.
        ''' </summary>
        Sub Save(ByVal entity As TIdentifierType, ByVal session As DALSession)
    End Interface
End Namespace
