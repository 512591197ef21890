' AttachedFile describes one file attached to an object: its record ids, original name, unique
' stored name, content type and a stored checksum. IsChecksumInvalide recomputes the checksum from
' the file at UniqueFileName and compares it with the stored value to detect a changed file.
' AttachedFileList exposes these records as a binding list.
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class AttachedFile
	Implements IDisposable

#Region " Attributes "
    Private m_id As Long
  Private m_objetID As Long
  Private m_rawDataID As Long
	Private m_fileName As String
	Private m_uniqueFileName As String
	Private m_checksum As String
	Private m_contentType As String
#End Region

#Region " Properties "
  Public Property ID() As Long
    Get
      Return m_id
    End Get
    Set(value As Long)
      m_id = value
    End Set
  End Property

  Public Property ObjetID() As Long
    Get
      Return m_objetID
    End Get
    Set(value As Long)
      m_objetID = value
    End Set
  End Property

  Public Property RawDataID() As Long
    Get
      Return m_rawDataID
    End Get
    Set(value As Long)
      m_rawDataID = value
    End Set
  End Property

	Public Property FileName() As String
		Get
		  Return m_fileName
		End Get
		Set(ByVal Value As String)
		  m_fileName = Value
		End Set
	End Property

  Public Property UniqueFileName() As String
    Get
      Return m_uniqueFileName
    End Get
    Set(value As String)
        m_uniqueFileName = Value
    End Set
  End Property

  Public Property Checksum() As String
		Get
		  Return m_checksum
		End Get
		Set(ByVal Value As String)
		  m_checksum = Value
		End Set
	End Property

	Public Property ContentType() As String
		Get
		  Return m_contentType
		End Get
		Set(ByVal Value As String)
		  m_contentType = Value
		End Set
	End Property
#End Region

#Region " Constructors "
	Public Sub New()
	End Sub

  ''' <summary>
  ''' Sets only the owner id, name and content type; ID, RawDataID, UniqueFileName and Checksum stay
  ''' at their defaults until assigned.
  ''' </summary>
  Public Sub New(objetID As Long, fileName As String, contentType As String)
    Me.ObjetID = objetID
    Me.FileName = fileName
    Me.ContentType = contentType
  End Sub
#End Region


  ''' <summary>
  ''' UniqueFileName must locate the stored file before this is called. True means the recomputed
  ''' and stored checksums differ.
  ''' </summary>
  Public Shared Function IsChecksumInvalide(attachment As AttachedFile) As Boolean

    ' on calcule la somme de contrôle
    Dim computedChecksum As String = AlroToUtils.CalculateFileCheckSum(attachment.UniqueFileName)
    ' On contrôle l'authenticité de la somme de contrôle
    If computedChecksum <> attachment.Checksum Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Holds no resources; Dispose only suppresses finalization, so Using blocks around instances
  ''' release nothing.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub

End Class

#Region " AttachedFileList Class "
Public Class AttachedFileList
	Inherits BindingList(Of AttachedFile)


End Class
#End Region
