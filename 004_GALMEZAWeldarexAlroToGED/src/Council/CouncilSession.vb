' Holds one council session's data: its member lists, officers, assembly type, resolution and
' minutes settings, and header and footer files for the minutes. It also builds a councillor list
' as text for a given list type. That builder reads the session's MembersListAbsent to mark each
' councillor absent or present. It then either joins names with commas or fills a placeholder
' template once per councillor.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Council
    Public Class CouncilSession
        Inherits BusinessEntity

#Region " Properties "


        Public Property Councillors As Commun.SortableBindingList(Of Council.Councillor)
        Public Property GeneralDirector As String = String.Empty
        Public Property Items As Commun.SortableBindingList(Of Council.CouncilSession_Item)
        Public Property ResolutionGenerate As Boolean
        ''' <summary>
        ''' Turns the ResolutionGenerate flag into the French words "Oui" or "Non" for report
        ''' output.
        ''' </summary>
        Public ReadOnly Property ResolutionGenerateReport As String
            Get
                If ResolutionGenerate = True Then
                    Return "Oui"
                Else
                    Return "Non"
                End If

            End Get
        End Property
        Public Property SessionPresident As String = String.Empty
        Public Property ResolutionGenerateDate As Nullable(Of Date)
        Public Property AssemblyType As CouncilSession_AssemblyType
        ''' <summary>
        ''' Gives an empty string instead of failing when no assembly type is set. Otherwise it
        ''' reads the type's Title.
        ''' </summary>
        Public ReadOnly Property AssemblyTypeTitle As String
            Get
                If AssemblyType Is Nothing Then
                    Return String.Empty
                Else
                    Return AssemblyType.Title
                End If

            End Get

        End Property
        ''' <summary>
        ''' Same null guard as AssemblyTypeTitle, but it reads the type's second title, Title2.
        ''' </summary>
        Public ReadOnly Property AssemblyTypeTitle2 As String
            Get
                If AssemblyType Is Nothing Then
                    Return String.Empty
                Else
                    Return AssemblyType.Title2
                End If

            End Get

        End Property

        Public Property CouncilSessionDate As Date?
        Public Property ScheduleId As Long
        Public Property ScheduleNameRpt As String
        Public Property AssemblyTypeId As Long
        Public Property AssemblyTypeTitleRpt As String
        Public Property CouncilId As Long
        Public Property CouncillorID As Long
        Public Property CouncillorNumber As String
        Public Property CouncillorName As String
        Public Property ScheduleDetailId As Long
        Public Property ResolutionNumber As String
        Public Property ProposedById As Long
        Public Property CNameProposedBy As String
        Public Property SupportedById As Long
        Public Property CNameSupportedBy As String
        Public Property NumberLine As String
        Public Property ItemText As String
        Public Property Notes As String
        Public Property Notes2 As String
        Public Property OrderNumber As Integer
        Public Property NoteType As Integer
        ''' <summary>
        ''' A new session starts with IsMayor set to True.
        ''' </summary>
        Public Property IsMayor As Boolean = True
        Public Property IsSubstituteMayor As Boolean

        Public Property GeneralDirectorAbsent As Boolean

        Public Property Clerk As String = String.Empty

        Public Property ClerkAbsent As Boolean
        Public Property AssistantClerk As String = String.Empty

        Public Property FirstNumPageMinutes As Long
        Public Property IdObjectMinutes As Long

        ''' <summary>
        ''' True only when IdObjectMinutes is greater than zero, so zero or a negative id counts as
        ''' no minutes generated.
        ''' </summary>
        Public ReadOnly Property MinutesGenerated As Boolean
            Get
                If IdObjectMinutes > 0 Then Return True
                Return False
            End Get
        End Property
        'Properties used to generate minutes
        Public Property MinutesHTML As String
        Public Property CouncilSessionCompleted As Boolean
        ''' <summary>
        ''' Header and footer each come as a group: an optional stream plus an id, a file name and a
        ''' unique name. Both streams start as Nothing.
        ''' </summary>
        Public Property MinutesHeaderInputStream As IO.Stream = Nothing
        Public Property MinutesHeaderID As Long
        Public Property MinutesHeaderNomFichier As String = String.Empty
        Public Property MinutesHeaderNomUnique As String = String.Empty
        Public Property MinutesFooterInputStream As IO.Stream = Nothing
        Public Property MinutesFooterID As Long
        Public Property MinutesFooterNomFichier As String = String.Empty
        Public Property MinutesFooterNomUnique As String = String.Empty
        Public Property OtherPresences As String = String.Empty
        Public Property OtherPresences2 As String = String.Empty
        Public Property ResolutionNumberStaticPart As String = String.Empty
        ''' <summary>
        ''' Both lists start empty rather than Nothing, so the IndexOf lookup in ListOfCouncillors
        ''' works on a fresh session.
        ''' </summary>
        Public Property MembersListPresent As New Commun.SortableBindingList(Of Council.Councillor)
        Public Property MembersListAbsent As New Commun.SortableBindingList(Of Council.Councillor)
        Public Property IdFolder As Long = 0
        Public Property FolderName As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property ScheduleGenerate As Boolean
        Public Property DateTimeMeeting As String = String.Empty
        Public Property DateTimeMeeting2 As String = String.Empty
        Public Property CouncilNumber As String = String.Empty
        ''' <summary>
        ''' A new session starts with UpdateDetailItems set to True.
        ''' </summary>
        Public Property UpdateDetailItems As Boolean = True
        Public Property ShowInCustomView As Boolean

#End Region

#Region " Methodes "


#End Region

        ''' <summary>
        ''' Builds the text list of councillors for one list type, using either a template or the
        ''' default comma style. When listCouncillors is Nothing, allMembersList is used instead. If
        ''' both are Nothing, reading Count fails.
        ''' </summary>
        Public ReadOnly Property ListOfCouncillors(type As Commun.Enums.MemberListType, listMembersFormat As String, listFields As List(Of String), listCouncillors As Commun.SortableBindingList(Of Council.Councillor), generateByDiary As Boolean, ByVal allMembersList As Commun.SortableBindingList(Of Council.Councillor), language As String, params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres) As String
            Get
                Dim result As String = String.Empty
                If listCouncillors Is Nothing Then
                    listCouncillors = allMembersList
                End If
                Dim councillorsCount As Integer = listCouncillors.Count
                Dim councillorIndex As Integer = 0
                For Each councillor In listCouncillors
                    councillorIndex += 1
                    Dim memberName As String = councillor.CouncillorName
                    Dim denomination As String = councillor.CouncillorDenomination
                    ' The second-language denomination is used only when the requested language
                    ' equals params.CSP_Language_2 and that text is not empty. Otherwise the
                    ' first-language value stays.
                    If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(councillor.CouncillorDenomination2) Then
                        denomination = councillor.CouncillorDenomination2
                    End If
                    Dim councillorFunctionTitle As String = councillor.CouncillorFunctionTitle
                    If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(councillor.CouncillorFunctionTitle2) Then
                        councillorFunctionTitle = councillor.CouncillorFunctionTitle2
                    End If
                    ' A councillor flagged President is left out only for the Councillor,
                    ' GeneralDirector and Clerk list types. Any other list type also includes
                    ' presidents.
                    If Not councillor.President OrElse (type <> MemberListType.Councillor AndAlso type <> MemberListType.GeneralDirector AndAlso type <> MemberListType.Clerk) Then
                        Dim absent As Boolean = False
                        ' Absence is decided only by whether IndexOf finds this councillor in the
                        ' session's MembersListAbsent. Membership in MembersListPresent is not
                        ' checked.
                        If MembersListAbsent.IndexOf(councillor) <> -1 Then
                            absent = True
                        End If


                        ' Default style with no template: entries are joined with ", ". A
                        ' denomination is prefixed unless generateByDiary is set or the
                        ' denomination is empty. For example, denomination "Mr" and name "Doe"
                        ' give "Mr Doe", and a second entry adds ", Ms Roe".
                        If String.IsNullOrEmpty(listMembersFormat) Then


                            If String.IsNullOrEmpty(result) Then
                                If generateByDiary OrElse String.IsNullOrEmpty(denomination) Then
                                    result = memberName

                                Else
                                    result = denomination & " " & memberName
                                End If
                            Else
                                If generateByDiary OrElse String.IsNullOrEmpty(denomination) Then
                                    result &= ", " & memberName
                                Else
                                    result &= ", " & denomination & " " & memberName
                                End If

                            End If
                            ' The absent or present label in parentheses is added only for the
                            ' Councillor list type and only when generateByDiary is off. It is
                            ' added after each entry.
                            If Not generateByDiary AndAlso type = MemberListType.Councillor Then
                                If absent Then
                                    result &= " (" & My.Resources.CouncilSession.CouncillorAbsent.ToString & ")"
                                Else
                                    result &= " (" & My.Resources.CouncilSession.CouncillorPresent.ToString & ")"
                                End If
                            End If
                        Else

                            ' Template style: each councillor gets a fresh copy of the template,
                            ' and every token from listFields found in it is replaced. The filled
                            ' copy is appended with no separator added, so the template must carry
                            ' its own comma or {newline}.
                            Dim fCouncillorFormat As String = listMembersFormat
                            For Each field In listFields
                                ' The check ignores case, but Replace uses the exact casing of the
                                ' listFields entry. A token written in the template with different
                                ' casing passes this check yet stays in the text.
                                If fCouncillorFormat.ToLower.Contains(field.ToLower) Then
                                    ' Tokens in listFields that match none of these cases are left
                                    ' in the text as they are.
                                    Select Case field.ToLower
                                        Case "{nom}", "{name}"
                                            fCouncillorFormat = fCouncillorFormat.Replace(field, memberName)

                                        ' An empty denomination replaces the token with nothing,
                                        ' so spaces written around the token in the template
                                        ' remain.
                                        Case "{appellation}", "{designation}"
                                            If Not String.IsNullOrEmpty(denomination) Then
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, denomination)
                                            Else
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, "")
                                            End If


                                        Case "{titrefonction}", "{titlefunction}"
                                            If Not String.IsNullOrEmpty(councillorFunctionTitle) Then
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, councillorFunctionTitle)
                                            Else
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, "")
                                            End If


                                        ' Uses the same resource labels as the default style,
                                        ' chosen by the absence found above.
                                        Case "{absentoupresent}", "{absentorpresent}"
                                            If absent Then
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, My.Resources.CouncilSession.CouncillorAbsent.ToString)
                                            Else
                                                fCouncillorFormat = fCouncillorFormat.Replace(field, My.Resources.CouncilSession.CouncillorPresent.ToString)
                                            End If


                                        Case "{retourligne}", "{newline}"
                                            fCouncillorFormat = fCouncillorFormat.Replace(field, Environment.NewLine)

                                    End Select
                                End If

                            Next

                            result &= fCouncillorFormat

                        End If

                        ' Trimming happens only when the councillor being listed is the last one
                        ' in the list. If the last one is a skipped president, nothing is trimmed.
                        ' Steps run in order: one trailing newline, then one space, then one
                        ' comma. For example, template "{name}, {newline}" ends as "Doe, " plus
                        ' newline, then "Doe, ", then "Doe,", then "Doe".
                        If councillorsCount = councillorIndex Then
                            If result.EndsWith(Environment.NewLine) Then
                                result = result.Remove(result.LastIndexOf(Environment.NewLine))
                            End If
                            If result.EndsWith(" ") Then
                                result = result.Remove(result.LastIndexOf(" "))
                            End If
                            If result.EndsWith(",") Then
                                result = result.Remove(result.LastIndexOf(","))
                            End If
                        End If
                    End If
                Next


                ' Returns an empty string when the list is empty or every councillor was skipped.
                Return result
            End Get
        End Property

    End Class
End Namespace
