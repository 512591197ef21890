' Configuration contract: values addressed by group and key, read singly or per group, written by
' update or insert.
Namespace DAL
	Public Interface IConfigDAL

		Function ObtenirValeurParGroupeList(ByVal Groupe As String) As System.Collections.Generic.List(Of String)
		''' <summary>
		''' Returns each group entry as a string array rather than one string.
		''' </summary>
		Function ObtenirValeurParGroupeList2(ByVal Groupe As String) As System.Collections.Generic.List(Of String())
		Function ObtenirValeurParGroupeCle(ByVal Groupe As String, ByVal Cle As String) As String

        Sub MettreAJourGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String)
		Sub InsererGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String)

	End Interface
End Namespace
