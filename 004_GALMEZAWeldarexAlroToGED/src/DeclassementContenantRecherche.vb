''' <summary>
''' Search criteria for ObtenirContenantListselonRequete. Unset Long fields stay 0 and unset dates
''' stay DateTime.MinValue, and the query receives those values as they are.
''' </summary>
Public Class DeclassementContenantRecherche


    ''' <summary>
    ''' Each field backs one property below, whose getter and setter read and write it directly with
    ''' no validation, so negative Long values are kept as given.
    ''' </summary>
    Private m_UniteAdmin As Long
    Private m_Convention As Long
    ''' <summary>
    ''' DateDebut and DateFin are set independently, and nothing here checks their order, so a
    ''' DateFin earlier than DateDebut is stored unchanged.
    ''' </summary>
    Private m_DateDebut As DateTime
    Private m_DateFin As DateTime
    Private m_disposition As Long

    Public Property UniteAdmin() As Long
        Get
            Return m_UniteAdmin
        End Get
        Set(ByVal value As Long)
            m_UniteAdmin = value
        End Set
    End Property

    Public Property Convention() As Long
        Get
            Return m_Convention
        End Get
        Set(ByVal value As Long)
            m_Convention = value
        End Set
    End Property

    Public Property DateDebut() As DateTime
        Get
            Return m_DateDebut
        End Get
        Set(ByVal value As DateTime)
            m_DateDebut = value
        End Set
    End Property

    Public Property DateFin() As DateTime
        Get
            Return m_DateFin
        End Get
        Set(ByVal value As DateTime)
            m_DateFin = value
        End Set
    End Property

    Public Property Disposition() As Long
        Get
            Return m_disposition
        End Get
        Set(ByVal value As Long)
            ' Assigning 0 here cannot be told apart from never setting Disposition.
            m_disposition = value
        End Set
    End Property

End Class
