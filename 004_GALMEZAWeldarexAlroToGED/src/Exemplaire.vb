''' <summary>
''' Holds three parallel groups of settings, one each for the active, semi-active and inactive
''' states, and each group has a delay ID, three numbered support IDs and a remark. Every Long field
''' starts at 0 and every remark at String.Empty, so a new instance has nothing chosen in any group.
''' Clone builds a separate instance with all fifteen values, so changing the copy leaves the source
''' as it is; the shared strings are immutable. Dispose only suppresses finalization.
''' </summary>
Public Class Exemplaire
    Implements ICloneable
    Implements IDisposable

    ''' <summary>
    ''' Delay ID for the active group; 0 is the unset value that every ID field in this class starts
    ''' with.
    ''' </summary>
    Private m_idDelaisActif As Long = 0
    ''' <summary>
    ''' The three support slots of a group are independent, so setting slot 3 while slots 1 and 2
    ''' stay 0 is allowed and nothing shifts between them.
    ''' </summary>
    Private m_idSupportActif1 As Long = 0
    Private m_idSupportActif2 As Long = 0
    Private m_idSupportActif3 As Long = 0
    ''' <summary>
    ''' Remarks start as String.Empty rather than Nothing, so reading a remark on a fresh instance
    ''' gives an empty string.
    ''' </summary>
    Private m_remarqueActif As String = String.Empty
    ''' <summary>
    ''' The semi-active group repeats the active group's layout: one delay ID, three support IDs and
    ''' a remark.
    ''' </summary>
    Private m_idDelaisSemiActif As Long = 0
    Private m_idSupportSemiActif1 As Long = 0
    Private m_idSupportSemiActif2 As Long = 0
    Private m_idSupportSemiActif3 As Long = 0
    Private m_remarqueSemiActif As String = String.Empty
    ''' <summary>
    ''' The inactive group has the same layout again, so any new per-group setting has to be added
    ''' to all three groups and to Clone.
    ''' </summary>
    Private m_idDelaisInactif As Long = 0
    Private m_idSupportInactif1 As Long = 0
    Private m_idSupportInactif2 As Long = 0
    Private m_idSupportInactif3 As Long = 0
    Private m_remarqueInactif As String = String.Empty

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Copies each of the fifteen values through its property into a new instance. A property
        ' left out here would silently come back as 0 or an empty string in the copy.
        Return New Exemplaire With {.IDDelaisActif = Me.IDDelaisActif, .IDDelaisInactif = Me.IDDelaisInactif, .IDDelaisSemiActif = Me.IDDelaisSemiActif, .IDSupportActif1 = Me.IDSupportActif1, .IDSupportActif2 = Me.IDSupportActif2, .IDSupportActif3 = Me.IDSupportActif3, .IDSupportInactif1 = Me.IDSupportInactif1, .IDSupportInactif2 = Me.IDSupportInactif2, .IDSupportInactif3 = Me.IDSupportInactif3, .IDSupportSemiActif1 = Me.IDSupportSemiActif1, .IDSupportSemiActif2 = Me.IDSupportSemiActif2, .IDSupportSemiActif3 = Me.IDSupportSemiActif3, .RemarqueActif = Me.RemarqueActif, .RemarqueInactif = Me.RemarqueInactif, .RemarqueSemiActif = Me.RemarqueSemiActif}
    End Function

    Public Property IDDelaisActif() As Long
        Get
            Return m_idDelaisActif
        End Get
        Set(ByVal value As Long)
            m_idDelaisActif = value
        End Set
    End Property

    Public Property IDSupportActif1() As Long
        Get
            Return m_idSupportActif1
        End Get
        Set(ByVal value As Long)
            m_idSupportActif1 = value
        End Set
    End Property

    Public Property IDSupportActif2() As Long
        Get
            Return m_idSupportActif2
        End Get
        Set(ByVal value As Long)
            m_idSupportActif2 = value
        End Set
    End Property

    Public Property IDSupportActif3() As Long
        Get
            Return m_idSupportActif3
        End Get
        Set(ByVal value As Long)
            m_idSupportActif3 = value
        End Set
    End Property

    Public Property RemarqueActif() As String
        Get
            Return m_remarqueActif
        End Get
        Set(ByVal value As String)
            m_remarqueActif = value
        End Set
    End Property

    Public Property IDDelaisSemiActif() As Long
        Get
            Return m_idDelaisSemiActif
        End Get
        Set(ByVal value As Long)
            m_idDelaisSemiActif = value
        End Set
    End Property

    Public Property IDSupportSemiActif1() As Long
        Get
            Return m_idSupportSemiActif1
        End Get
        Set(ByVal value As Long)
            m_idSupportSemiActif1 = value
        End Set
    End Property

    Public Property IDSupportSemiActif2() As Long
        Get
            Return m_idSupportSemiActif2
        End Get
        Set(ByVal value As Long)
            m_idSupportSemiActif2 = value
        End Set
    End Property

    Public Property IDSupportSemiActif3() As Long
        Get
            Return m_idSupportSemiActif3
        End Get
        Set(ByVal value As Long)
            m_idSupportSemiActif3 = value
        End Set
    End Property

    Public Property RemarqueSemiActif() As String
        Get
            Return m_remarqueSemiActif
        End Get
        Set(ByVal value As String)
            m_remarqueSemiActif = value
        End Set
    End Property

    Public Property IDDelaisInactif() As Long
        Get
            Return m_idDelaisInactif
        End Get
        Set(ByVal value As Long)
            m_idDelaisInactif = value
        End Set
    End Property

    Public Property IDSupportInactif1() As Long
        Get
            Return m_idSupportInactif1
        End Get
        Set(ByVal value As Long)
            m_idSupportInactif1 = value
        End Set
    End Property

    Public Property IDSupportInactif2() As Long
        Get
            Return m_idSupportInactif2
        End Get
        Set(ByVal value As Long)
            m_idSupportInactif2 = value
        End Set
    End Property

    Public Property IDSupportInactif3() As Long
        Get
            Return m_idSupportInactif3
        End Get
        Set(ByVal value As Long)
            m_idSupportInactif3 = value
        End Set
    End Property

    Public Property RemarqueInactif() As String
        Get
            Return m_remarqueInactif
        End Get
        Set(ByVal value As String)
            m_remarqueInactif = value
        End Set
    End Property

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' There are no fields to release, so Dispose only tells the runtime not to finalize the
        ' object.
        GC.SuppressFinalize(Me)
    End Sub

End Class
