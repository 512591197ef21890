Imports GALMEZA.Weldarex.AlroTo.Commun.NewInterface
Imports System.ComponentModel

Namespace Facades
    ''' <summary>
    ''' Acts as a base class for derived facade classes.
    ''' Acts as an adapter layer between the business layer and the data access layer.
    ''' </summary>
    ''' <typeparam name="TIdentifierDalType">The actual DAL type sent between the business tier and the server tier.</typeparam>
    ''' <typeparam name="TIdentifierType">The interface type used in the application.</typeparam>
    Public MustInherit Class Facades(Of TIdentifierDalType, TIdentifierType)
        Implements [Interface].IFacade(Of TIdentifierType)

        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        ''' <summary>
        ''' The concrete dal.
        ''' </summary>
        Private m_dalFactory As DAL.DALFactory = Nothing
        ''' <summary>
        ''' The logger
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' The DAL Factory
        ''' </summary>
        Public Property DALFactory() As DAL.DALFactory
            Get
                ' Obtained from DALFactory.GetInstance on first read unless one was assigned.
                ' Assigning Nothing makes the next read fetch it again.
                If m_dalFactory Is Nothing Then
                    m_dalFactory = DAL.DALFactory.GetInstance()
                End If
                Return m_dalFactory
            End Get
            Set(ByVal Value As DAL.DALFactory)
                m_dalFactory = Value
            End Set
        End Property

        ''' <summary>
        ''' Create a new DAL
        ''' </summary>
        ''' <param name="session">The DALSession in which the Creation is done.</param>
        Protected Function CreateDal(ByVal session As DAL.DALSession) As DAL.IBaseDal(Of TIdentifierType)
            Dim internalSession As DAL.DALSession

            internalSession = session
            ' A caller-supplied session is owned by the caller and never disposed here. When none
            ' is given, one is opened and owned by this call.
            If internalSession Is Nothing Then
                internalSession = DALFactory.OpenSession
            End If
            Try
                Return Me.OnGetDal(internalSession)
            Catch e As Exception
                ' Throw keeps the original stack trace, and the Finally block still runs.
                Throw
            Finally
                ' Disposes only a session opened here, whether OnGetDal returned or threw.
                If session Is Nothing AndAlso internalSession IsNot Nothing Then
                    internalSession.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Gets the DAL which will be used by the facade.
        ''' </summary>
        ''' <returns>The Concrete Dal as an IBaseDal.</returns>
        Default Public MustOverride ReadOnly Property OnGetDal(ByVal session As DAL.DALSession) As DAL.IBaseDal(Of TIdentifierType)

        ''' <summary>
        ''' Deletes the business entity
        ''' </summary>
        ''' <param name="id">The identifier to delete.</param>
        ''' <param name="session">The DALSession in which the deletion is done.</param>
        Public Overridable Sub Delete(ByVal id As Int64, ByVal session As DAL.DALSession) Implements [Interface].IFacade(Of TIdentifierType).Delete
            Try
                CreateDal(session).Delete(id)
            Catch ex As DAL.DALException
                ' A DALException whose message contains "FK_" is treated as a foreign-key
                ' violation and rethrown as ForeignKeyException, with the original as inner. Other
                ' DALExceptions are rethrown unchanged, and other exception types are not caught.
                If ex.Message.Contains("FK_") Then
                    Throw New DAL.ForeignKeyException(ex.Message, ex)
                Else
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the business entity
        ''' </summary>
        ''' <param name="entity">The business Entity to delete.</param>
        ''' <param name="session">The DALSession in which the deletion is done.</param>
        ''' <exception cref="System.ArgumentNullException">When the entity is null</exception>
        Public Overridable Sub Delete(ByVal entity As TIdentifierType, ByVal session As DAL.DALSession) Implements [Interface].IFacade(Of TIdentifierType).Delete
            Try
                ' The check sits inside the Try, but ArgumentNullException is not a DALException,
                ' so it propagates unchanged.
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If
                ' The entity must implement NewInterface.IBusinessEntity; otherwise CType throws
                ' InvalidCastException before any DAL call.
                CreateDal(session).Delete(CType(entity, NewInterface.IBusinessEntity).Id)
            Catch ex As DAL.DALException
                If ex.Message.Contains("FK_") Then
                    Throw New DAL.ForeignKeyException(ex.Message, ex)
                Else
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Gets the business entity
        ''' </summary>
        ''' <param name="id">The identifier of the business entity.</param>
        ''' <param name="session">The DALSession in which the get is done.</param>
        ''' <returns>The new Business Entity.</returns>
        Public Overridable Function [Get](ByVal id As Int64, ByVal session As DAL.DALSession) As TIdentifierType Implements [Interface].IFacade(Of TIdentifierType).Get
            ' Passed straight to the DAL, with no exception translation on reads.
            Return CreateDal(session).Get(id)
        End Function

        ''' <summary>
        ''' Gets the business entity
        ''' </summary>
        ''' <param name="id">The identifier of the business entity.</param>
        ''' <param name="loadAllChild">True if you want to load all the child objects.</param>
        ''' <param name="session">The DALSession in which the get is done.</param>
        ''' <returns>The current Business Entity.</returns>
        Public Overridable Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean, ByVal session As DAL.DALSession) As TIdentifierType Implements [Interface].IFacade(Of TIdentifierType).Get
            Return CreateDal(session).Get(id, loadAllChild)
        End Function

        ''' <summary>
        ''' Gets all the business entities
        ''' </summary>
        ''' <returns>The list of business entities.</returns>
        ''' <param name="session">The DALSession in which the GetAll is done.</param>
        Public Overridable Function GetAll(ByVal idConvention As Int64, ByVal session As DAL.DALSession) As SortableBindingList(Of TIdentifierType) Implements [Interface].IFacade(Of TIdentifierType).GetAll
            ' idConvention is passed unchanged. Per the docs, -1 means global to all conventions.
            Return CreateDal(session).GetAll(idConvention)
        End Function

        ''' <summary>
        ''' Gets all the business entities
        ''' </summary>
        ''' <param name="idConvention">The id of the convention to which this entity is linked. -1 if global to all the conventions</param>
        ''' <param name="loadAllChild">True if you want to load all the child objects.</param>
        ''' <returns>The list of business entities.</returns>
        ''' <param name="session">The DALSession in which the GetAll is done.</param>
        Public Overridable Function GetAll(ByVal idConvention As Int64, ByVal loadAllChild As Boolean, ByVal session As DAL.DALSession) As SortableBindingList(Of TIdentifierType) Implements [Interface].IFacade(Of TIdentifierType).GetAll
            Return CreateDal(session).GetAll(idConvention, loadAllChild)
        End Function

        ''' <summary>
        ''' Gets all the business entities
        ''' </summary>
        ''' <param name="typeSearch">Type de recherche (ex: Contient, est égal à ...).</param>
        ''' <param name="textSearch">Valeur recherchée.</param>
        ''' <param name="idConvention">The id of the convention to which this entity is linked. -1 if global to all the conventions</param>
        ''' <returns>The list of business entities.</returns>
        ''' <param name="session">The DALSession in which the GetAll is done.</param>
        Public Overridable Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Int64, ByVal session As DAL.DALSession) As SortableBindingList(Of TIdentifierType) Implements [Interface].IFacade(Of TIdentifierType).GetAll
            Return CreateDal(session).GetAll(typeSearch, textSearch, idConvention)
        End Function

        ''' <summary>
        ''' Gets all the business entities
        ''' </summary>
        ''' <param name="typeSearch">Type de recherche (ex: Contient, est égal à ...).</param>
        ''' <param name="textSearch">Valeur recherchée.</param>
        ''' <param name="idConvention">The id of the convention to which this entity is linked. -1 if global to all the conventions</param>
        ''' <returns>The list of business entities.</returns>
        ''' <param name="session">The DALSession in which the GetAll is done.</param>
        Public Overridable Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Int64, ByVal session As DAL.DALSession) As SortableBindingList(Of TIdentifierType) Implements [Interface].IFacade(Of TIdentifierType).GetAll
            ' loadAllChild precedes idConvention here, the same order the DAL overload receives.
            Return CreateDal(session).GetAll(typeSearch, textSearch, loadAllChild, idConvention)
        End Function

        ''' <summary>
        ''' Saves the business entity.
        ''' </summary>
        ''' <param name="entity">The business entity to save.</param>
        ''' <param name="session">The DALSession in which the save is done.</param>
        Public Overridable Sub Save(ByVal entity As TIdentifierType, ByVal session As DAL.DALSession) Implements [Interface].IFacade(Of TIdentifierType).Save
            Try
                ' DALExceptions from Save are rethrown unchanged. Unlike Delete, there is no
                ' foreign-key translation.
                CreateDal(session).Save(entity)
            Catch ex As DAL.DALException
                Throw
            End Try
        End Sub

    End Class
End Namespace
