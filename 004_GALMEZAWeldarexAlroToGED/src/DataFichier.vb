Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <remarks>
''' au lieu d'utiliser le stream pour le lire et en donner une copie en tableau de byte
''' utilise une entite "irreprochable" en assurant toute la validation des données
''' </remarks>
Public Class DataFichier
    Inherits GEDEntite

#Region " Champs "
    ''' <summary>
    ''' Stream kept as given. DataToByte reads it from the start on every access.
    ''' </summary>
    Private m_Data As System.IO.Stream
    Private m_Id As Long
#End Region

#Region " Propriétés "


    Public Property Data() As System.IO.Stream
        Get
            Return m_Data
        End Get
        Set(ByVal Value As System.IO.Stream)
            m_Data = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read rewinds and copies the whole stream, leaving its position at the end.
    ''' </summary>
    Public ReadOnly Property DataToByte() As Byte()
        Get
            Return ConvertStreamToByte(Data)
        End Get
    End Property

    ''' <summary>
    ''' permet d'enregistrer une copie (avant transformation Convertion)
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_Id
        End Get
        Set(ByVal Value As Long)
            m_Id = Value
        End Set
    End Property

#End Region

#Region " Methodes Publiques "

    ''' Methode avec ce prototype uniquement pour des raisons techniques
    ''' Utiliser la methode avec id en parametre dans le code
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        ' Always throws. Deletion goes through the overload that takes an id.
        Throw New NotSupportedException()
    End Sub

    Public Overloads Function Delete(ByVal objSession As DALSession, ByVal id As Long) As Boolean
        Return CreateDALDataFichier(objSession).Delete(id)
    End Function

    ''' <summary>
    ''' Get, Duplicate and Delete use only the id argument, never this instance's fields.
    ''' </summary>
    Public Function Duplicate(ByVal objSession As DALSession, ByVal id As Long) As DataFichier
        Return CreateDALDataFichier(objSession).Duplicate(id)
    End Function

    Public Function [Get](ByVal objSession As DALSession, ByVal id As Long) As DataFichier
        Return CreateDALDataFichier(objSession).Get(id)
    End Function

    Public Overrides Sub Save(ByVal objSession As DALSession)
        CreateDALDataFichier(objSession).Save(Me)
    End Sub

#End Region

#Region " Methodes Prives "

    ''' <summary>
    ''' Needs a non-null, seekable stream. Null throws ArgumentNullException, and Position or Length
    ''' on a non-seekable stream throws. An empty stream gives a zero-length array, and CInt throws
    ''' OverflowException past Int32.MaxValue bytes.
    ''' </summary>
    Private Function ConvertStreamToByte(ByVal value As System.IO.Stream) As Byte()
        If (value Is Nothing) Then
            Throw New ArgumentNullException("value")
        Else
            If (value.Position > 0) Then
                value.Position = 0
            End If

            Dim length As Integer = CInt(value.Length)
            Dim data(length - 1) As Byte
            value.Read(data, 0, length)

            Return data
        End If
    End Function

    Private Shared Function CreateDALDataFichier(ByVal objSession As DALSession) As DAL.IDataFichierDAL
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "DataFichier"), DAL.IDataFichierDAL)
    End Function

#End Region

End Class
