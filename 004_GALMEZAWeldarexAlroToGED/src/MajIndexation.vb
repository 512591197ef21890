''' <summary>
''' Represents one MajIndexation record: an Id, an application version, a description and a query.
''' Records are listed and deleted through the IMajIndexationDAL that the shared
''' GEDEntite.DALFactory returns under the key "MajIndexation". GetMajIndexationList fetches the
''' whole list for a session, and Delete removes one record by its Id.
''' </summary>
Public Class MajIndexation : Inherits Commun.GEDEntite : Implements IDisposable

#Region "Variables"
    Private m_id As Long
    Private m_applVersion As String
    Private m_description As String
    Private m_query As String

#End Region

#Region "Propriétés"
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property ApplVersion() As String
        Get
            Return m_applVersion
        End Get
        Set(ByVal Value As String)
            m_applVersion = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property

    Public Property Query() As String
        Get
            Return m_query
        End Get
        Set(ByVal Value As String)
            m_query = Value
        End Set
    End Property
#End Region

#Region "Méthodes"
    'Constructeur sans argument
    Public Sub New()
        MyBase.New()
        ' Both constructors start the three strings as String.Empty, so a fresh instance returns
        ' empty strings, not Nothing.
        m_applVersion = String.Empty
        m_description = String.Empty
        m_query = String.Empty
    End Sub

    Public Sub New(ByVal id As Long)
        MyBase.New()
        m_applVersion = String.Empty
        m_description = String.Empty
        m_query = String.Empty
        ' Set through the property, so Delete on this instance targets this id; the other fields
        ' stay empty until filled.
        Me.Id = id
    End Sub

    Public Shared Function GetMajIndexationList(ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of MajIndexation)
        Return GetDAL(objSession).FetchMajIndexationList
    End Function

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' Only Id is sent to the DAL, so the other properties need not be loaded before deleting.
        DirectCast(MyBase.DALFactory.GetDAL(objSession, "MajIndexation"), DAL.IMajIndexationDAL).DeleteMajIndexation(Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Throw New NotImplementedException
    End Sub

    Private Shared Function GetDAL(ByVal objSession As Commun.DAL.DALSession) As DAL.IMajIndexationDAL
        ' Both this and Delete cast the factory result with DirectCast, which throws
        ' InvalidCastException if the DAL registered under "MajIndexation" does not implement
        ' IMajIndexationDAL.
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "MajIndexation"), DAL.IMajIndexationDAL)
    End Function
#End Region

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
