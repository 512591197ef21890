Imports Antlr.StringTemplate
Imports System.Text

''' <summary>
''' Permet la gestion des templates.
''' </summary>
Public Class PGTemplate
#Region "Champs"
    ''' <summary>
    ''' Répertoire contenant les fichiers templates
    ''' </summary>
    Private Shared m_repertoire As String = String.Empty
    ''' <summary>
    ''' L'objet template chargé
    ''' </summary>
    Private m_template As Antlr.StringTemplate.StringTemplate
    ''' <summary>
    ''' Le fichier fichier template
    ''' </summary>
    Private m_fichierTemplate As String
    ''' <summary>
    ''' Le groupe de template
    ''' </summary>
    Private m_grp As Antlr.StringTemplate.StringTemplateGroup
    ''' <summary>
    ''' Le logger
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Constructeur par défaut désactivé
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Charge le template demandé depuis le répertoire fourni à InitialiseRepertoire.
    ''' </summary>
    ''' <param name="nomTemplate">Le nom du template.</param>
    Public Sub New(ByVal nomTemplate As String)
        ' The group reads the directory when it is built, so InitialiseRepertoire must run
        ' first. Later calls to it don't affect this instance.
        m_grp = New StringTemplateGroup("GrpInterne", m_repertoire)
        ChargeTemplateInterne(nomTemplate)
    End Sub

#End Region

#Region "Méthodes statiques"

    ''' <summary>
    ''' Initialise le repertoire dans lequel se trouvent les fichiers templates
    ''' </summary>
    Public Shared Sub InitialiseRepertoire(ByVal repertoire As String)
        ' Shared by every PGTemplate. Only instances constructed after this call use the new
        ' directory.
        m_repertoire = repertoire
    End Sub

#End Region

#Region "Méthodes publiques"
    ''' <summary>
    ''' On peut charger un template interne
    ''' </summary>
    Public Sub ChargeTemplateInterne(ByVal nomTemplate As String)
        ' A lookup failure is logged and rethrown as GEDException. The message names the
        ' directory and the template, and the original exception is kept as inner.
        Try
            m_template = m_grp.GetInstanceOf(nomTemplate)
        Catch ex As Exception
            Dim sb As New StringBuilder
            sb.AppendLine("Fichier Template demandé non retrouvé.")
            sb.Append("Répertoire:")
            sb.AppendLine(m_repertoire)
            sb.Append("Nom fichier:")
            sb.AppendLine(nomTemplate)
            m_logger.Error(sb.ToString, ex)
            Throw New GEDException(sb.ToString, ex)
        End Try
        ' Set only after a successful load, so on failure both the name and the previously
        ' loaded template are kept.
        m_fichierTemplate = nomTemplate
    End Sub
    ''' <summary>
    ''' On peut changer la valeur d'un attribut d'un template interne chargé
    ''' </summary>
    Public Sub RemplaceAttribut(ByVal nomAttribut As String, ByVal valeurAttribut As String)
        ' Applies to the currently loaded template. Loading another one with
        ' ChargeTemplateInterne starts from a fresh instance without these values.
        m_template.RemoveAttribute(nomAttribut)
        m_template.SetAttribute(nomAttribut, valeurAttribut)
    End Sub
    ''' <summary>
    ''' Retourne le contenu du template
    ''' </summary>
    Public Overrides Function ToString() As String
        ' The public constructor either loads a template or throws, so m_template is set for
        ' any instance reaching here. The output reflects the attributes set so far.
        Return m_template.ToString
    End Function

#End Region

End Class

''' <summary>
''' Comparateur pour trier la liste
''' </summary>
''' <typeparam name="T"></typeparam> 
''' <remarks></remarks>
Public Class PropertyComparer(Of T)
    Implements IComparer(Of T)
    ''' <summary>
    ''' Both initial lists are replaced by the constructor's arguments, which are held by
    ''' reference, not copied.
    ''' </summary>
    Private _properties As New List(Of System.ComponentModel.PropertyDescriptor)
    Private _directions As New List(Of Integer)
    ''' <summary>
    ''' direction needs one entry per property, in the same order. 0 sorts ascending; any other
    ''' value sorts descending.
    ''' </summary>
    Public Sub New(ByVal prop As List(Of System.ComponentModel.PropertyDescriptor), ByVal direction As List(Of Integer))
        _properties = prop
        _directions = direction
    End Sub

    Public Function Compare(ByVal xWord As T, ByVal yWord As T) As Integer Implements IComparer(Of T).Compare
        Dim value As Integer
        Dim i As Integer
        ' Properties are compared in list order, and the first non-zero result decides. With
        ' Nom then Date, two items with equal Nom are ordered by Date. An empty list returns
        ' 0.
        For Each item In _properties
            Dim xValue As Object = GetPropertyValue(xWord, item.Name)
            Dim yValue As Object = GetPropertyValue(yWord, item.Name)
            If _directions(i) = 0 Then
                ' Sort ascending
                value = CompareAscending(xValue, yValue)
            Else
                ' Sort descending
                value = CompareDescending(xValue, yValue)
            End If

            If value <> 0 Then
                Exit For
            End If
            ' Keeps i aligned with the current property so it indexes the matching direction.
            i += 1
        Next
        Return value
    End Function

    Public Overloads Function Equals(ByVal xWord As T, ByVal yWord As T) As Boolean
        Return xWord.Equals(yWord)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As T) As Integer
        Return obj.GetHashCode()
    End Function

    Private Function CompareAscending(ByVal xValue As Object, ByVal yValue As Object) As Integer
        Dim result As Integer
        ' Only xValue's type is tested. A non-comparable x falls through to Equals, then to
        ' ToString ordering.
        If TypeOf xValue Is IComparable Then
            ' If values implement IComparer
            result = CType(xValue, IComparable).CompareTo(yValue)
        ElseIf xValue Is Nothing Then
            ' If Nothing, put at start
            If yValue Is Nothing Then
                result = 0
            Else
                ' Nothing sorts before any value when ascending, and therefore after every
                ' value when descending.
                result = -1
            End If
        ElseIf xValue.Equals(yValue) Then
            ' If the same, don't waste any more time in comparison
            result = 0
        Else
            ' If values don't implement IComparer, use default comparison
            result = xValue.ToString().CompareTo(yValue.ToString())
        End If

        Return result
    End Function

    Private Function CompareDescending(ByVal xValue As Object, ByVal yValue As Object) As Integer
        ' Negating reverses the order: -1 becomes 1, and 0 stays 0.
        Return CompareAscending(xValue, yValue) * -1
    End Function

    Private Function GetPropertyValue(ByVal value As T, ByVal prop As String) As Object
        ' Looks the property up by name on each item's runtime type, not on T.
        Return value.GetType().GetProperty(prop).GetValue(value, Nothing)
    End Function
End Class
