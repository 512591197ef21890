' Edits an in-memory thesaurus of Element entries, each a headword with a synonym list, and
' reports outcomes as FacadeStatus values. New words are trimmed and lower-cased, and matches use
' case-sensitive Equals. Synonym links are kept two-way: adding one creates or updates the
' synonym's own entry, renaming rewrites the word across all entries through RenommerTout, and
' deleting a headword scrubs it from every synonym list.
Imports GALMEZA.Weldarex.AlroTo.GED
Namespace Global.Thesaurus
  Public Module ThesaurusFacade

    Public Enum FacadeStatus
      Ok = 0
      AlreadyExists = 1
      NothingHappened = 2
      InvalidData = 3
    End Enum

    ''' <summary>
    ''' Example: " Chat " becomes "chat" and returns AlreadyExists if that headword exists;
    ''' otherwise the entry is appended without re-sorting the thesaurus.
    ''' </summary>
    Public Function AjoutMot(ByVal mot As String, ByRef thesaurus As ThesaurusData) As FacadeStatus
      mot = mot.Trim().ToLower()
      If thesaurus.Any(Function(e) e.Word.Equals(mot)) Then
        Return FacadeStatus.AlreadyExists
      Else
        Dim nouvelElement As New Element()
        nouvelElement.Word = mot
        thesaurus.Add(nouvelElement)
        Return FacadeStatus.Ok
      End If
    End Function

    Public Function AjoutSynonyme(ByVal element As Element, ByVal mot As String, ByRef thesaurus As ThesaurusData) As FacadeStatus
      mot = mot.Trim().ToLower()
      If IsNothing(element) Then
        Return FacadeStatus.InvalidData
      ElseIf element.Word.Equals(mot) Then
        Return FacadeStatus.AlreadyExists
      ElseIf element.Synonyms.Any(Function(s) s.Equals(mot)) Then
        Return FacadeStatus.AlreadyExists
      Else
        element.Synonyms.Add(mot)
        element.Synonyms = element.Synonyms.OrderBy(Function(e) e).ToList()
        ' Mirror the link: adding "félin" to "chat" gives félin's entry the synonym chat, or
        ' creates that entry and re-sorts the thesaurus by headword with culture-aware CompareTo.
        Dim elementMot As Element = thesaurus.FirstOrDefault(Function(e) e.Word.Equals(mot))
        If Not IsNothing(elementMot) Then
          elementMot.Synonyms.Add(element.Word)
          elementMot.Synonyms = elementMot.Synonyms.OrderBy(Function(s) s).ToList()
        Else
          elementMot = New Element()
          elementMot.Word = mot
          elementMot.Synonyms.Add(element.Word)
          thesaurus.Add(elementMot)
          thesaurus.Sort(Function(e1, e2) e1.Word.CompareTo(e2.Word))
        End If
        Return FacadeStatus.Ok
      End If
    End Function

    Public Function RenommerMot(ByVal source As Element, ByVal ancienMot As String, ByVal nouveauMot As String, ByRef thesaurus As ThesaurusData) As FacadeStatus
      ' Only the new word is normalized; ancienMot is compared as given, so it must match the
      ' stored lower-case form.
      nouveauMot = nouveauMot.Trim().ToLower()
      If ancienMot.Equals(nouveauMot) Then
        Return FacadeStatus.NothingHappened
      ElseIf String.IsNullOrWhiteSpace(nouveauMot) Then
        Return FacadeStatus.InvalidData
      Else
        If IsNothing(source) Then
          Return FacadeStatus.InvalidData
        Else
          ' Renaming a headword must not collide with any entry; renaming a synonym must not
          ' collide within source, nor with any entry when the synonym has its own entry.
          If source.Word.Equals(ancienMot) Then
            If thesaurus.Any(Function(e) e.Word.Equals(nouveauMot)) Then
              Return FacadeStatus.AlreadyExists
            End If
            ' Example: renaming headword "chat" to "matou" sets source.Word, then RenommerTout
            ' turns every other "chat", headword or synonym, into "matou", so back-links follow.
            source.Word = nouveauMot
            RenommerTout(ancienMot, nouveauMot, thesaurus)
          Else
            If source.Word.Equals(nouveauMot) OrElse source.Synonyms.Any(Function(s) s.Equals(nouveauMot)) OrElse (thesaurus.Any(Function(e) e.Word.Equals(nouveauMot)) AndAlso thesaurus.Any(Function(e) e.Word.Equals(ancienMot))) Then
              Return FacadeStatus.AlreadyExists
            End If
            ' IIf returns Object, hence CStr; only exact matches of ancienMot are swapped before
            ' the global rewrite.
            source.Synonyms = source.Synonyms.Select(Function(e) CStr(IIf(e.Equals(ancienMot), nouveauMot, e))).ToList()
            RenommerTout(ancienMot, nouveauMot, thesaurus)
          End If
          Return FacadeStatus.Ok
        End If
      End If
    End Function

    Private Sub RenommerTout(ByVal ancienMot As String, ByVal nouveauMot As String, ByVal thesaurus As ThesaurusData)
      nouveauMot = nouveauMot.ToLower().Trim()
      ' The lambda's returned value is unused; each entry is changed in place, headword and
      ' synonym list alike.
      thesaurus.ForEach(Function(e)
                          If e.Word = ancienMot Then
                            e.Word = nouveauMot
                          End If
                          e.Synonyms = e.Synonyms.Select(Function(s) CStr(IIf(s.Equals(ancienMot), nouveauMot, s))).ToList()
                          Return e
                        End Function)
    End Sub

    Public Function SupprimerMot(ByVal source As Element, ByVal mot As String, ByRef thesaurus As ThesaurusData) As FacadeStatus
      ' The entry is found again by source's headword, so source may be a detached copy; mot is
      ' not normalized and must match stored text.
      Dim elementTrouve As Element = thesaurus.FirstOrDefault(Function(e) e.Word.Equals(source.Word))
      If IsNothing(elementTrouve) Then
        Return FacadeStatus.InvalidData
      Else
        ' Deleting a headword drops its entry and every occurrence of it in all synonym lists.
        If elementTrouve.Word.Equals(mot) Then
          thesaurus.Remove(elementTrouve)
          thesaurus.ForEach(Function(e)
                              e.Synonyms.RemoveAll(Function(s) s.Equals(mot))
                              Return e
                            End Function)
        Else
          ' Deleting a synonym removes its first occurrence here and the back-link in its own
          ' entry, which stays; Ok is returned even when mot was absent.
          elementTrouve.Synonyms.Remove(mot)
          Dim elementMot As Element = thesaurus.FirstOrDefault(Function(e) e.Word.Equals(mot))
          If Not IsNothing(elementMot) Then
            Dim synonyme As String = elementMot.Synonyms.FirstOrDefault(Function(s) s.Equals(source.Word))
            If Not String.IsNullOrWhiteSpace(synonyme) Then
              elementMot.Synonyms.Remove(synonyme)
            End If
          End If
        End If
        Return FacadeStatus.Ok
      End If
    End Function

  End Module
End Namespace
