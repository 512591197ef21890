' Represents a confidentiality level record (id, numeric level, description) and routes all
' persistence through one DAL object. That object is fetched from GEDEntite.DALFactory under the
' key "Confidentiality" and cast to IConfidentialityDAL. Shared methods load a single record by id
' or by level, or the whole list. Save chooses insert or update from the id, and Delete removes by
' id. Only the Level and Description setters call MarkDirty; the id setter and the loading
' constructor assign fields directly.
Option Explicit On
Option Strict On

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Exceptions
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Class that stores information about confidentialities
''' </summary>
''' <remarks></remarks>

Public Class Confidentiality
    Inherits GEDEntite
    Implements IDisposable

#Region "Attributs"
    ''' <summary>
    ''' Zero marks a record that has not been stored yet; Save tests for exactly this value to
    ''' choose insert over update.
    ''' </summary>
    Private m_idconfidentiality As Long = 0
    Private m_level As Integer = 0
    Private m_description As String = String.Empty
#End Region

#Region "Propriétés"
    Public Property IDConfidentiality() As Long
        Get
            Return m_idconfidentiality
        End Get
        Set(ByVal Value As Long)
            ' Assigning the id never calls MarkDirty, so setting it after a load or insert does
            ' not count as an edit.
            m_idconfidentiality = Value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Return m_level
        End Get
        Set(ByVal Value As Integer)
            ' MarkDirty(True) runs only when the value really changes, so assigning the current
            ' level again leaves the object's state alone.
            If Value <> m_level Then
                m_level = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            ' VB string <> treats Nothing and "" as equal, so replacing an empty description with
            ' Nothing (or the reverse) does not call MarkDirty.
            If Value <> m_description Then
                m_description = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public ReadOnly Property LevelDescription() As String
        Get
            ' Level -1 drops the numeric prefix: level 3 with description "Restricted" gives "3 -
            ' Restricted", while level -1 gives just "Restricted".
            If m_level <> -1 Then
                Return CStr(m_level) & " - " & m_description
            Else
                Return m_description
            End If
        End Get
    End Property

#End Region


#Region "Private Constructors"

    Public Sub New()
        ' add info to create a blank object
    End Sub

    ''' <summary>
    ''' Fields are assigned directly rather than through the setters, so building an object from
    ''' stored values never calls MarkDirty.
    ''' </summary>
    Public Sub New(ByVal id As Long, ByVal level As Integer, ByVal description As String)
        m_idconfidentiality = id
        m_level = level
        m_description = description
    End Sub

#End Region

#Region "Methodes"

    Public Shared Function GetConfidentiality(ByVal ObjSession As DALSession, ByVal id As Long) As Confidentiality
        ' CType throws InvalidCastException if the factory returns an object that does not
        ' implement IConfidentialityDAL; the same holds for every DAL lookup in this class.
        Return CType(GEDEntite.DALFactory.GetDAL(ObjSession, "Confidentiality"), IConfidentialityDAL).FetchConfidentiality(id)
    End Function
    Public Shared Function GetConfidentialityByLevel(ByVal ObjSession As DALSession, ByVal Level As Integer) As Confidentiality
        Return CType(DALFactory.GetDAL(ObjSession, "Confidentiality"), IConfidentialityDAL).FetchConfidentialityByLevel(Level)
    End Function

    Public Shared Function ObtenirConfidentialityList(ByVal oSession As DALSession) As SortableBindingList(Of Confidentiality)
        Return GetDAL(oSession).FetchConfidentialityList()
    End Function

    Private Shared Function GetDAL(ByVal session As DALSession) As IConfidentialityDAL
        Return CType(GEDEntite.DALFactory.GetDAL(session, "Confidentiality"), IConfidentialityDAL)
    End Function


#End Region

#Region "Surcharge de méthodes"

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        CType(DALFactory.GetDAL(objSession, "Confidentiality"), IConfidentialityDAL).DeleteConfidentiality(Me.IDConfidentiality)
    End Sub
    Public Overrides Sub Save(ByVal objSession As DALSession)
        Dim dalConfidentiality As IConfidentialityDAL = CType(DALFactory.GetDAL(objSession, "Confidentiality"), IConfidentialityDAL)
        ' An id of 0 routes to InsertConfidentiality and any other value, negative ones included,
        ' routes to UpdateConfidentiality.
        If Me.IDConfidentiality = 0 Then
            dalConfidentiality.InsertConfidentiality(Me)
        Else
            dalConfidentiality.UpdateConfidentiality(Me)
        End If
    End Sub

#End Region

#Region "Implémentations de méthodes"
    'Utile pour les combobox
    Protected Overrides Sub Validate()

    End Sub

    ''' <summary>
    ''' Lists and combo boxes that call ToString show the description without the level prefix that
    ''' LevelDescription adds.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function

#End Region

#Region "Implements"

    ''' <summary>
    ''' Only suppresses finalization; the class holds nothing else to release.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
''' <summary>
''' List of confidentiality objects
''' </summary>
''' <remarks></remarks>
Public Class ConfidentialityList
    Inherits SortableBindingList(Of Confidentiality)

    Public Sub New()
    End Sub

End Class
