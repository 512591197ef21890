Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.ComponentModel
Imports System.Text

''' -----------------------------------------------------------------------------
''' Project	 : AlroTo - GALMEZA.Weldarex.AlroTo.GED.Oracle
''' Class	 : DAL.OracleSubdivisionDAL
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class represents a Subdivision Object Data Access Layer.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class OracleSubdivisionDAL
	Inherits OracleObjetDAL
	Implements ISubdivisionDAL

#Region " Constantes "

	''' <summary>
	''' {0} receives the command name, and the inner exception's message is appended after the
	''' colon.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
	'// SQL command to fetch a Subdivision info by ID from the data source
	Private Const SQLFETCHSUBDIVISION As String = _
		"SELECT IDSUBDIVISION, IDCONVENTION, CODE, DESCRIPTION, IDSUBDGROUPE, TYPE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITRE " & _
		"FROM SYGID_SUBDIVISION"


	''' <summary>
	''' The column order, with the group DESCRIPTION last at ordinal 11, is relied on by
	''' CreateSubdivisionGroupeObjectFromDataReader. The WHERE clause is the join condition, so
	''' filters are appended with AND.
	''' </summary>
	Private Const SQLFETCHSUBDIVISIONGROUPE As String = _
	   "SELECT S.IDSUBDIVISION, S.IDCONVENTION, S.CODE, S.DESCRIPTION, S.IDSUBDGROUPE, S.TYPE, S.CREELE, S.CREEPAR, S.MODIFIELE, S.MODIFIEPAR, S.TITRE, G.DESCRIPTION " & _
	   "FROM SYGID_SUBDIVISION S, SYGID_SUBDGROUPE G WHERE S.IDSUBDGROUPE = G.IDSUBDGROUPE"


	Private Const SQLFETCHREGLES As String = "SELECT id, idsubd, idregle FROM SYGID_SUBDREGLE"
#End Region

#Region " Variables "
	''' <summary>
	''' This logger is shared by every instance of the class.
	''' </summary>
	Private Shared m_logger As Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region " Properties "

	Private ReadOnly Property ConnexionOracle() As OracleConnection
		Get
			' The session connection must be an OracleConnection, otherwise this cast throws.
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property

#End Region

#Region " Interface ISubdivisionDAL "
	''' <summary>
	''' Insérer dans la table subdivision
	''' </summary>
	''' <param name="NewSubdivision"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Cle de la subdivision inséré</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function InsererUneSubdivision(ByVal NewSubdivision As Subdivision) As Long Implements Ged.DAL.ISubdivisionDAL.InsererUneSubdivision
		Dim mustCommitTransaction As Boolean

		Dim command As OracleCommand = Nothing

		' This method commits or rolls back only a transaction it started itself. If the
		' caller already has a transaction open, the work joins it, and on failure the
		' exception is passed on without a rollback, leaving that decision to the caller.
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			mustCommitTransaction = True

			Me.Session.BeginTransaction()
		End If
		Try

			command = New OracleCommand()
			command.CommandType = CommandType.Text
			command.Connection = Me.ConnexionOracle

			Me.Session.BindToTransaction(command)

			' The statement is wrapped in an anonymous PL/SQL block so that RETURNING ... INTO
			' can hand the generated IDSUBDIVISION back through the IDRETURN output parameter.
			' The parameters below are added in the same order as the placeholders, with
			' IDRETURN last. Keep the two in step when editing the statement.
			command.CommandText = " DECLARE IDRETURN NUMBER(16); " &
			" BEGIN " &
			" INSERT INTO SYGID_SUBDIVISION " &
			"(IDCONVENTION, CODE, DESCRIPTION, IDSUBDGROUPE, TYPE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITRE) " &
			 "VALUES (:idConvention, :code, :description, :idSubdGroupe, :type, :Creele, :CreePar, :Modifiele, :ModifiePar, :titre) " &
			 "returning IDSUBDIVISION into :IDRETURN; END; "


			'// Ajouts des parametres de la commande
			With NewSubdivision
				OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, .IdConvention)
				OracleCommon.AddParamToCommand(command, "code", OracleDbType.Varchar2, .Code)
				OracleCommon.AddParamToCommand(command, "description", OracleDbType.Varchar2, .Description)
				OracleCommon.AddParamToCommand(command, "idSubdGroupe", OracleDbType.Int64, .IdSubdGroupe)
				OracleCommon.AddParamToCommand(command, "type", OracleDbType.Int32, CInt(.Type))

				'//Initialiser les attributs d'objet pour suivre l'ajout
				.ModifyDateCreeUserProperties()

				OracleCommon.AddParamToCommand(command, "Creele", OracleDbType.TimeStamp, .CreerLe)
				OracleCommon.AddParamToCommand(command, "CreePar", OracleDbType.Varchar2, .CreerPar)

				OracleCommon.AddParamToCommand(command, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
				OracleCommon.AddParamToCommand(command, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
				OracleCommon.AddParamToCommand(command, "titre", OracleDbType.Varchar2, .Titre)

				Dim returnParam As New OracleParameter()
				returnParam.OracleDbType = OracleDbType.Int64
				returnParam.ParameterName = "IDRETURN"
				returnParam.Direction = ParameterDirection.Output
				command.Parameters.Add(returnParam)

				'//Executer la commande
				command.ExecuteNonQuery()

				'// Capter l'identifiant généré par Oracle
				.IdSubdivision = Int64.Parse(returnParam.Value.ToString())
			End With
			'// Confirmer le succès de l'opération
			If mustCommitTransaction Then
				Me.Session.CommitTransaction()
			End If
		Catch ex As Exception
			If mustCommitTransaction Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneSubdivision'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneSubdivision") & ex.Message, ex)
		Finally
			If command IsNot Nothing Then command.Dispose()
		End Try

		Return NewSubdivision.IdSubdivision
	End Function

	''' <summary>
	''' Mis a jour d'une subdivision
	''' </summary>
	''' <param name="oSubdivision"></param>
	''' <remarks>
	''' </remarks>
	Public Sub MettreAJourUneSubdivision(ByVal oSubdivision As Subdivision) Implements Ged.DAL.ISubdivisionDAL.MettreAJourUneSubdivision
		Dim command As OracleCommand = Nothing
		Dim mustCommitTransaction As Boolean
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			mustCommitTransaction = True
			Me.Session.BeginTransaction()
		End If
		Try

			command = New OracleCommand()
			command.CommandType = CommandType.Text
			command.Connection = Me.ConnexionOracle
			Me.Session.BindToTransaction(command)

			' CREELE and CREEPAR are not in the SET list, so the creation audit values stored
			' at insert are kept. An id that matches no row updates nothing and raises no
			' error.
			command.CommandText = "UPDATE SYGID_SUBDIVISION " & _
			"SET IDCONVENTION=:idConvention, " & _
			"CODE=:code, " & _
			"DESCRIPTION=:description, " & _
			"IDSUBDGROUPE=:idSubdGroupe, " & _
			"TYPE=:type, " & _
			"MODIFIELE=:Modifiele, " & _
			"MODIFIEPAR=:ModifiePar, " & _
			"TITRE=:titre " & _
			"WHERE IDSUBDIVISION = :idSubdivision"
			' Ajouts des parametres de la commande
			With oSubdivision
				OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, .IdConvention)
				OracleCommon.AddParamToCommand(command, "code", OracleDbType.Varchar2, .Code)
				OracleCommon.AddParamToCommand(command, "description", OracleDbType.Varchar2, .Description)
				OracleCommon.AddParamToCommand(command, "idSubdGroupe", OracleDbType.Int64, .IdSubdGroupe)
				OracleCommon.AddParamToCommand(command, "type", OracleDbType.Int32, CInt(.Type))

				'//Initialiser les attributs d'objet pour suivre la modif
				.ModifyDateModifUserProperties()
				OracleCommon.AddParamToCommand(command, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
				OracleCommon.AddParamToCommand(command, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
				OracleCommon.AddParamToCommand(command, "titre", OracleDbType.Varchar2, .Titre)

				OracleCommon.AddParamToCommand(command, "idSubdivision", OracleDbType.Int64, .IdSubdivision)

			End With
			' Executer la commande
			command.ExecuteNonQuery()
			'// Confirmer le succès de l'opération
			If mustCommitTransaction Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If mustCommitTransaction Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneSubdivision'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneSubdivision") & ex.Message, ex)

		Finally
			If command IsNot Nothing Then command.Dispose()
		End Try
	End Sub


	''' <summary>
	''' Retourne une subdivision.
	''' </summary>
	''' <param name="idSubdivision"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Objet Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirUneSubdivision(ByVal idSubdivision As Long) As Subdivision Implements Ged.DAL.ISubdivisionDAL.ObtenirUneSubdivision
		Dim objSubdivision As Subdivision = Nothing
		Dim reader As OracleDataReader = Nothing

		Dim command As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSUBDIVISION &
									" WHERE IDSUBDIVISION = :dataid", Me.ConnexionOracle)

		Me.Session.BindToTransaction(command)
		OracleCommon.AddParamToCommand(command, "dataid", OracleDbType.Int64, idSubdivision)

		Try
			'// Capter la premiere ligne.
			reader = command.ExecuteReader(CommandBehavior.SingleRow)
			If reader.Read() Then
				objSubdivision = CreateSubdivisionObjectFromDataReader(reader)
			Else
				Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & idSubdivision & " in table Subdivision.")
			End If

		Catch recInexException As RecordInexistantException
			' A missing row is rethrown unchanged, so callers can tell "not found" apart from
			' a data source failure, which is wrapped in a DALException. On a normal return
			' the object is therefore never Nothing.
			Throw
		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du SubdGroupe ID #" & idSubdivision)
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSubdivision") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If

			If command IsNot Nothing Then command.Dispose()
		End Try

		Return objSubdivision
	End Function


	''' <summary>
	''' Récupérer les subdivisions d'une convention
	''' </summary>
	''' <param name="idConvention"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection d'objet de type Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirUneSubdivisionList(ByVal idConvention As Long) As SubdivisionList Implements Ged.DAL.ISubdivisionDAL.ObtenirUneSubdivisionList
		Dim coll As New SubdivisionList
		Dim command As New OracleCommand()
		Dim reader As OracleDataReader = Nothing

		command.CommandType = CommandType.Text
		command.Connection = Me.ConnexionOracle
		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(command)
		command.CommandText = SQLFETCHSUBDIVISION & " WHERE IDCONVENTION = :idConvention"

		'// Ajouter les parametres de la commande
		OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)

		Try
			reader = command.ExecuteReader()

			While reader.Read()
				coll.Add(CreateSubdivisionObjectFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du premier Subdivision ID")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSubdivisionList") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If
			If command IsNot Nothing Then command.Dispose()
		End Try

		Return coll
	End Function
	''' <summary>
	''' Retourne une liste de subdivision.
	''' </summary>
	''' <param name="typeSearch"></param>
	''' <param name="textSearch"></param>
	''' <param name="idConvention"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection d'objet de type Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirUneSubdivisionListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SubdivisionList Implements Ged.DAL.ISubdivisionDAL.ObtenirUneSubdivisionListBy
		Dim coll As New SubdivisionList
		Dim command As New OracleCommand()
		Dim reader As OracleDataReader = Nothing

		command.CommandType = CommandType.Text
		command.Connection = Me.ConnexionOracle
		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(command)

		command.CommandText = SQLFETCHSUBDIVISIONGROUPE

		' Any other typeSearch value adds no text filter. The query is an inner join on the
		' group, so subdivisions with no matching SYGID_SUBDGROUPE row are never returned
		' here.
		If typeSearch = "Code" Then
			command.CommandText &= " AND lower(S.Code) like :textSearch "

		ElseIf typeSearch = "Titre" Then
			command.CommandText &= " AND lower(S.Titre) like :textSearch "

		ElseIf typeSearch = "SubdGroupeDesc" Then
			command.CommandText &= " AND lower(G.Description) like :textSearch "

		Else
			typeSearch = ""
		End If

		If typeSearch <> "" Then
			' The text is lowercased to match lower(...) in the SQL, and '%' is appended unless
			' it is already present. For example, "AB" becomes "ab%", which is a prefix match,
			' "a%b%" is kept as "a%b%", and an empty text becomes "%".
			If textSearch.Length = 0 OrElse (textSearch(textSearch.Length - 1)) <> "%" Then
				OracleCommon.AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower() & "%")
			Else
				OracleCommon.AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())

			End If
		End If
		' An idConvention of 0 means no convention filter.
		If idConvention <> 0 Then
			command.CommandText &= " AND S.IDCONVENTION = :IdConvention"
			OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)
		End If

		Try
			reader = command.ExecuteReader()

			While reader.Read()
				coll.Add(CreateSubdivisionGroupeObjectFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du premier Subdivision ID")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSubdivisionList") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If
			If command IsNot Nothing Then command.Dispose()
		End Try

		Return coll

	End Function
	''' <summary>
	''' Retourne la collection de subdivision correspondant à un code de subdivision
	''' </summary>
	''' <param name="codeSubdivision"></param>
	''' <param name="idConvention"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection d'objet subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirSubdivisionListByCode(ByVal codeSubdivision As String, ByVal idConvention As Long, ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision) As SubdivisionList Implements Ged.DAL.ISubdivisionDAL.ObtenirSubdivisionListByCode
		Dim coll As New SubdivisionList
		Dim reader As OracleDataReader = Nothing

		Dim command As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSUBDIVISION &
									" WHERE CODE = :code and IDCONVENTION = :idconvention and TYPE = :type", Me.ConnexionOracle)

		'//Liaison à une transaction
		Me.Session.BindToTransaction(command)

		OracleCommon.AddParamToCommand(command, "code", OracleDbType.Varchar2, codeSubdivision)
		OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)
		' ToString("d") passes the enum's numeric value as a string, for example "2". The code
		' match is exact and case-sensitive, unlike the lower() search in
		' ObtenirUneSubdivisionListBy.
		OracleCommon.AddParamToCommand(command, "type", OracleDbType.Int32, type.ToString("d"))

		Try

			reader = command.ExecuteReader()
			While reader.Read
				coll.Add(CreateSubdivisionObjectFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur lors de la fonction ")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirSubdivisionListByCode") & ex.Message, ex)
		Finally
			If command IsNot Nothing Then
				command.Dispose()
			End If
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
			End If
		End Try

		Return coll


	End Function


	''' <summary>
	''' Supprimer une subdivision
	''' </summary>
	''' <param name="idSubdivision"></param>
	''' <remarks>
	''' </remarks>
	Public Sub SupprimerUneSubdivision(ByVal idSubdivision As Long) Implements Ged.DAL.ISubdivisionDAL.SupprimerUneSubdivision
		Dim command As OracleCommand = Nothing
		Dim mustCommitTransaction As Boolean

		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

			mustCommitTransaction = True ' //La methode doit gerer la transaction
			Me.Session.BeginTransaction()
		End If

		Try

			command = New OracleCommand()
			command.CommandType = CommandType.Text
			command.Connection = Me.ConnexionOracle

			'//enregistre la transaction en cours
			Me.Session.BindToTransaction(command)

			' Only the subdivision row is deleted. Its rows in SYGID_SUBDREGLE are not touched
			' by this statement.
			command.CommandText = "DELETE SYGID_SUBDIVISION WHERE IDSUBDIVISION = :idSubdivision"

			OracleCommon.AddParamToCommand(command, "idSubdivision", OracleDbType.Int64, idSubdivision)

			command.ExecuteNonQuery()

			If mustCommitTransaction Then
				Me.Session.CommitTransaction()
			End If
		Catch ex As Exception
			If mustCommitTransaction Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUneSubdivision'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUneSubdivision") & ex.Message, ex)
		Finally
			If command IsNot Nothing Then
				command.Dispose()
			End If
		End Try
	End Sub
#End Region

#Region " Methodes "

	''' <summary>
	''' Retourne un objet subdivision a partir d'un objet DataReader
	''' </summary>
	''' <param name="objReader"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Objet Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Protected Function CreateSubdivisionObjectFromDataReader(ByRef objReader As OracleDataReader) As Subdivision
		Dim objSubdivision As New Subdivision()

		With objReader
			' Ordinals follow the column order of SQLFETCHSUBDIVISION. IDSUBDIVISION and
			' IDCONVENTION are read without a null check, so both must be non-null. Any other
			' column that is null leaves the property at its default.
			objSubdivision.IdSubdivision = .GetInt64(0)
			objSubdivision.IdConvention = .GetInt64(1)

			If Not .IsDBNull(2) Then objSubdivision.Code = BaseDAL.EncodeString(.GetString(2))
			If Not .IsDBNull(3) Then objSubdivision.Description = BaseDAL.EncodeString(.GetString(3))
			If Not .IsDBNull(4) Then objSubdivision.IdSubdGroupe = .GetInt64(4)
			If Not .IsDBNull(5) Then objSubdivision.Type = BaseDAL.EncodeString(.GetString(5))
			If Not .IsDBNull(6) Then objSubdivision.CreerLe = .GetDateTime(6)
			If Not .IsDBNull(7) Then objSubdivision.CreerPar = BaseDAL.EncodeString(.GetString(7))
			If Not .IsDBNull(8) Then objSubdivision.ModifieLe = .GetDateTime(8)
			If Not .IsDBNull(9) Then objSubdivision.ModifiePar = BaseDAL.EncodeString(.GetString(9))
			If Not .IsDBNull(10) Then objSubdivision.Titre = BaseDAL.EncodeString(.GetString(10))

		End With
		Return objSubdivision
	End Function
	''' <summary>
	''' Retourne un objet subdivision groupé a partir d'un objet DataReader
	''' </summary>
	''' <param name="objReader"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Objet Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Protected Function CreateSubdivisionGroupeObjectFromDataReader(ByRef objReader As OracleDataReader) As Subdivision
		Dim objSubdivision As New Subdivision()

		With objReader
			objSubdivision.IdSubdivision = .GetInt64(0)
			objSubdivision.IdConvention = .GetInt64(1)

			If Not .IsDBNull(2) Then objSubdivision.Code = BaseDAL.EncodeString(.GetString(2))
			If Not .IsDBNull(3) Then objSubdivision.Description = BaseDAL.EncodeString(.GetString(3))
			If Not .IsDBNull(4) Then objSubdivision.IdSubdGroupe = .GetInt64(4)
			If Not .IsDBNull(5) Then objSubdivision.Type = BaseDAL.EncodeString(.GetString(5))
			If Not .IsDBNull(6) Then objSubdivision.CreerLe = .GetDateTime(6)
			If Not .IsDBNull(7) Then objSubdivision.CreerPar = BaseDAL.EncodeString(.GetString(7))
			If Not .IsDBNull(8) Then objSubdivision.ModifieLe = .GetDateTime(8)
			If Not .IsDBNull(9) Then objSubdivision.ModifiePar = BaseDAL.EncodeString(.GetString(9))
			If Not .IsDBNull(10) Then objSubdivision.Titre = BaseDAL.EncodeString(.GetString(10))
			' Column 11 is G.DESCRIPTION from SQLFETCHSUBDIVISIONGROUPE. It exists only in
			' that query, so this reader must not be used with SQLFETCHSUBDIVISION.
			If Not .IsDBNull(11) Then objSubdivision.SubdGroupeDesc = BaseDAL.EncodeString(.GetString(11))

		End With
		Return objSubdivision
	End Function
	''' <summary>
	''' Créé un objet RegleConservation a partir d'un objet OracleDataReader
	''' </summary>
	''' <param name="objReader"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Objet de type RegleConservation</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Private Function CreateRegleFromDataReader(ByRef objReader As OracleDataReader) As RegleConservation

		Dim objRegle As New RegleConservation()
		' A rule DAL is obtained for every row read, and it shares this session and its
		' transaction.
		Dim objRegleDAL As IRegleConservationDAL = CType(Factory.GetDAL(Me.Session, "RegleConservation"), IRegleConservationDAL)

		With objReader
			'// regle de conservation
			Dim idRegle As Long = 0
			' Column 2 is idregle from SYGID_SUBDREGLE. A null or non-positive id skips the
			' lookup and returns an empty RegleConservation, which the caller still adds to
			' its list.
			If Not .IsDBNull(2) Then
				idRegle = .GetInt64(2)
			End If
			If idRegle > 0 Then
				objRegle = objRegleDAL.GetRegleConservation(idRegle)
			End If
		End With

		Return objRegle

	End Function
	''' <summary>
	''' Retourne une liste de subdivision.
	''' </summary>
	''' <param name="idconvention"></param>
	''' <param name="type"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection d'objet de type Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirSubdivisionListPar(ByVal idconvention As Long, ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision) As SubdivisionList Implements Ged.DAL.ISubdivisionDAL.ObtenirSubdivisionListPar
		Dim coll As New SubdivisionList
		Dim command As New OracleCommand()
		Dim reader As OracleDataReader = Nothing

		command.CommandType = CommandType.Text
		command.Connection = Me.ConnexionOracle
		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(command)
		command.CommandText = "SELECT IDSUBDIVISION, IDCONVENTION, CODE, DESCRIPTION, IDSUBDGROUPE, TYPE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITRE " &
								"FROM SYGID_SUBDIVISION WHERE IDCONVENTION = :idConvention and type = :type "

		'// Ajouter les parametres de la commande
		OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idconvention)
		OracleCommon.AddParamToCommand(command, "type", OracleDbType.Int32, type.ToString("d"))

		Try
			reader = command.ExecuteReader()

			While reader.Read()
				coll.Add(CreateSubdivisionObjectFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du premier Subdivision ID")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSubdivisionList") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If
			If command IsNot Nothing Then command.Dispose()
		End Try

		Return coll
	End Function
	''' <summary>
	''' Retourne une liste de subdivision.
	''' </summary>
	''' <param name="codeClassifID"></param>
	''' <param name="type"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection d'objet de type Subdivision</item>
	''' </list>
	''' </returns>
	''' <remarks>
	''' </remarks>
	Public Function ObtenirSubdivisionListPar(ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision, ByVal codeClassifID As Long) As SubdivisionList Implements Ged.DAL.ISubdivisionDAL.ObtenirSubdivisionListPar
		Dim coll As New SubdivisionList
		Dim reader As OracleDataReader = Nothing

		' The results are the subdivisions whose group is linked to the classification code
		' through sygid_codeSubdGroupe.
		Dim command As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT IDSUBDIVISION, IDCONVENTION, CODE, DESCRIPTION, IDSUBDGROUPE, TYPE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TITRE " &
						"FROM SYGID_SUBDIVISION WHERE idSubdGroupe IN (SELECT idSubdGroupe FROM sygid_codeSubdGroupe WHERE idCode = :idCodeClassif) AND type = :type", Me.ConnexionOracle)

		'//Liaison à une transaction
		Me.Session.BindToTransaction(command)

		'// Ajouter les parametres de la commande
		OracleCommon.AddParamToCommand(command, "idCodeClassif", OracleDbType.Int64, codeClassifID)
		OracleCommon.AddParamToCommand(command, "type", OracleDbType.Char, type.ToString("d"))

		Try
			reader = command.ExecuteReader()

			While reader.Read()
				coll.Add(CreateSubdivisionObjectFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du premier Subdivision ID")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSubdivisionListPar") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If

			If command IsNot Nothing Then command.Dispose()
		End Try

		Return coll
	End Function

	''' <summary>
	''' Retourne la liste des regle de conservation
	''' </summary>
	''' <param name="IdSubdivision"></param>
	''' <returns>
	''' <list type="bullet">
	'''   <item>Collection de type RegleConservationList</item>
	''' </list>
	''' </returns>
	Public Function ObtenirRegleConservationList(IdSubdivision As Long) As RegleConservationList Implements Ged.DAL.ISubdivisionDAL.ObtenirRegleConservationList
		Dim reglesCollection As New RegleConservationList
		Dim command As New OracleCommand()
		Dim reader As OracleDataReader = Nothing

		command.CommandType = CommandType.Text
		command.Connection = Me.ConnexionOracle

		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(command)
		command.CommandText = "SELECT id, idsubd, idregle FROM SYGID_SUBDREGLE WHERE IDSUBD = :idSubd "
		OracleCommon.AddParamToCommand(command, "idSubd", OracleDbType.Int64, IdSubdivision)
		Try

			reader = command.ExecuteReader()
			While reader.Read()
				'//Ajout de la regle a la collection
				reglesCollection.Add(CreateRegleFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur à la lecture du des regles associé à la Subdivision")
			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirRegleConservation") & ex.Message, ex)
		Finally
			If Not reader Is Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If

			If Not command Is Nothing Then command.Dispose()
		End Try

		Return reglesCollection
	End Function
	''' <summary>
	'''  Met a jour les regle de conservation rattachée a la subdivision passée en parametre
	''' </summary>
	''' <param name="IdSubdivision"></param>
	''' <param name="listIdRegle"></param>
	Public Sub MettreAjourRegleConservationList(IdSubdivision As Long, listIdRegle As System.Collections.Generic.List(Of Long)) Implements Ged.DAL.ISubdivisionDAL.MettreAjourRegleConservationList
		Dim command As OracleCommand = Nothing
		Dim mustCommitTransaction As Boolean

		Dim sqlSuppDroit As String = "DELETE SYGID_SUBDREGLE WHERE IDSUBD = :IdSubdivision"
		Dim sqlInsertDroit As String = "INSERT INTO SYGID_SUBDREGLE (IDSUBD, IDREGLE) values (:idSubd, :idRegle)"

		'// Si aucune transaction n'est en cours, en commencer une
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			mustCommitTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			' Supprimer toutes les règles de cette subdivision
			command = New OracleCommand()
			command.CommandType = CommandType.Text
			command.Connection = Me.ConnexionOracle

			'//enregistre la transaction en cours
			Me.Session.BindToTransaction(command)

			command.CommandText = sqlSuppDroit
			' This delete and the inserts below share one transaction, and the commit happens
			' only after the last insert. A failure at either step therefore leaves the old
			' rule set in place when this method owns the transaction. An empty listIdRegle
			' removes every rule of the subdivision and inserts none.
			OracleCommon.AddParamToCommand(command, "idSubdivision", OracleDbType.Int64, IdSubdivision)
			command.ExecuteNonQuery()
		Catch ex As Exception
			If mustCommitTransaction Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'MettreAjourRegleConservationList'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "MettreAjourRegleConservationList") & ex.Message, ex)
		Finally
			If Not command Is Nothing Then command.Dispose()
		End Try

		Try
			command = New OracleCommand()
			command.CommandType = CommandType.Text
			command.Connection = Me.ConnexionOracle

			'//enregistre la transaction en cours
			Me.Session.BindToTransaction(command)
			command.CommandText = sqlInsertDroit
			For Each idRegle As Long In listIdRegle
				' The command is reused for each rule, so its parameters are cleared every
				' time to keep them from piling up. For example, the list {4, 9} gives two
				' inserts, (IdSubdivision, 4) and (IdSubdivision, 9).
				command.Parameters.Clear()
				OracleCommon.AddParamToCommand(command, "idSubd", OracleDbType.Int64, IdSubdivision)
				OracleCommon.AddParamToCommand(command, "idRegle", OracleDbType.Int64, idRegle)
				command.ExecuteNonQuery()
			Next

			If mustCommitTransaction Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If mustCommitTransaction Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'MettreAjourRegleConservationList'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "MettreAjourRegleConservationList") & ex.Message, ex)
		Finally
			If Not command Is Nothing Then command.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Indique si la règle de conservation est associée à un calendrier
	''' </summary>
	''' <param name="idSubdivision">Identifiant de la subdivision de la règle</param>
	''' <param name="idregle">Identifiant de la règle de conservation</param>
	''' <returns>Booleen</returns>
	''' <remarks>
	''' </remarks>
	Public Function IsRegleConservationAssociateWithCalendrier(ByVal idSubdivision As Long, ByVal idregle As Long) As Boolean Implements Ged.DAL.ISubdivisionDAL.IsRegleConservationAssociateWithCalendrier

		Dim returnValue As Boolean

		' The subdivision matches if it is any one of the calendar's uniform, nominative or
		' specific subdivisions. A count of zero, or a result that does not parse as a number,
		' gives False.
		Dim chaineSql As String = "SELECT COUNT(idObjet) FROM calendrier WHERE calendrier.idRegle = :idregle AND (:idSubdivision IN(IdSubdUniforme, IdSubdnominative, IdSubdspecifique))"
		Dim commandCount As New OracleCommand(chaineSql, Me.ConnexionOracle)

		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(commandCount)

		OracleCommon.AddParamToCommand(commandCount, "idregle", OracleDbType.Int64, idregle)
		OracleCommon.AddParamToCommand(commandCount, "idSubdivision", OracleDbType.Int64, idSubdivision)

		Dim nbreCalendrier As Decimal = 0

		Try
			If Decimal.TryParse(commandCount.ExecuteScalar().ToString, nbreCalendrier) = False Then
				nbreCalendrier = 0
			End If
		Catch ex As Exception
			m_logger.Error("Erreur lors de la lecture de calendrier associé à la règle de conservation", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "IsRegleConservationAssociateWithCalendrier") & ex.Message, ex)
		Finally
			commandCount.Dispose()
		End Try

		If nbreCalendrier > 0 Then
			returnValue = True
		Else
			returnValue = False
		End If

		Return returnValue
	End Function

	''' <summary>
	''' Retourne les subdivisions d'un même type se trouvant dans un intervalle donné
	''' </summary>
	''' <param name="fromSubd"></param>
	''' <param name="toSubd"></param>
	''' <param name="typeSubd"></param>
	''' <param name="idConvList">Identifiants des conventions possibles</param>
	''' <returns>Une liste de string. Chaque string étant un code de subdivision</returns>
	''' <remarks>
	''' </remarks>
	Public Function GetIntervalSubdivisions(ByVal fromSubd As String, ByVal toSubd As String, ByVal typeSubd As String, ByVal idConvList As System.Collections.Generic.List(Of Long)) As System.Collections.Generic.List(Of String) Implements Ged.DAL.ISubdivisionDAL.GetIntervalSubdivisions
		Dim ReturnValue As New System.Collections.Generic.List(Of String)
		Dim command As New OracleCommand()
		Dim reader As OracleDataReader = Nothing

		command.CommandType = CommandType.Text
		command.Connection = Me.ConnexionOracle
		'//enregistre la transaction en cours
		Me.Session.BindToTransaction(command)
		' Both bounds and the column are uppercased, so the range comparison ignores case. The
		' range is inclusive at both ends.
		command.CommandText = " SELECT DISTINCT CODE FROM SYGID_SUBDIVISION WHERE UPPER(CODE) BETWEEN :fromSubd AND :toSubd "

		'Ajout des subd par defaut si necessaire
		If String.IsNullOrEmpty(fromSubd) = True Then
			fromSubd = String.Empty
		End If

		If String.IsNullOrEmpty(toSubd) = True Then
			' With no upper bound, a string of 35 'Z' characters is used, so the range reaches
			' any code that sorts at or below it.
			toSubd = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"
		End If

		' Ajouter les parametres de la commande
		OracleCommon.AddParamToCommand(command, "fromSubd", OracleDbType.Varchar2, fromSubd.ToUpper())
		OracleCommon.AddParamToCommand(command, "toSubd", OracleDbType.Varchar2, toSubd.ToUpper())

		If Not String.IsNullOrEmpty(typeSubd) Then
			command.CommandText &= " AND TYPE = :typeSubd "
			OracleCommon.AddParamToCommand(command, "typeSubd", OracleDbType.Varchar2, typeSubd.ToUpper())
		End If

		' An empty idConvList applies no convention filter. The list must not be Nothing. The
		' ids are inlined as a comma list, for example {3, 7} is built as ",3,7" and trimmed
		' to "3,7".
		If idConvList.Count > 0 Then
			Dim idStringB As New System.Text.StringBuilder

			For Each id As Long In idConvList
				'Ajoute la virgule devant
				idStringB.Append("," & id.ToString)
			Next
			idStringB.Remove(0, 1) 'Enleve la première virgule

			command.CommandText &= " AND idConvention IN (" & idStringB.ToString & ")"
		End If

		Try
			reader = command.ExecuteReader()

			While reader.Read()
				ReturnValue.Add(BaseDAL.EncodeString(reader.GetString(0)))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur ExecuteNonQuery")
			Throw New DALException(String.Format(ERRORMESSAGE, "GetIntervalSubdivisions") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If
			If command IsNot Nothing Then command.Dispose()
		End Try

		Return ReturnValue
	End Function

#End Region

End Class
