' Represents one EXIF metadata parameter record and persists it through a data-access object that
' the shared GEDEntite factory returns for the key "parametresexif". The instance Save chooses
' insert or update from Id. The shared helpers fetch all parameters, disable every active one and
' count the active ones. Each call resolves the DAL again from the DALSession it is given, so the
' class keeps no state besides its own fields.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class ExifMetadataParameter
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

    Private m_id As Long
    ''' <summary>
    ''' IdExif is an Integer, while Id and IdModal are Long.
    ''' </summary>
    Private m_idExif As Integer
    Private m_idModal As Long
    Private m_enabled As Boolean
    Private m_name As String

    Public Property Id As Long
        Get
            Return m_id
        End Get
        Set(value As Long)
            m_id = value
        End Set
    End Property

    Public Property IdExif As Integer
        Get
            Return m_idExif
        End Get
        Set(value As Integer)
            m_idExif = value
        End Set
    End Property

    Public Property IdModal As Long
        Get
            Return m_idModal
        End Get
        Set(value As Long)
            m_idModal = value
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return m_enabled
        End Get
        Set(value As Boolean)
            m_enabled = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only IdExif and leaves Id at 0, so the first Save on this object goes down the insert
    ''' path.
    ''' </summary>
    Public Sub New(ByVal idExif As Integer)
        Me.IdExif = idExif
    End Sub

    Public Overrides Sub Delete(Session As Commun.DAL.DALSession)

    End Sub

    Public Overrides Sub Save(Session As Commun.DAL.DALSession)
        ' For a Long, Nothing means 0. A new object with Id 0 calls SaveMetadataExif, and one
        ' loaded with Id 42 calls UpdateMetadataExif.
        If Me.Id = Nothing OrElse Me.Id = Nothing Then
            ExifMetadataParameter.GetDAL(Session).SaveMetadataExif(Me)
        Else
            ExifMetadataParameter.GetDAL(Session).UpdateMetadataExif(Me)
        End If
    End Sub

    Private Shared Function GetDAL(ByVal session As DALSession) As IParametresExifDAL
        ' CType throws InvalidCastException if the factory returns an object that does not
        ' implement IParametresExifDAL.
        Return CType(GEDEntite.DALFactory.GetDAL(session, "parametresexif"), IParametresExifDAL)
    End Function

    Public Shared Function GetAllMetadataExifParameters(ByVal session As DALSession) As List(Of ExifMetadataParameter)
        Return ExifMetadataParameter.GetDAL(session).FetchAllMetadataExifParameters()
    End Function

    ''' <summary>
    ''' Acts on the stored records through the DAL and does not touch any ExifMetadataParameter
    ''' objects already in memory, whose Enabled values stay as they were.
    ''' </summary>
    Public Shared Sub DisableAllActiveExifMetadataParameters(ByVal session As DALSession)
        ExifMetadataParameter.GetDAL(session).DisableAllActiveExifMetadataParameters()
    End Sub

    Public Shared Function GetNbrActiveMetadataExifParameters(ByVal session As DALSession) As Integer
        Return ExifMetadataParameter.GetDAL(session).GetNbrActiveMetadataExifParameters()
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call, so cleanup inside the guard runs at most once.
    ''' </summary>
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing branch is empty, so today the guard only controls setting the flag.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Dispose objects
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Ajoutez du code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        ' Runs after Dispose(True) so the finalizer does not dispose the object a second time.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
