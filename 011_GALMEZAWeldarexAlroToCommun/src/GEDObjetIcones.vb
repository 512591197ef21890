''' <summary>
''' Holds string keys that identify kinds of displayed objects, so callers compare against these
''' constants instead of literals.
''' </summary>
Public Class GEDObjetIcones

    Public Const FICHIER As String = "fichier"
    Public Const DOSSIER_PHYSIQUE As String = "dossierphys"
    Public Const URL As String = "url"
    Public Const DOCUMENT_PHYSIQUE As String = "documentphys"

    Public Const DOSSIER As String = "dossier"
    Public Const DOSSIER_VERT As String = "dossiervert"
    ''' <summary>
    ''' Unlike the other keys, this value is mixed case, so a case-sensitive comparison must match
    ''' it exactly.
    ''' </summary>
    Public Const RACCOURCI As String = "GedObjet"
    Public Const CONVENTION As String = "convention"
    Public Const CONTENANT As String = "contenant"
    Public Const CONTENU_SOMMAIRE As String = "contenusommaire"
    Public Const EMAIL As String = "email"
    Public Const TASK As String = "task"
    Public Const FICHE_DESCRIPTIVE As String = "fichedescriptive"
    Public Const DOSSIER_BLEU As String = "dossierbleu"

End Class
