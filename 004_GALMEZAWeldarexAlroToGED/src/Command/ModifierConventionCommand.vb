' Updates an existing convention by loading it by ID through the given session, overwriting its
' editable properties with the values passed to the constructor, and saving it back. Executer
' begins no transaction of its own, so the save runs in whatever transaction state the caller's
' session is in. Any failure, including the load, is rethrown as a CommandException carrying the
' original message and exception.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command


Namespace Command


''' <summary>
''' Sert à modifier les propriétés d'une convention.
''' </summary>
''' <remarks></remarks>
Public Class ModifierConventionCommand
    Inherits AbstractCommand

    Private mObjSession As DALSession
    Private mID As Long
    Private mCode As String
    Private mDescription As String
    Private mTitre As String
    Private mNbVersionMax As Integer
    Private mUser As String
    Private mConserverHistConsultation As String
    Private mDelaiSuppr As Integer
    Private mTypeDelaiSuppr As Integer
    Private mLogoConvention As String = String.Empty
    Private mManageDuplicate As String
    Private mAllowNoruleFolderAddin As String


    ''' <summary>
    ''' Instancie la commande.
    ''' </summary>
    ''' <param name="id">ID de la convention à modifier</param>
    ''' <param name="code">Code de la convention.</param>
    ''' <param name="description">Description de la convention.</param>
    ''' <param name="titre">Titre de la convention.</param>
    ''' <param name="user">Utilisateur.</param>
    ''' <param name="nbVersionMax"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal id As Long, ByVal code As String, ByVal description As String, ByVal titre As String, ByVal nbVersionMax As Integer, ByVal user As String, ByVal objSession As DALSession, ByVal conserverHistConsultation As String, ByVal DelaiSuppr As Integer, ByVal TypeDelaiSuppr As Integer, ByVal logoConvention As String, ByVal manageDuplicate As String, ByVal allownorulefolderaddin As String)
        ' Every value given here replaces the stored one, so a caller that wants to keep a
        ' property unchanged must pass its current value.
        mID = id
        mCode = code
        mDescription = description
        mTitre = titre
        mNbVersionMax = nbVersionMax
        mObjSession = objSession
        mUser = user
        mConserverHistConsultation = conserverHistConsultation
        mDelaiSuppr = DelaiSuppr
        mTypeDelaiSuppr = TypeDelaiSuppr
        mLogoConvention = logoConvention
        mManageDuplicate = manageDuplicate
        mAllowNoruleFolderAddin = allownorulefolderaddin
    End Sub

    ''' <summary>
    ''' S'occupe de modifier les propriétés d'une convention.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        Try
            ' The convention is reloaded through the session, so properties not assigned below,
            ' such as its DossierId, keep their stored values when it is saved.
            Dim objConvention As Convention = Convention.GetConvention(mID, mObjSession)
            objConvention.Code = mCode
            objConvention.description = mDescription
            objConvention.Titre = mTitre
            objConvention.nbVersionMax = mNbVersionMax
            objConvention.ConserverHistConsultation = mConserverHistConsultation
            objConvention.DelaiSuppr = mDelaiSuppr
            objConvention.TypeDelaiSuppr = mTypeDelaiSuppr
            objConvention.LogoConvention = mLogoConvention
            objConvention.ManageDuplicate = mManageDuplicate
            objConvention.AllowNoRuleFolderAddin = mAllowNoruleFolderAddin

            objConvention.Save(mObjSession)

        Catch ex As Exception
            ' Callers see only a CommandException, whatever the original exception type was; the
            ' original is available as the inner exception.
            Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierConvention': " & ex.Message, ex)
        End Try
    End Sub

End Class

End Namespace
