' Records which users may approve a given dynamic form and answers whether one user is among them.
' Each data operation goes through DALFactory. The factory is asked for the DAL registered under
' "DynamicFormApprovalUser" in the given session, and the result is cast to
' IDynamicFormApprovalUserDAL. The class keeps no list of its own. CanUserApproveForm builds on
' GetAll, so it loads the whole approver list for the form on every call.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form
    Public Class DynamicFormApprovalUser
        Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

#Region "Properties"
        Private m_IDs As String
        Public Property IDs As String
            Get
                Return Me.m_IDs
            End Get
            Set
                Me.m_IDs = Value
            End Set
        End Property

        Private m_IdForm As Long
        Public Property IdForm As Long
            Get
                Return Me.m_IdForm
            End Get
            Set
                Me.m_IdForm = Value
            End Set
        End Property

        Private m_IdUser As Long
        Public Property IdUser As Long
            Get
                Return Me.m_IdUser
            End Get
            Set
                Me.m_IdUser = Value
            End Set
        End Property

        Private m_IdsUser As String
        Public Property IdsUser As String
            Get
                Return Me.m_IdsUser
            End Get
            Set
                Me.m_IdsUser = Value
            End Set
        End Property

        Private m_UserName As String
        Public Property UserName As String
            Get
                Return Me.m_UserName
            End Get
            Set
                Me.m_UserName = Value
            End Set
        End Property

        Private m_CompleteName As String
        Public Property CompleteName As String
            Get
                Return Me.m_CompleteName
            End Get
            Set
                Me.m_CompleteName = Value
            End Set
        End Property

#End Region

#Region "Methodes"
        Public Overrides Sub Save(objSession As DALSession)
            ' CType throws InvalidCastException if the object returned for this key does not
            ' implement IDynamicFormApprovalUserDAL. The same holds for each shared method below.
            CType(DALFactory.GetDAL(objSession, "DynamicFormApprovalUser"), IDynamicFormApprovalUserDAL).Save(Me)
        End Sub

        Public Overrides Sub Delete(objSession As DALSession)
            Throw New NotImplementedException()
        End Sub

        Public Shared Function GetAll(idForm As Long, objSession As DALSession) As Commun.SortableBindingList(Of DynamicFormApprovalUser)
            Return CType(DALFactory.GetDAL(objSession, "DynamicFormApprovalUser"), IDynamicFormApprovalUserDAL).GetAll(idForm)
        End Function

        ''' <summary>
        ''' Removes the approver rows for the form in a single DAL call, without loading them first.
        ''' </summary>
        Public Shared Sub DeleteAll(IdForm As Long, objSession As DALSession)
            Call CType(DALFactory.GetDAL(objSession, "DynamicFormApprovalUser"), IDynamicFormApprovalUserDAL).DeleteAll(IdForm)
        End Sub

        ''' <summary>
        ''' Scans the form's approvers in list order and stops at the first IdUser match. Example:
        ''' approvers with IdUser 5 and 9 and idUser 9 give True on the second entry. idUser 3, or a
        ''' form with no approvers, gives False.
        ''' </summary>
        Public Shared Function CanUserApproveForm(ByVal idForm As Long, ByVal idUser As Long, ByVal objSession As DALSession) As Boolean
            Dim result As Boolean = False
            Dim lst As Commun.SortableBindingList(Of DynamicFormApprovalUser) = GetAll(idForm, objSession)

            If lst.Count > 0 Then
                For Each u In lst
                    If u.IdUser = idUser Then
                        result = True
                        Exit For
                    End If
                Next
            End If

            Return result
        End Function
#End Region
    End Class
End Namespace
