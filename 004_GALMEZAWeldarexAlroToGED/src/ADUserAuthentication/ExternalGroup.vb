' Holds one directory group as a string-keyed property bag, with optional lists of member users
' and nested groups that the caller sets. Name and WhenChanged read their values from that bag
' under the NAME_PROPERTY and WHENCHANGED_PROPERTY keys.
Imports System
Imports System.Collections.Specialized


Namespace ADUserAuthentication

Public Class ExternalGroup

    Public Const MEMBERS_PROPERTY As String = "members"
    Public Const NAME_PROPERTY As String = "Name"
    Public Const WHENCHANGED_PROPERTY As String = "WhenChanged"

    Private m_whenChanged As DateTime = DateTime.MinValue

    ''' <summary>
    ''' StringDictionary keys are case-insensitive and stored in lower case, so GetListOfProperty
    ''' returns lower-cased names.
    ''' </summary>
    Private _dictProperty As New StringDictionary
    Private _externaluserlist As ExternalUser.ExternalUserList
    Private _externalgrouplist As ExternalGroupList

    Public Property ExternalUserList() As ExternalUser.ExternalUserList
        Get
            Return _externaluserlist
        End Get
        Set(ByVal value As ExternalUser.ExternalUserList)
            _externaluserlist = value
        End Set
    End Property

    Public Property ExternalGroupList() As ExternalGroupList
        Get
            Return _externalgrouplist
        End Get
        Set(ByVal value As ExternalGroupList)
            _externalgrouplist = value
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return GetName()
        End Get
    End Property

    Public Property DictProperty() As StringDictionary
        Get
            Return _dictProperty
        End Get
        Set(ByVal value As StringDictionary)
            _dictProperty = value
        End Set
    End Property

    Public ReadOnly Property WhenChanged() As DateTime
        Get

            ' While the field still holds MinValue, the stored WhenChanged string is parsed with
            ' CDate; a missing or unparsable value is swallowed and MinValue is returned. The
            ' parsed value is not written back, so each read parses again.
            If m_whenChanged <> DateTime.MinValue Then
                ' Deja charger
                Return m_whenChanged
            Else
                'Get from AD
                Dim cWhenChanged As DateTime = DateTime.MinValue

                Try
                    cWhenChanged = CDate(GetWhenChanged())
                Catch ex As Exception
                End Try

                Return cWhenChanged
            End If

        End Get
    End Property

#Region "Public Function"

    Public Sub New()
    End Sub

    Public Sub AddExternalUserList(ByVal list As ExternalUser.ExternalUserList)
        Me.ExternalUserList = list
    End Sub

    Public Sub AddExternalGroupList(ByVal list As ExternalGroupList)
        Me.ExternalGroupList = list
    End Sub

    Public Sub AddPropertyValue(ByVal prop As String, ByVal value As String)
        ' Adding a key that is already present throws ArgumentException, and GetValue on a missing
        ' key returns Nothing.
        _dictProperty.Add(prop, value)
    End Sub

    Public Sub ClearAllProperties()
        _dictProperty.Clear()
    End Sub

    Public Function GetValue(ByVal prop As String) As String
        Return _dictProperty(prop)
    End Function

    Public Function GetName() As String
        Return _dictProperty(ExternalGroup.NAME_PROPERTY)
    End Function

    Public Function GetWhenChanged() As String
        Return _dictProperty(ExternalGroup.WHENCHANGED_PROPERTY)
    End Function

    Public Function GetListOfProperty() As ICollection(Of String)
        ' Returns a new list, so changing it leaves the dictionary untouched.
        Return _dictProperty.Keys.Cast(Of String)().ToList()
    End Function

#End Region
End Class

End Namespace
