' Context that forwards insert, lookup, list, update and delete calls for folder series to one
' ISerieDeDossiersDAL. Both constructors end in the two-argument Init, which stores the session
' and the DAL; the parameterless constructor first opens a new session from the factory, and the
' one-argument Init resolves the DAL under the key "SerieDeDossier". Calling Init again rebinds
' the context to another session or DAL.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Log
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports l=GALMEZA.Weldarex.AlroTo.Commun.Log


Public Class SerieDeDossiersContexte
	Private m_ObjSession As Commun.DAL.DALSession = Nothing
	Private m_iSerieDeDossiers As DAL.ISerieDeDossiersDAL = Nothing


	Public Sub New()
		Dim dalFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance
		Me.Init(dalFactory.OpenSession())
	End Sub

	Public Sub New(ByVal oSession As Commun.DAL.DALSession)
		Me.Init(oSession)
	End Sub

	Public Sub Init(ByVal oDalSession As Commun.DAL.DALSession)
		Me.Init(oDalSession, CType(DALFactory.GetInstance.GetDAL(oDalSession, "SerieDeDossier"), DAL.ISerieDeDossiersDAL))
	End Sub

	''' <summary>
	''' Lets a caller supply any ISerieDeDossiersDAL directly, bypassing the factory lookup.
	''' </summary>
	Public Sub Init(ByVal oDalSession As Commun.DAL.DALSession, ByVal iSerieDeDossiers As DAL.ISerieDeDossiersDAL)
		m_ObjSession = oDalSession
		m_iSerieDeDossiers = iSerieDeDossiers
	End Sub


	Public Sub InsererUneSerieDeDossiers(ByVal NewSerieDeDossiers As SerieDeDossiers)
		Me.m_iSerieDeDossiers.InsererUneSerieDeDossiers(NewSerieDeDossiers)
	End Sub

	Public Function ObtenirUneSerieDeDossiers(ByVal id As Long) As SerieDeDossiers
		Return Me.m_iSerieDeDossiers.ObtenirUneSerieDeDossiers(id)
	End Function

	Public Function ObtenirUneSerieDeDossiersCode(ByVal id As Long, ByVal Code As String) As SerieDeDossiers
		Return Me.m_iSerieDeDossiers.ObtenirUneSerieDeDossiersCode(id, Code)
	End Function

	Public Function ObtenirUneSerieDeDossiersList(ByVal idConvention As Long) As SerieDeDossiersList
		Return Me.m_iSerieDeDossiers.ObtenirUneSerieDeDossiersList(idConvention)
	End Function

	Public Sub MettreAJourUneSerieDeDossiers(ByVal oSerieDeDossiers As SerieDeDossiers)
		Me.m_iSerieDeDossiers.MettreAJourUneSerieDeDossiers(oSerieDeDossiers)
	End Sub

	''' <summary>
	''' Only the object's IdSerieDeDossiers reaches the DAL.
	''' </summary>
	Public Sub SupprimerUneSerieDeDossiers(ByVal oSerieDeDossiers As SerieDeDossiers)
		Me.m_iSerieDeDossiers.SupprimerUneSerieDeDossiers(oSerieDeDossiers.IdSerieDeDossiers)
	End Sub

End Class
