' Declares persistence for ModeleMetadonneeValeur records. They are addressed one at a time by a
' Long ID, or as a set through a Long IDModele.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMetadataModeleValeurDAL

        Function FetchModeleMetadonneeValeur(ByVal ID As Long) As ModeleMetadonneeValeur

        ''' <summary>
        ''' The list is selected by IDModele, and insertBlankItem is a Boolean the caller sets on
        ''' each call.
        ''' </summary>
        Function FetchModeleMetadonneeValeurList(ByVal IDModele As Long, ByVal insertBlankItem As Boolean) As ModeleMetadonneeValeurList

        Sub UpdateMetadataModeleValeur(ByVal objMDModeleValeur As ModeleMetadonneeValeur)

        Function SaveMetadataModeleValeur(ByVal newMDModeleValeur As ModeleMetadonneeValeur) As ModeleMetadonneeValeur

        Sub DeleteMetadataModeleValeur(ByVal ID As Long)

        Sub DeleteAllMetadataModeleValeur(ByVal IDModele As Long)

        ''' <summary>
        ''' Combines a Long IdModele with a String valeur and returns a single
        ''' ModeleMetadonneeValeur.
        ''' </summary>
        Function GetModeleMetadonneValeurDependValeur(ByVal IdModele As Long, ByVal valeur As String) As ModeleMetadonneeValeur

    End Interface
End Namespace
