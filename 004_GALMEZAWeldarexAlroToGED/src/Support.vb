' Describes a storage support with an Id, code, description and TypeSupport value, and reads and
' writes it through the ISupportDAL that DALFactory returns for the key Support. Changes to Code
' or Description mark the entity dirty through the inherited MarkDirty; Id and TypeSupport do not.
' Shared methods fetch one support by id or code, list or search supports and ask the DAL whether
' one can be deleted, while Save and Delete act on the current instance.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class Support : Inherits GEDEntite : Implements IDisposable

    Private m_id As Long
    Private m_code As String
    Private m_description As String
    Private m_TypeSupport As String = String.Empty
    Private _TypeSupport As TypeSupport

#Region " Properties "

    Public Property Id() As Long
        Get
            Return Me.m_id
        End Get
        Set(ByVal Value As Long)
            Me.m_id = Value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return Me.m_code
        End Get
        Set(ByVal Value As String)
            ' VB's <> on strings treats Nothing and an empty string as equal, so changing Nothing
            ' to "" neither stores the value nor marks the entity dirty.
            If Value <> Me.m_code Then
                Me.m_code = Value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.m_description
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_description Then
                Me.m_description = Value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike Code and Description, assigning TypeSupport does not call MarkDirty.
    ''' </summary>
    Public Property TypeSupport() As TypeSupport
        Get
            Return Me._TypeSupport
        End Get
        Set(ByVal Value As TypeSupport)
            Me._TypeSupport = Value
        End Set
    End Property

    Public ReadOnly Property TypeSupportDescription() As String
        Get
            Dim r As String = String.Empty

            ' Values other than Physique and Numerique leave r as String.Empty.
            Select Case Me.TypeSupport

                Case TypeSupport.Physique
                    r = My.Resources.Support.ResourceManager.GetString("TypeSupportPhysique")
                Case TypeSupport.Numerique
                    r = My.Resources.Support.ResourceManager.GetString("TypeSupportNumerique")
            End Select

            Return r
        End Get
    End Property

    Public Shared ReadOnly Property TypeList() As DataTable
        Get
            Dim dt As DataTable = New DataTable()
            dt.Columns.Add("text")
            ' The value column is typed String, so the integers 1 and 2 added below are stored as
            ' "1" and "2"; the text column is given no type and defaults to String.
            dt.Columns.Add("value", GetType(String))

            dt.Rows.Add(My.Resources.Support.ResourceManager.GetString("TypeSupportPhysique"), 1)
            dt.Rows.Add(My.Resources.Support.ResourceManager.GetString("TypeSupportNumerique"), 2)

            Return dt
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

    End Sub

#End Region

#Region " Public Methods "

    Public Shared Function GetSupport(ByVal ObjSession As DALSession, ByVal id As Long) As Support
        Dim dal As ISupportDAL = CType(DALFactory.GetDAL(ObjSession, "Support"), ISupportDAL)
        Return dal.FetchSupport(id)
    End Function

    Public Shared Function GetSupport(ByVal ObjSession As DALSession, ByVal code As String) As Support
        Dim dal As ISupportDAL = CType(DALFactory.GetDAL(ObjSession, "Support"), ISupportDAL)
        Return dal.FetchSupport(code)
    End Function

    Public Shared Function ObtenirSupporList(ByVal oSession As DALSession) As SortableBindingList(Of Support)
        Return GetDAL(oSession).FetchSupportList()
    End Function

    Public Shared Function ObtenirSupportListBy(oSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of Support)
        Return GetDAL(oSession).FetchSupportListBy(typeSearch, textSearch)
    End Function

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Dim dal As ISupportDAL = CType(DALFactory.GetDAL(objSession, "Support"), ISupportDAL)
        dal.DeleteSupport(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Dim dal As ISupportDAL = CType(DALFactory.GetDAL(objSession, "Support"), ISupportDAL)

        ' Id 0 means not yet stored, so the support is inserted; any other Id updates the existing
        ' record, whether or not it is marked dirty.
        If (Me.Id = 0) Then
            dal.InsertSupport(Me)
        Else
            dal.UpdateSupport(Me)
        End If
    End Sub

#End Region

#Region " Validation "

    Protected Overrides Sub Validate()
    End Sub

#End Region

#Region " Checks "

    ''' <summary>
    ''' objTitle is passed ByRef to the DAL call so that call can hand the caller a value alongside
    ''' the Boolean result.
    ''' </summary>
    Public Shared Function CanDeleteSupport(ByVal objSession As DALSession, ByVal IDSupport As Long, ByRef objTitle As String) As Boolean
        Return GetDAL(objSession).CanDeleteSupport(IDSupport, objTitle)
    End Function

#End Region

    Private Shared Function GetDAL(ByVal session As DALSession) As ISupportDAL
        Return CType(DALFactory.GetDAL(session, "Support"), ISupportDAL)
    End Function

#Region " IDisposable "

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' Only suppresses finalization; nothing is released here.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
