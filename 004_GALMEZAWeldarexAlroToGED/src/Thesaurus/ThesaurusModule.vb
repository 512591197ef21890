Option Strict Off
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.IO
Imports System.Xml.Serialization
Imports System.Linq
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text
Imports System.Text.RegularExpressions
Imports Telerik.Web.UI
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web

Namespace Global.Thesaurus

    Public Module ThesaurusModule

        ''' <summary>
        ''' Récupère le chemin du fichier thésaurus
        ''' </summary>
        Public Function GetThesaurusFilePath() As String
            Return HttpContext.Current.Server.MapPath("~/") + System.Configuration.ConfigurationManager.AppSettings("ThesaurusFile")
        End Function
        ''' <summary>
        ''' Créer un thesaurus à partir d'un fichier xml
        ''' </summary>
        ''' <param name="file_path">Chemin d'accès du fichier</param>
        Public Function Importer(Optional ByVal file_path As String = Nothing) As ThesaurusData
            If String.IsNullOrEmpty(file_path) Then
                file_path = GetThesaurusFilePath()
            End If
            Dim xSerializer As XmlSerializer = New XmlSerializer(GetType(ThesaurusData))
            Dim reader As StreamReader = Nothing
            Try
                Dim thesaurus As ThesaurusData
                ' A missing file gives an empty thesaurus, not Nothing. Only a read or
                ' deserialization error returns Nothing, and callers must check for it.
                If Not File.Exists(file_path) Then
                    thesaurus = New ThesaurusData
                Else
                    reader = New StreamReader(file_path)
                    thesaurus = xSerializer.Deserialize(reader)
                End If

                Return thesaurus
            Catch ex As Exception
                Return Nothing
            Finally
                If Not IsNothing(reader) Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Créer un thesaurus à partir d'un fichier xml
        ''' </summary>
        ''' <param name="file_stream">Flux du fichier</param>
        Public Function ImporterFileStream(file_stream As Stream) As ThesaurusData
            Dim xSerializer As XmlSerializer = New XmlSerializer(GetType(ThesaurusData))
            Dim thesaurus As ThesaurusData
            Dim reader As StreamReader = Nothing
            Try
                ' Closing this reader in Finally also closes the stream passed in, so the caller
                ' cannot read it again.
                reader = New StreamReader(file_stream)
                thesaurus = xSerializer.Deserialize(reader)
                Return thesaurus
            Catch ex As Exception
                Return Nothing
            Finally
                If Not IsNothing(reader) Then
                    reader.Close()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Nettoie un thesaurus en remplacant les mots par leur équivalent en minuscule.
        ''' De plus, si un mot n'a pas de synonymes il est supprimé. Un synonyme ne doit pas être vide.
        ''' Tous les objets Element sans valeur seront supprimés
        ''' </summary>
        ''' <param name="thesaurus">Thésaurus à nettoyer</param>
        Public Sub ValidateThesaurus(ByRef thesaurus As ThesaurusData)

            ' List.ForEach takes an Action, so the returned e is discarded. All changes must be
            ' made on the element in place.
            thesaurus.RemoveAll(Function(e As Element) IsNothing(e) OrElse String.IsNullOrWhiteSpace(e.Word))
            thesaurus.ForEach(Function(e As Element)
                                  e.Word = e.Word.ToLower
                                  ' Null synonyms survive the ?. call as Nothing and sort first.
                                  ' They are removed only by the blank filter below, after
                                  ' Distinct has run.
                                  e.Synonyms = e.Synonyms.Select(Function(s) s?.ToLower()).Distinct().OrderBy(Function(o) o).ToList()
                                  Return e
                              End Function)
            ' CompareTo is culture-sensitive, so words are ordered by the current culture and not
            ' by ordinal code points.
            thesaurus.Sort(Function(e1, e2) e1.Word.CompareTo(e2.Word))
            thesaurus.ForEach(Function(e As Element)
                                  e.Synonyms = e.Synonyms.FindAll(Function(s) Not String.IsNullOrWhiteSpace(s))
                                  Return e
                              End Function)
            thesaurus.RemoveAll(Function(e As Element) IsNothing(e) OrElse String.IsNullOrWhiteSpace(e.Word))
        End Sub
        ''' <summary>
        ''' Récupère le dossier temporaire d'upload des fichiers thesaurus
        ''' </summary>
        Private Function GetUploadFolder() As String
            Return IO.Path.GetDirectoryName(GetThesaurusFilePath()) + "\temp"
        End Function


        ''' <summary>
        ''' Upload un fichier
        ''' </summary>
        ''' <param name="file">Fichier à uploader</param>
        ''' <param name="overwrite">Ecrasement ou complément du dictionnaire</param>
        ''' <returns>Retourne une chaîne vide si tout s'est bien passé. Sinon retourne le message d'erreur</returns>
        Public Function Upload(ByVal file As UploadedFile, Optional overwrite As Boolean = False) As String
            Try
                If overwrite Then
                    If Not UploadReplaceAll(file.InputStream) Then
                        Return "ERROR"
                    End If
                Else
                    If Not UploadComplementary(file.InputStream) Then
                        Return "ERROR"
                    End If
                End If
                Try
                    ' A failed delete is ignored, so an import that succeeded still reports
                    ' success.
                    IO.File.Delete(IO.Path.Combine(GetUploadFolder(), IO.Path.GetFileName(file.FileName)))
                Catch e As Exception
                End Try
                ' An empty string means success. The helpers return "ERROR" after logging the
                ' cause.
                Return ""
            Catch ex As Exception
                Return "Erreur: " + ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Copie un objet en profondeur sans lien par référence.
        ''' </summary>
        ''' <typeparam name="T">Type de l'objet à copier</typeparam>
        ''' <param name="Obj">Objet à copier</param>
        ''' <returns>Retourne une copie parfaite</returns>
        Public Function DeepCopy(Of T)(ByVal Obj As T) As T
            ' For a type not marked serializable, the default of T is returned instead of a copy.
            If (Not (Obj.GetType().IsSerializable)) Then
                Return Nothing
            End If

            Using ms As New MemoryStream()
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(ms, Obj)
                ' Rewind so that Deserialize reads back what Serialize just wrote.
                ms.Position = 0
                Return CType(formatter.Deserialize(ms), T)
            End Using
        End Function

        ''' <summary>
        ''' Ajoute seulement les éléments non existant  (unicité de la liste)
        ''' </summary>
        ''' <typeparam name="T">Type de la liste à ajouter</typeparam>
        ''' <param name="Obj">Objet auquel ajouter les éléments de la deuxième liste</param>
        ''' <param name="listToAdd">Objet à ajouter</param>
        Public Function AddRangeDistinct(Of T)(ByVal Obj As List(Of T), ByVal listToAdd As List(Of T)) As List(Of T)
            ' Each candidate is checked against the whole target list with Equals, so the cost
            ' grows with the product of both sizes.
            Obj.AddRange(listToAdd.Where(Function(e) Not Obj.Any(Function(x) x.Equals(e))))
            Return Obj
        End Function
        Private Function UploadReplaceAll(file_stream As IO.Stream) As Boolean
            Try
                ' An unreadable stream gives Nothing. The call on it then throws and lands in the
                ' Catch, so the failure is logged and False is returned.
                If Not ImporterFileStream(file_stream).Sauver("") Then
                    Throw New Exception("Sauvegarde échouée")
                Else
                    Return True
                End If
            Catch ex As Exception
                LoggingManager.GetLogger.Error("Impossible de mettre à jour le Thésaurus (" + ex.Message + ")")
                Return False
            End Try
        End Function
        Private Function UploadComplementary(file_stream As IO.Stream) As Boolean
            Try
                Dim dico_complementary As ThesaurusData = Importer()
                ' This is a separate copy of the same file. The duplicate check below compares
                ' only against words already in the file, not against entries appended during the
                ' same AddRange.
                Dim dico_original As ThesaurusData = Importer()
                Dim complement_to_add As ThesaurusData = ImporterFileStream(file_stream)

                'Pour éviter les doublons
                dico_complementary.AddRange(complement_to_add.Where(Function(mot) (Not dico_original.Any(Function(w) w.Word.Equals(mot.Word)))).Select(Function(mot) mot))
                dico_complementary.ForEach(Function(e)
                                               Dim searched As Element = complement_to_add.Find(Function(f) f.Word.Equals(e.Word))
                                               If (Not IsNothing(searched)) Then
                                                   ' Existing synonyms are kept in order. New ones are
                                                   ' appended only when no exact, case-sensitive match
                                                   ' is already there.
                                                   e.Synonyms.AddRange(searched.Synonyms.Where(Function(nw) Not e.Synonyms.Any(Function(s) s.Equals(nw))).Select(Function(nw) nw))
                                               End If
                                               Return e
                                           End Function)
                If Not dico_complementary.Sauver("") Then
                    Throw New Exception("Sauvegarde échouée")
                End If
                Return True
            Catch ex As Exception
                LoggingManager.GetLogger.Error("Impossible de mettre à jour le Thésaurus (" + ex.Message + ")")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Méthode utilitaire
        ''' Enlève les caractères spéciaux (accents)
        ''' </summary>
        ''' <param name="str"></param>
        Public Function RemoveDiacritics(ByVal str As String) As String
            Return Encoding.ASCII.GetString(Encoding.GetEncoding(1251).GetBytes(str))
        End Function

        ''' <summary>
        ''' Recherche le(s) synonyme(s) d'un mot. Utilise les expression régulières
        ''' </summary>
        ''' <param name="word">Mot(s) à rechercher. Peut contenir des wildcards (* ou ?)</param>
        ''' <returns>Retourne les synonymes.</returns>
        Public Function GetSynonyms(word As String) As List(Of String)

            Dim thesaurus As ThesaurusData = Importer()
            If IsNothing(thesaurus) Then
                Return New List(Of String)
            End If
            Dim search_results As New List(Of Element)
            If word.Contains("*") Or word.Contains("?") Then
                'Ici on a une recherche avec un wildcard
                Dim reg As Regex = New Regex("^" + Regex.Escape(word).Replace("\*", ".+").Replace("\?", ".") + "$")
                search_results = thesaurus.FindAll(Function(w) reg.IsMatch(w.Word) Or w.Synonyms.Any(Function(s) reg.IsMatch(s))).ToList()
                Dim found_words As List(Of String) = search_results.Select(Function(e) e.Word).ToList
                found_words.AddRange(search_results.SelectMany(Function(list) list.Synonyms, Function(list, syns) syns))
                ' GroupBy keeps groups in order of first appearance, so this removes duplicates
                ' while keeping the order of first occurrence.
                Return found_words.GroupBy(Function(s) s).Select(Function(s) s.FirstOrDefault).ToList
            Else
                Dim all_words As List(Of String) = thesaurus.Where(Function(w) word.Equals(w.Word) Or w.Synonyms.Contains(word)).Select(Function(w) w.AllWords).SelectMany(Function(x) x).ToList()
                thesaurus = Nothing
                Return all_words.GroupBy(Function(e) e).Select(Function(e) e.FirstOrDefault).ToList
            End If

        End Function


        ''' <summary>
        ''' Construit le thesaurus t'égal à sourceThesaurus. Il devient bidirectionnel
        ''' </summary>
        ''' <param name="path">Chemin vers le fichier XML à bidirectionnaliser</param>
        ''' <remarks>Un fichier XML ne peut pas être lu et sauvegardé simultanément,
        ''' DONC LE FICHIER EST LU ENTIEREMENT AVANT D'ETRE ECRIT</remarks>
        Public Function BidirectionFromSaved(Optional path As String = "") As ThesaurusData

            Dim read_thesaurus As ThesaurusData = Importer(path)
            ' This is a second, separate load, so merging into it never changes read_thesaurus
            ' while that one is being walked to build to_add.
            Dim bidirectional_thesaurus As ThesaurusData = Importer(path)
            Dim to_add As New ThesaurusData()
            'Construction du thesaurus temporaire
            read_thesaurus.ForEach(Function(e)
                                       e.Synonyms?.ForEach(Function(s)
                                                               Dim new_element = New Element With {.Word = s,
                                                                                                   .Synonyms = e.Synonyms.ToList()
                                                               }
                                                               ' For "voiture" with synonyms [auto, véhicule], this
                                                               ' yields "auto" → [véhicule, voiture] and "véhicule"
                                                               ' → [auto, voiture]. The list is copied with ToList,
                                                               ' so the source element's synonyms stay unchanged.
                                                               new_element.Synonyms.Add(e.Word)
                                                               ' Remove drops only the first occurrence of the word
                                                               ' itself, so a word never lists itself once the
                                                               ' source list has no duplicates.
                                                               new_element.Synonyms.Remove(s)
                                                               to_add.Add(new_element)
                                                               Return s
                                                           End Function
                                              )
                                       Return e
                                   End Function)

            'Tout ce qui n'existe pas doit être créé
            bidirectional_thesaurus.ForEach(Function(e)
                                                Dim searches As List(Of Element) = to_add.Where(Function(search) search.Word.Equals(e.Word)).ToList()
                                                searches.ForEach(Function(searched)
                                                                     Return AddRangeDistinct(e.Synonyms, searched.Synonyms)
                                                                 End Function)
                                                Return e
                                            End Function)

            AddRangeDistinct(bidirectional_thesaurus, to_add.Where(Function(e) IsNothing(bidirectional_thesaurus.FirstOrDefault(Function(search) search.Word.Equals(e.Word)))).ToList())
            Return bidirectional_thesaurus
        End Function
    End Module

End Namespace
