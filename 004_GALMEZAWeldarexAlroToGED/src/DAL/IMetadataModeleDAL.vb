' Declares persistence and lookup for ModeleMetadonnee records. Lookups go by id, by title, by
' GEDObjetTypes value with Boolean switches, by a typeSearch and textSearch pair, or within a
' metadata group.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMetadataModeleDAL

        Function FetchModeleMetadonnee(ByVal metadataModeleID As Long) As ModeleMetadonnee

        ''' <summary>
        ''' manageInactiveDate and getCreationAuto are both Boolean and passed by position, so
        ''' swapping them at a call site still compiles.
        ''' </summary>
        Function FetchModeleMetadonneeList(ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean, ByVal getCreationAuto As Boolean) As ModeleMetadonneeList

        Function FetchModeleMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As ModeleMetadonneeList

        Sub UpdateMetadataModele(ByVal objMDModele As ModeleMetadonnee)

        Function SaveMetadataModele(ByVal newMDModele As ModeleMetadonnee) As ModeleMetadonnee

        Sub DeleteMetadataModele(ByVal metadataModeleID As Long)

        Function FetchModeleMetadonneeTitle(ByVal titre As String) As ModeleMetadonnee

        ''' <summary>
        ''' Takes the same typeObj and manageInactiveDate pair as FetchModeleMetadonneeList, with no
        ''' getCreationAuto.
        ''' </summary>
        Function FetchModeleMetadonneeListForAGroup(ByVal groupeMetadonneeID As Long, ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean) As ModeleMetadonneeList

        ''' <summary>
        ''' Returns an Int16, so any count above 32767 cannot fit in the return type.
        ''' </summary>
        Function CountModeleMetaWithSpecificTitle(ByVal title As String) As Int16

        Function FetchModelMetaListWithSpecificTitle(ByVal title As String) As ModeleMetadonneeList

    End Interface
End Namespace
