Imports System.DirectoryServices
Imports System.Collections.Generic

Namespace ADUserAuthentication
    Partial Public Class ADGroupDataProvider
        Inherits ADDataProvider

        ''' <summary>
        ''' Shared by all instances and also passed to the user provider, so its messages go to the
        ''' same log.
        ''' </summary>
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

#Region "Attributes"
        Private _userdataprovider As ADUserDataProvider

        ' Names of the groups being resolved by the current lookup, so that a group reached again
        ' through nested membership is not resolved a second time.
        Private _parentLookupNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _memberLookupNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#End Region


#Region "Properties"

        ''' <summary>
        ''' Default filter Property to reach all AD group objects.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared _getallgroupfilter As String = "(objectClass=*)"

        ''' <summary>
        ''' Gets or sets the filter to group all groups from the AD;
        '''
        ''' Declare a default value by set a value in the Customizer
        ''' for "Parametres AD", "Groupes", "Filtre de recherche pour rechercher tous les groupes".
        '''
        ''' </summary>
        ''' <value>The filter.</value>
        ''' <remarks></remarks>
        Public Shared Property GetAllGroupFilter() As String
            Get
                Return _getallgroupfilter
            End Get
            Set(ByVal value As String)
                _getallgroupfilter = value
            End Set
        End Property

        ''' <summary>
        ''' Default filter Property to reach one AD group object with his name.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared _getbygroupnamefilter As String = "(objectClass=*)"


        ''' <summary>
        ''' Gets or sets the filter to group all groups from the AD;
        '''
        ''' Declare a default value by set a value in the Customizer
        ''' for "Parametres AD", "Groupes", "Filtre de recherche pour rechercher un groupe par le nom".
        '''
        ''' </summary>
        ''' <value>The filter.</value>
        ''' <remarks></remarks>
        Public Shared Property GetByGroupNameFilter() As String
            Get
                Return _getbygroupnamefilter
            End Get
            Set(ByVal value As String)
                _getbygroupnamefilter = value
            End Set
        End Property

        ''' <summary>
        ''' Default view name Property for AD group object, static.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared _nameproperty As String = "cn"

        ''' <summary>
        ''' Gets or sets the view name Property for AD group object, static.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>cn</remarks>
        Public Shared Property NameProperty() As String
            Get
                Return _nameproperty
            End Get
            Set(ByVal value As String)
                _nameproperty = value
            End Set
        End Property

        ''' <summary>
        ''' Default member Property used in the aduser filter property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared _memberproperty As String = "member"

        ''' <summary>
        ''' Gets or sets the member Property used in the aduser filter property.
        '''
        ''' Declare a default value by set a value in the Customizer
        ''' for "Parametres AD", "Groupes", "Propriété de definition des membres".
        '''
        ''' </summary>
        ''' <value>Groups The Member Propertyt.</value>
        ''' <remarks>member</remarks>
        Public Shared Property MemberProperty() As String
            Get
                Return _memberproperty
            End Get
            Set(ByVal value As String)
                _memberproperty = value
            End Set
        End Property

        ''' <summary>
        ''' Default memberof Property used in the aduser filter property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared _memberofproperty As String = "memberof"

        ''' <summary>
        ''' Gets or sets the memberof Property used in the aduser filter property.
        '''
        ''' Declare a default value by set a value in the Customizer
        ''' for "Parametres AD", "Groupes", "Propriété de definition des groupes parents".
        '''
        ''' </summary>
        ''' <value>Groups The MemberOfProperty.</value>
        ''' <remarks>memberof</remarks>
        Public Shared Property MemberOfProperty() As String
            Get
                Return _memberofproperty
            End Get
            Set(ByVal value As String)
                _memberofproperty = value
            End Set
        End Property

        Public Property UserDataProvider() As ADUserDataProvider
            Get
                If _userdataprovider Is Nothing Then
                    _userdataprovider = New ADUserDataProvider
                End If
                ' The current ValidDirectoryEntry is copied on every read, not only at creation,
                ' so the user provider follows entry changes on this instance. A provider assigned
                ' from outside is overwritten the same way.
                _userdataprovider.ValidDirectoryEntry = ValidDirectoryEntry
                Return _userdataprovider
            End Get
            Set(ByVal value As ADUserDataProvider)
                _userdataprovider = value
            End Set
        End Property

        ''' <summary>
        ''' Default attribute, used until a non-empty value is configured.
        ''' </summary>
        Private Shared _whenChangedProperty As String = "whenChanged"

        Public Shared Property WhenChangedProperty() As String
            Get
                Return _whenChangedProperty
            End Get
            Set(ByVal value As String)
                ' Null or empty is ignored and the previous attribute name is kept. The other
                ' attribute and filter setters accept any value.
                If (Not String.IsNullOrEmpty(value)) Then
                    _whenChangedProperty = value
                End If
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' ADChaineARemplacerPourCN
        '---------------------------------------------------------------------------------------
        Private Shared _adChaineARemplacerPourCN As String = String.Empty

        ''' <summary>
        ''' Together with the next two settings, this enables the name substitution in the lookups
        ''' by name. The substitution is skipped unless all three are non-empty. All three are also
        ''' passed to GetCN.
        ''' </summary>
        Public Shared Property ADChaineARemplacerPourCN() As String
            Get
                Return _adChaineARemplacerPourCN
            End Get
            Set(ByVal value As String)
                _adChaineARemplacerPourCN = value
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' _adChaineTemporaireDeRemplacementPourCN
        '---------------------------------------------------------------------------------------
        Private Shared _adChaineTemporaireDeRemplacementPourCN As String = String.Empty

        Public Shared Property ADChaineTemporaireDeRemplacementPourCN() As String
            Get
                Return _adChaineTemporaireDeRemplacementPourCN
            End Get
            Set(ByVal value As String)
                _adChaineTemporaireDeRemplacementPourCN = value
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' _adChaineDeReplacementPourCN
        '---------------------------------------------------------------------------------------
        Private Shared _adChaineDeReplacementPourCN As String = String.Empty

        Public Shared Property ADChaineDeReplacementPourCN() As String
            Get
                Return _adChaineDeReplacementPourCN
            End Get
            Set(ByVal value As String)
                _adChaineDeReplacementPourCN = value
            End Set
        End Property


#End Region


#Region "Public Methods"

        '---------------------------------------------------------------------------------------
        ' GetAllGroup from the Active Directory with the user created group filter;
        '
        ' Collect all groups from the Active Directory with the value from 'ALL group filter' Property.
        '
        ' Collect the values for the name Property.
        '
        ' Associated Properties;
        ' Property to find the group objects.
        '
        '	<ADGroupDataProvider.GetAllGroupFilter>
        '---------------------------------------------------------------------------------------
        Public Function GetAllGroup() As ExternalGroupList
            ' Returned empty, never Nothing, when no entry matches.
            Dim lstGroups As New ExternalGroupList
            Try
                ' Executing the query
                Dim fltr As String = ADGroupDataProvider.GetAllGroupFilter
                Dim myDirectorySearcher As DirectorySearcher = Me.GetDirectorySearcher(fltr)

                ' Full name Property
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.NameProperty)

                Using lstResults As SearchResultCollection = myDirectorySearcher.FindAll()
                For Each myresult As SearchResult In lstResults

                    Dim myResultPropertyCollection As ResultPropertyCollection = myresult.Properties

                    '---------------------------------------------
                    '                    GROUP NAME
                    '´---------------------------------------------
                    Dim strGroupname As String = String.Empty
                    If (myResultPropertyCollection.Contains(ADGroupDataProvider.NameProperty)) Then
                        ' Only the first value is kept. An entry without the name attribute is
                        ' still added, with an empty name.
                        strGroupname = myResultPropertyCollection(ADGroupDataProvider.NameProperty).Item(0)
                    End If

                    Dim currentGroup As New ExternalGroup
                    currentGroup.AddPropertyValue("Name", strGroupname)

                    lstGroups.Add(currentGroup)
                Next
                End Using
            Catch de As DirectoryServicesCOMException
                ' Rethrows with the original stack; the Finally below still closes the connection.
                Throw
            Catch ex As Exception
                Throw
            Finally
                ' This runs on success and on failure alike.
                Me.CloseConnectionDirectoryEntry()

            End Try

            Return lstGroups
        End Function

        '---------------------------------------------------------------------------------------
        ' GetAllGroup from the Active Directory whose name starts with the given text;
        '
        ' Collect the values for the name Property.
        '
        ' Associated Properties;
        '	<ADGroupDataProvider.GetByGroupNameFilter>
        '---------------------------------------------------------------------------------------
        Public Function GetAllGroup(ByVal newfilter As String) As ExternalGroupList
            ' Returned empty, never Nothing, when no entry matches.
            Dim lstGroups As New ExternalGroupList
            Try
                ' Executing the query
                Dim fltr As String = String.Format(ADGroupDataProvider.GetByGroupNameFilter, ADGroupDataProvider.NameProperty, EscapeLdapFilterValue(newfilter) & "*")
                ' The configured filter gets {0} = the name attribute and {1} = the escaped text
                ' followed by "*". The star is added after escaping, so it stays a wildcard while
                ' any star in the caller's text is matched literally. The default filter has no
                ' placeholders, so it is used as is and the text has no effect. Literal braces in
                ' a configured filter must be doubled, or String.Format throws.
                Dim myDirectorySearcher As DirectorySearcher = Me.GetDirectorySearcher(fltr)

                ' Full name Property
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.NameProperty)

                Using lstResults As SearchResultCollection = myDirectorySearcher.FindAll()
                For Each myresult As SearchResult In lstResults

                    Dim myResultPropertyCollection As ResultPropertyCollection = myresult.Properties

                    '---------------------------------------------
                    '                    GROUP NAME
                    '´---------------------------------------------
                    Dim strGroupname As String = String.Empty
                    If (myResultPropertyCollection.Contains(ADGroupDataProvider.NameProperty)) Then
                        ' Only the first value is kept; an entry without the name attribute is
                        ' added with an empty name.
                        strGroupname = myResultPropertyCollection(ADGroupDataProvider.NameProperty).Item(0)
                    End If

                    Dim currentGroup As New ExternalGroup
                    currentGroup.AddPropertyValue("Name", strGroupname)

                    lstGroups.Add(currentGroup)
                Next
                End Using
            Catch de As DirectoryServicesCOMException
                Throw
            Catch ex As Exception
                Throw
            Finally
                Me.CloseConnectionDirectoryEntry()

            End Try

            Return lstGroups
        End Function


        '---------------------------------------------------------------------------------------
        ' GetGroupByNameAndParents;
        ' 
        ' Collect the group information name, parentgroup (recursvly).
        '
        ' Associated Properties;
        ' <ADGroupDataProvider.NameProperty>
        ' <ADGroupDataProvider.MemberProperty>
        ' <ADGroupDataProvider.MemberOfProperty>
        '
        '---------------------------------------------------------------------------------------
        Public Function GetGroupByNameAndParents(ByVal m_name As String) As ExternalGroup


            Dim currentGroup As ExternalGroup = Nothing
            Dim parentGroup As ExternalGroup = Nothing
            Dim bNameAdded As Boolean = False

            Try

                ' cas où une chaine de caractère a été saisie et doit être remplacée par [CN]
                If (Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineARemplacerPourCN) AndAlso Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN) AndAlso Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineDeReplacementPourCN) AndAlso Not String.IsNullOrEmpty(m_name) AndAlso m_name.Contains(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN)) Then
                    ' The substitution runs before escaping, so filter special characters in the
                    ' replacement string are matched literally. It applies only when all three
                    ' settings are non-empty and the name contains the temporary string. Every
                    ' occurrence is replaced: with temporary "#" and replacement ",", "A#B"
                    ' becomes "A,B".
                    m_name = m_name.Replace(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN, ADGroupDataProvider.ADChaineDeReplacementPourCN)
                End If

                bNameAdded = _parentLookupNames.Add(m_name)
                If (Not bNameAdded) Then
                    Return Nothing
                End If


                ' Executing the query
                Dim fltr As String = String.Format(ADGroupDataProvider.GetByGroupNameFilter, ADGroupDataProvider.NameProperty, EscapeLdapFilterValue(m_name))
                Dim myDirectorySearcher As DirectorySearcher = Me.GetDirectorySearcher(fltr)
                ' Full name Property
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.NameProperty)
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.MemberOfProperty)

                ' ajout de la propriété de recuperation duwhen changed
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.WhenChangedProperty)


                Using lstResults As SearchResultCollection = myDirectorySearcher.FindAll()

                If (lstResults.Count > 0) Then

                    ' Every matching entry rebuilds currentGroup, so when several entries match
                    ' only the last one is returned. With no match the result stays Nothing.
                    For Each myresult As SearchResult In lstResults

                        Dim myResultPropertyCollection As ResultPropertyCollection = myresult.Properties

                        '---------------------------------------------
                        '                    GROUP NAME
                        '´---------------------------------------------
                        Dim strGroupname As String = String.Empty
                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.NameProperty)) Then
                            strGroupname = myResultPropertyCollection(ADGroupDataProvider.NameProperty).Item(0)
                        End If

                        ' Gestion du whenchange pour le groupe
                        ' Celui est utilisé pour le controle si il a été modifié dans la sens ope next
                        ' Le controle de la différence de date entre la date de la realm et celle de AD
                        ' Les spécifications ont été fait selon la mise a jour d'internet mais nous les avons appliqué a l'AD
                        Dim sGroupWhenChanged As String = String.Empty
                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.WhenChangedProperty)) Then
                            ' Left empty when the entry has no value for the configured attribute.
                            ' The value is stored as text.
                            sGroupWhenChanged = myResultPropertyCollection(ADGroupDataProvider.WhenChangedProperty).Item(0)
                        End If

                        '---------------------------------------------
                        '                    PARENT GROUP
                        '´---------------------------------------------
                        Dim lstgroupsparent As New ExternalGroupList
                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.MemberOfProperty)) Then
                            ' The attribute is multi-valued; each value names one parent.
                            For iloop As Integer = 0 To myResultPropertyCollection(ADGroupDataProvider.MemberOfProperty).Count() - 1
                                Dim tempMemberOf As String = myResultPropertyCollection(ADGroupDataProvider.MemberOfProperty).Item(iloop)

                                ' recuperation de CN dans le contenu

                                Dim tempCN As String = GetCN(tempMemberOf, ADChaineARemplacerPourCN, ADChaineTemporaireDeRemplacementPourCN, ADChaineDeReplacementPourCN)


                                ' Each parent is resolved by its own name through this same
                                ' lookup, so the returned group carries its ancestors level by
                                ' level. A parent that no longer matches the filter comes back as
                                ' Nothing and is left out.
                                parentGroup = GetGroupByNameAndParents(tempCN)
                                If (parentGroup IsNot Nothing) Then
                                    lstgroupsparent.Add(parentGroup)
                                End If
                            Next
                        End If


                        ' A group without parents gets an empty list, not Nothing.
                        currentGroup = New ExternalGroup
                        currentGroup.AddExternalGroupList(lstgroupsparent)
                        currentGroup.AddPropertyValue("Name", strGroupname)
                        currentGroup.AddPropertyValue("WhenChanged", sGroupWhenChanged)

                    Next

                End If
                End Using

            Catch de As DirectoryServicesCOMException
                Throw
            Catch ex As Exception
                Throw
            Finally
                If (bNameAdded) Then
                    _parentLookupNames.Remove(m_name)
                End If
                Me.CloseConnectionDirectoryEntry()

            End Try

            Return currentGroup
        End Function

        '---------------------------------------------------------------------------------------
        ' GetGroupByName;
        ' 
        ' Collect the group information like user list.
        '
        ' <ExternalGroup.GetNameProperty>
        ' <ExternalGroup.GetMemberProperty>
        '
        '---------------------------------------------------------------------------------------
        Public Function GetGroupByName(ByVal m_name As String) As ExternalGroup

            Dim group As ExternalGroup = Nothing
            Dim user As ExternalUser = Nothing
            Dim subgroup As ExternalGroup = Nothing
            Dim bNameAdded As Boolean = False

            Try


                ' cas où une chaine de caractère a été saisie et doit être remplacée par [CN]
                If (Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineARemplacerPourCN) AndAlso Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN) AndAlso Not String.IsNullOrEmpty(ADGroupDataProvider.ADChaineDeReplacementPourCN) AndAlso Not String.IsNullOrEmpty(m_name) AndAlso m_name.Contains(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN)) Then
                    ' This is the same substitution as in GetGroupByNameAndParents; keep the two
                    ' in step.
                    m_name = m_name.Replace(ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN, ADGroupDataProvider.ADChaineDeReplacementPourCN)
                End If

                bNameAdded = _memberLookupNames.Add(m_name)
                If (Not bNameAdded) Then
                    Return Nothing
                End If


                ' Executing the query
                Dim fltr As String = String.Format(ADGroupDataProvider.GetByGroupNameFilter, ADGroupDataProvider.NameProperty, EscapeLdapFilterValue(m_name))
                ' Logs the filter after substitution and escaping, as it is sent to the directory.
                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, Filtre du groupe : " & fltr)

                Dim myDirectorySearcher As DirectorySearcher = Me.GetDirectorySearcher(fltr)
                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, NameProperty : " & ADGroupDataProvider.NameProperty)
                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, MemberProperty : " & ADGroupDataProvider.MemberProperty)
                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, WhenChangedProperty : " & ADGroupDataProvider.WhenChangedProperty)

                ' Full name Property
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.NameProperty)
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.MemberProperty)
                ' ajout de la propriété de recuperation duwhen changed
                myDirectorySearcher.PropertiesToLoad.Add(ADGroupDataProvider.WhenChangedProperty)

                Using lstResults As SearchResultCollection = myDirectorySearcher.FindAll()
                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, nombre de groupe : " & lstResults.Count.ToString())

                If (lstResults.Count > 0) Then

                    ' When several entries match, only the last one built is returned. With no
                    ' match the result stays Nothing.
                    For Each myresult As SearchResult In lstResults

                        Dim myResultPropertyCollection As ResultPropertyCollection = myresult.Properties

                        '---------------------------------------------
                        '                    GROUP NAME
                        '´---------------------------------------------
                        Dim strGroupname As String = String.Empty
                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.NameProperty)) Then
                            strGroupname = myResultPropertyCollection(ADGroupDataProvider.NameProperty).Item(0)
                            m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, Nom du groupe : " & strGroupname)
                        End If
                        ' Gestion du whenchange pour le groupe
                        ' Celui est utilisé pour le controle si il a été modifié dans la sens ope next
                        ' Le controle de la différence de date entre la date de la realm et celle de AD
                        ' Les spécifications ont été fait selon la mise a jour d'internet mais nous les avons appliqué a l'AD
                        Dim sGroupWhenChanged As String = String.Empty
                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.WhenChangedProperty)) Then
                            ' Left empty when the entry has no value for the configured attribute.
                            ' The value is stored as text.
                            sGroupWhenChanged = myResultPropertyCollection(ADGroupDataProvider.WhenChangedProperty).Item(0)
                            m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, whenChanged : " & sGroupWhenChanged)
                        End If
                        '---------------------------------------------
                        '                    USER MEMBERS
                        '´---------------------------------------------
                        Dim lstusers As New ExternalUser.ExternalUserList

                        '---------------------------------------------
                        '                 SUB GROUP MEMBERS
                        '´---------------------------------------------
                        Dim lstsubgroups As New ExternalGroupList

                        m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, avant de valider si la propriété MemberProperty existe pour le groupe")

                        If (myResultPropertyCollection.Contains(ADGroupDataProvider.MemberProperty)) Then
                            m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, la propriété MemberProperty existe pour le groupe")
                            ' Each value is one member; users and groups share the same attribute.
                            For iloop As Integer = 0 To myResultPropertyCollection(ADGroupDataProvider.MemberProperty).Count() - 1
                                Dim tempMember As String = myResultPropertyCollection(ADGroupDataProvider.MemberProperty).Item(iloop)

                                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, le nom du membre pour le groupe : " & tempMember)
                                Dim tempCN As String = GetCN(tempMember, ADChaineARemplacerPourCN, ADChaineTemporaireDeRemplacementPourCN, ADChaineDeReplacementPourCN)

                                m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, la valeur du cn : " & tempCN)

                                ' An exception for one member, including one raised while loading
                                ' a subgroup, is logged at debug level and skipped. The group is
                                ' still returned, without that member.
                                Try

                                    ' A member is tried as a user first. Only when no user is
                                    ' found for that CN is it looked up as a group, whose own
                                    ' members are then loaded the same way. A member that matches
                                    ' neither is dropped.
                                    user = UserDataProvider.GetUserByCN(tempCN, True, ADGroupDataProvider.m_logger)
                                    If (user Is Nothing) Then
                                        subgroup = GetGroupByName(tempCN)

                                        ' Nothing when the subgroup name matches no entry or is
                                        ' already being loaded higher up.
                                        If (subgroup IsNot Nothing) Then
                                            lstsubgroups.Add(subgroup)
                                        End If
                                    Else
                                        lstusers.Add(user)
                                    End If

                                Catch ex As Exception
                                    m_logger.Debug("ADGroupDataProvider.aspx.vb : Function GetGroupByName, l'erreur suivante est survenu: " & ex.Message)
                                End Try

                            Next
                        End If

                        group = New ExternalGroup
                        group.AddExternalUserList(lstusers)
                        group.AddExternalGroupList(lstsubgroups)
                        group.AddPropertyValue("Name", strGroupname)
                        group.AddPropertyValue("WhenChanged", sGroupWhenChanged)

                    Next

                End If
                End Using

            Catch de As DirectoryServicesCOMException
                Throw
            Catch ex As Exception
                Throw
            Finally
                If (bNameAdded) Then
                    _memberLookupNames.Remove(m_name)
                End If
                Me.CloseConnectionDirectoryEntry()

            End Try

            Return group
        End Function

#End Region

        Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If
            ' Backslash is replaced first so that the backslashes added by the later replacements
            ' are not escaped again. For example, "a*(b" becomes "a\2a\28b". Null or empty input
            ' is returned unchanged.
            Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
        End Function
    End Class
End Namespace
