' Holds a thesaurus as a list of words and their synonyms and writes it to disk as XML. Each
' Element shows its word and synonyms to XmlSerializer only through quoted-string surrogate
' properties. ThesaurusData passes itself to ValidateThesaurus, serializes, then saves the file,
' by default at GetThesaurusFilePath. Lookups compare the sorted word sets of two elements.
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.Xml.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Global.Thesaurus
    <XmlRoot("Item")>
    <XmlType("Item")>
    Public Class Element
        Implements IEquatable(Of Element)

        <XmlIgnore()>
        Public Property Synonyms As New List(Of String)
        <XmlIgnore()>
        Public Property Word As String

        <XmlElement(ElementName:="Name")>
        Public Property WordSurrogate As String
            Get
                ' The word is wrapped in double quotes, so a Word of abc is written as "abc".
                Return """" & Word & """"
            End Get
            Set(value As String)
                ' Removing every quote undoes the getter, so a saved file loads back the same
                ' Word.
                Word = value.Replace("""", "")
            End Set
        End Property

        <XmlElement(ElementName:="Synonyms")>
        Public Property SynonymsSurrogate As String
            Get
                ' The word comes first, then each synonym, each quoted and followed by a space;
                ' Trim drops the last space. For example, Word a with synonyms b and c gives "a"
                ' "b" "c".
                Dim result As String = """" & Word & """ "
                For Each item As String In Synonyms
                    result &= """" & item & """ "
                Next
                Return result.Trim()
            End Get
            Set(value As String)
                Dim arr As String() = value.Split(""""c)
                ' Splitting on quotes leaves blank separators; only fragments that are not blank
                ' after trimming survive.
                arr = (From s In arr Where s.Trim.Length > 0 Select s.Replace("""", "").Trim()).ToArray
                ' The getter writes the word into this list, so it is removed here. This works
                ' only if Word is already set, as it is when the Name element is read before
                ' Synonyms.
                arr = arr.Where(Function(s) s <> Word).ToArray

                ' The parsed list replaces the current synonyms instead of being added to them.
                Synonyms.Clear()
                Synonyms.AddRange(arr)
            End Set
        End Property

        <XmlIgnore()>
        Public ReadOnly Property AllWords As List(Of String)
            Get
                Dim l As New List(Of String)
                l.AddRange(Synonyms)
                l.Add(Word)
                ' The list is sorted so SearchElement can compare words in any order.
                Return l.OrderBy(Function(e) e).ToList()
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Create a thesaurus element based on another one. The synonyms are copied.
        ''' </summary>
        ''' <param name="elem">Element to copy</param>
        Public Sub New(elem As Element)
            ' A Nothing argument gives an empty element.
            If Not IsNothing(elem) Then
                Word = elem.Word
                Synonyms.AddRange(elem.Synonyms)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Word
        End Function

        Public Overloads Function Equals(other As Element) As Boolean Implements IEquatable(Of Element).Equals
            ' Only Word is compared; synonyms play no part in equality.
            Return Word.Equals(other.Word)
        End Function
    End Class

    <XmlRoot("dtSearchUserThesaurus")>
    Public Class ThesaurusData
        Inherits List(Of Element)

        Public Overridable Function Sauver(Optional path As String = "") As Boolean
            Dim writer As IO.StreamWriter = Nothing
            If String.IsNullOrWhiteSpace(path) Then
                path = GetThesaurusFilePath()
            End If

            Dim isSuccess As Boolean = False
            Try
                ' The XML is built in memory first, so the file is written only once serialization
                ' has succeeded.
                Dim buffer As New IO.MemoryStream()
                writer = New IO.StreamWriter(buffer)
                Dim namespaces As XmlSerializerNamespaces

                ValidateThesaurus(Me)

                Dim Serialiser As New XmlSerializer(GetType(ThesaurusData))
                namespaces = New XmlSerializerNamespaces()
                ' An empty prefix and namespace keep the xmlns declarations off the root element.
                namespaces.Add(String.Empty, String.Empty)
                Serialiser.Serialize(writer, Me, namespaces)
                writer.Flush()
                IO.File.WriteAllBytes(path, buffer.ToArray())

                isSuccess = True

            Catch ex As Exception
                ' On failure the error is logged and the method returns False.
                LoggingManager.GetLogger.Error("Impossible de sauver le fichier thésaurus (path: " & path & ", ex: " & ex.Message & ")")

            Finally
                If Not IsNothing(writer) Then
                    writer.Close()
                End If

            End Try

            Return isSuccess
        End Function

        Public Function SearchElement(elemFromView As Element) As Element
            Dim wordsFromView As List(Of String) = elemFromView.AllWords
            ' Both lists are sorted, so view words b, a become [a, b] and match an element whose
            ' words are a and b, duplicates included.
            Return Me.FirstOrDefault(Function(elem) elem.AllWords.SequenceEqual(wordsFromView))
        End Function

        Public Sub SortElements()
            ' String.CompareTo compares by the current culture.
            Me.Sort(Function(e1, e2) e1.Word.CompareTo(e2.Word))
        End Sub

        Public Sub SortElementsAndSynonyms()
            SortElements()
            ' The lambda's return value is discarded; each synonym list is sorted in place.
            Me.ForEach(Function(e)
                           ' Les synonymes
                           e.Synonyms.Sort(Function(s1, s2) s1.CompareTo(s2))

                           Return e
                       End Function)
        End Sub
    End Class

End Namespace
