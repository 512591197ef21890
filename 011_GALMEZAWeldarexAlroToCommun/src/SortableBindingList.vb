' Adds multi-key sorting to a binding list. SortList turns a list of SortCriteria into property
' descriptors and directions, hands them to PropertyComparer, sorts the inner list in place, then
' raises a Reset so bound controls redraw. The sorted flag lives in _isSorted and is shared by
' SortList, IsSortedCore and RemoveSortCore.
Imports System.ComponentModel

''' <summary>
''' Bindinglist
''' </summary>
''' <typeparam name="T"></typeparam>
''' <remarks></remarks>
Public Class SortableBindingList(Of T)
    Inherits BindingList(Of T)

    Private _isSorted As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Direction 0 sorts ascending and any other value sorts descending, as PropertyComparer reads
    ''' it.
    ''' </summary>
    Public Sub SortList(ByVal propName As String, ByVal direction As Integer)
        Dim list As New List(Of SortCriteria)
        list.Add(New SortCriteria(propName, direction))
        SortList(list)
    End Sub

    ''' <summary>
    ''' Sort the list
    ''' </summary>
    ''' <param name="list">Liste des propriétes avec la direction ; 0 = ascending, 1 = descending</param>
    ''' <remarks></remarks>
    Public Sub SortList(ByVal list As List(Of SortCriteria))
        ' The parameterless constructor makes the inner Items a List(Of T), so it can be sorted in
        ' place without raising a change event per item.
        Dim itemList As List(Of T) = Me.Items
        If itemList IsNot Nothing Then
            If itemList.Count > 0 Then
                ' Descriptors come from the first item only, and Find ignores case, so "name"
                ' matches a Name property.
                Dim props As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(itemList(0))
                Dim sortProperties As New List(Of System.ComponentModel.PropertyDescriptor)
                Dim sortDirections As New List(Of Integer)
                For Each item As SortCriteria In list
                    sortProperties.Add(props.Find(item.Name, True))
                    sortDirections.Add(item.Direction)
                Next
                Dim comparer As New Commun.PropertyComparer(Of T)(sortProperties, sortDirections)
                itemList.Sort(comparer)
                _isSorted = True
            Else
                _isSorted = False
            End If
        Else
            _isSorted = False
        End If
        ' The Reset is raised even for an empty list, so bindings refresh after every call.
        Me.OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.Reset, -1))
    End Sub

    Protected Overrides ReadOnly Property IsSortedCore() As Boolean
        Get
            Return _isSorted
        End Get
    End Property

    ''' <summary>
    ''' Only clears the flag; the items keep their current order.
    ''' </summary>
    Protected Overrides Sub RemoveSortCore()
        _isSorted = False
    End Sub
End Class


Public Class SortCriteria
    Private m_name As String
    Private m_direction As Integer

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property
    Public Property Direction() As Integer
        Get
            Return m_direction
        End Get
        Set(ByVal value As Integer)
            m_direction = value
        End Set
    End Property

    Public Sub New(ByVal propName As String, ByVal direction As Integer)
        Name = propName
        Me.Direction = direction
    End Sub
End Class
