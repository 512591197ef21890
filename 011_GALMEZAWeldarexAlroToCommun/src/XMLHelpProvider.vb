Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Collections

''' <summary>
''' Maps "lang_id" keys to topics and keeps one default topic per language.
''' </summary>
Public Class XMLHelpProvider
	Implements IHelpProvider

	Dim m_defaultTopics As Hashtable = New Hashtable
	Dim m_topics As Hashtable = New Hashtable

	Public Sub New()

	End Sub

	Public Function GetHelpTopic(ByVal topicId As String, ByVal lang As String) As HelpTopic _
		Implements IHelpProvider.GetHelpTopic

		'chained composite id: lang + "_" + id
		Dim chainedId As String = lang + "_" + topicId

		' The key is the language, an underscore, then the id. For example, lang "en" with id
		' "save" looks up "en_save". An unknown id falls back to the language default.
		If (m_topics.ContainsKey(chainedId)) Then
			Return CType(m_topics(chainedId), HelpTopic)
		Else
			' Returns Nothing when the language has no default topic.
			Return CType(m_defaultTopics(lang), HelpTopic)
		End If
	End Function

	Public Sub Initialize(ByVal path As String)
		' Any failure, such as a missing attribute or a duplicate key passed to Add, ends loading
		' without rethrowing; topics added before it stay.
		Try
			' Load XML file
			Dim doc As XmlDocument = New XmlDocument()
			' Keeps the load from fetching external DTDs or entities referenced by the file.
			doc.XmlResolver = Nothing
			doc.Load(path)

			' Iterate all help topics groups
			Dim helpTopicsNodes As XmlNodeList = doc.SelectNodes("/help/help-topics")
			For Each helpTopicsNode As XmlNode In helpTopicsNodes

				' get the current language and default id
				Dim lang As String = helpTopicsNode.Attributes.GetNamedItem("lang").Value
				Dim defaultTopicId As String = helpTopicsNode.Attributes.GetNamedItem("default").Value

				'iterate help-topic nodes
				For Each helpTopicNode As XmlNode In helpTopicsNode.ChildNodes

					' build help topic
					Dim id As String = helpTopicNode.Attributes.GetNamedItem("id").Value
					' Children are read by position, first the url and then the
					' description; a comment node placed before them shifts both.
					Dim url As String = helpTopicNode.ChildNodes.Item(0).InnerText
					Dim desc As String = helpTopicNode.ChildNodes.Item(1).InnerText
					Dim helpTopic As HelpTopic = New HelpTopic(id, desc, url)

					'chained composite id: lang + "_" + id
					Dim chainedId As String = lang + "_" + id

					'add to hashtable
					Me.m_topics.Add(chainedId, helpTopic)
					If (id = defaultTopicId) Then
						'set as default
						Me.m_defaultTopics.Add(lang, helpTopic)
					End If
				Next

			Next

		Catch e As System.Exception
		End Try
	End Sub
End Class
