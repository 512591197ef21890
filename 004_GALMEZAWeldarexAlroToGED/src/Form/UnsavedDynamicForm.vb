' Holds a user's in-progress JSON content for one dynamic form, keyed by the pair of user id and
' form id. Loading, saving and deleting all pass through the DAL registered as
' "UnsavedDynamicForm" in the given session. Only an actual change to JsonValue marks the entity
' dirty through the base class.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form
    Public Class UnsavedDynamicForm : Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

#Region "Constructor"
        ''' <summary>
        ''' Assigns the fields directly, not through the properties, so building an instance this
        ''' way never calls MarkDirty.
        ''' </summary>
        Public Sub New(ByVal userID As Long, ByVal formID As Long, ByVal jsonValue As String)
            MyBase.New
            Me.m_userid = userID
            Me.m_formid = formID
            Me.m_jsonvalue = jsonValue
        End Sub

        Public Sub New()
            MyBase.New
        End Sub
#End Region

#Region "Properties"
        Private m_userid As Long
        Public Property UserId() As Long
            Get
                Return Me.m_userid
            End Get
            Set(ByVal Value As Long)
                Me.m_userid = Value
            End Set
        End Property

        Private m_formid As Long
        Public Property FormID() As Long
            Get
                Return Me.m_formid
            End Get
            Set(ByVal Value As Long)
                Me.m_formid = Value
            End Set
        End Property

        Private m_jsonvalue As String
        Public Property JsonValue() As String
            Get
                Return Me.m_jsonvalue
            End Get
            Set(ByVal Value As String)
                ' VB's string <> treats Nothing and an empty string as equal. Assigning "" when
                ' the field is Nothing therefore leaves the field as Nothing and does not mark the
                ' entity dirty.
                If Me.m_jsonvalue <> Value Then
                    Me.m_jsonvalue = Value
                    MyBase.MarkDirty(True)
                End If
            End Set
        End Property

#End Region

#Region "Methods"
        Public Overrides Sub Save(objSession As DALSession)
            CType(DALFactory.GetDAL(objSession, "UnsavedDynamicForm"), IUnsavedDynamicFormDAL).SaveUnsavedDynamicForm(Me)
        End Sub

        Public Overrides Sub Delete(objSession As DALSession)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Returns whatever the DAL gives for the user and form pair. This code adds no check for a
        ''' missing entry.
        ''' </summary>
        Public Shared Function GetUnsavedDynamicForm(userID As Long, formID As Long, objSession As DALSession) As UnsavedDynamicForm
            Return CType(DALFactory.GetDAL(objSession, "UnsavedDynamicForm"), IUnsavedDynamicFormDAL).GetUnsavedDynamicForm(userID, formID)
        End Function

        Public Shared Sub DeleteUnsavedDynamicForm(userID As Long, formID As Long, objSession As DALSession)
            CType(DALFactory.GetDAL(objSession, "UnsavedDynamicForm"), IUnsavedDynamicFormDAL).DeleteUnsavedDynamicForm(userID, formID)
        End Sub
#End Region

    End Class
End Namespace
