' Fixed catalogue of retention-delay types that pairs each localized resource label with a
' constant numeric ID. Nothing is read from storage. Each builder creates a new
' DelaisConservationTypesList on every call, so a caller can change the result without affecting
' later calls.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class DelaisConservationTypes

#Region " Propriétés "

    Public Property Code() As String
    Public Property ID() As Integer

#End Region

#Region " Methodes Partagées Publiques "

    ''' <summary>
    ''' All ten types are added in label-name order, not ID order, so the IDs run 3, 4, 8, 10, 1, 6,
    ''' 2, 9, 5, 7.
    ''' </summary>
    Public Shared Function GetDelaisTypesList() As DelaisConservationTypesList
        Dim list As New DelaisConservationTypesList()
        Dim oDelais As New DelaisConservationTypes()

        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeANNEES
        oDelais.ID = 3
        list.Add(oDelais)

        ' Each entry needs its own instance. Reusing oDelais would add ten references to one
        ' object, and every entry would show the last label and ID.
        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeCONSERVATION
        oDelais.ID = 4
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeDESTRUCTION
        oDelais.ID = 8
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeECHANTILLONNAGE
        oDelais.ID = 10
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeJOURS
        oDelais.ID = 1
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeMISAJOURS
        oDelais.ID = 6
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeMOIS
        oDelais.ID = 2
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeTRI
        oDelais.ID = 9
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeVERIFICATION
        oDelais.ID = 5
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeVIGUEUR
        oDelais.ID = 7
        list.Add(oDelais)

        Return list
    End Function

    ''' <summary>
    ''' Retourne une liste des type de délais autorisés pour les éléments à détruire
    ''' Utilisé pour la liste déroulante de sélecteur de date à détruire ou retention dans la convention de description
    ''' </summary>
    Public Shared Function GetDelaisTypesSuppressionList() As DelaisConservationTypesList
        ' Holds only the ANNEES, JOURS and MOIS types, the three whose codes ValidateCode checks
        ' as numbers. Their IDs match those in the full list.
        Dim list As New DelaisConservationTypesList()
        Dim oDelais As New DelaisConservationTypes()

        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeANNEES
        oDelais.ID = 3
        list.Add(oDelais)


        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeJOURS
        oDelais.ID = 1
        list.Add(oDelais)

        oDelais = New DelaisConservationTypes()
        oDelais.Code = My.Resources.DelaisConservationTypes.DelaisTypeMOIS
        oDelais.ID = 2
        list.Add(oDelais)

        Return list
    End Function

#End Region

End Class
