''' <summary>
''' LangueList is a sortable binding list of Langue items, each pairing a display text with a
''' culture code. GetListe fills one with the two supported cultures, taking each display text from
''' resources through GetLangage, which rejects any other culture.
''' </summary>
Public Class LangueList
    Inherits SortableBindingList(Of Langue)
End Class

Public Class Langue
    Private _Langage As String = String.Empty
    Private _Culture As String = String.Empty

    Public Property Langage As String
        Get
            Return _Langage
        End Get
        Set(ByVal value As String)
            _Langage = value
        End Set
    End Property
    Public Property Culture As String
        Get
            Return _Culture
        End Get
        Set(ByVal value As String)
            _Culture = value
        End Set
    End Property

    Sub New(ByVal text As String, ByVal culture As String)
        Me.Langage = text
        Me.Culture = culture
    End Sub

    Public Shared Function GetListe() As LangueList
        Dim newliste As New LangueList()

        ' French-Canadian is added first, so it is the first entry in the returned list.
        newliste.Add(New Langue(GetLangage("Fr-CA"), "Fr-CA"))

        newliste.Add(New Langue(GetLangage("En-US"), "En-US"))

        Return newliste
    End Function

    Public Shared Function GetLangage(ByVal culture As String) As String
        Dim cultureAffiche As String = String.Empty
        ' The comparison uses lowercased text, so "FR-CA" and "fr-ca" both match; a Nothing
        ' culture fails at ToLower before any branch is reached.
        If culture.ToLower() = "fr-ca" Then
            cultureAffiche = My.Resources.Langue.FrCA
        ElseIf culture.ToLower() = "en-us" Then
            cultureAffiche = My.Resources.Langue.EnUS
        Else
            Throw New ArgumentException("Culture non supportée")
        End If
        Return cultureAffiche
    End Function
End Class
