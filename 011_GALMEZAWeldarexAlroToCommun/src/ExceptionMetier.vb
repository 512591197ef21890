' Defines the business-layer exception, which can carry a list of validation errors, and the
' record that holds one error message.
Imports System
Imports System.Collections.Generic

<Serializable()> _
Public Class GEDException
    Inherits ApplicationException

    Private m_erreurList As List(Of ErreurValidation)

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Neither constructor sets this list, so it stays Nothing until a caller assigns one, and
    ''' readers must check for that before iterating.
    ''' </summary>
    Public Property ErreurList() As List(Of ErreurValidation)
        Get
            Return m_erreurList
        End Get
        Set(ByVal value As List(Of ErreurValidation))
            m_erreurList = value
        End Set
    End Property

End Class

Public Class ErreurValidation
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    Private m_messageErreur As String

    Public Sub New(ByVal messageErreur As String)
        ' Only Nothing falls back to the Default entry of CodesErreurValidation; an empty string
        ' is stored as given.
        If messageErreur Is Nothing Then
            m_messageErreur = My.Resources.CodesErreurValidation.ResourceManager.GetString("Default")
        Else
            m_messageErreur = messageErreur
        End If
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return m_messageErreur
        End Get
    End Property

End Class
