' Maps rows of SYGID_CIRCULATION to Circulation objects over Oracle, and leaves the
' object-specific queries and the building of each row's object to subclasses. Insert, update and
' delete bind each Circulation property to a named parameter, stamp the audit properties on the
' entity just before binding them, and run the command through MyTableConfiguration.Handler. Reads
' go through GetListCirculationSelect or a prepared command into GetCirculationList, which calls
' the subclass CreateObject once per row; CreateObject uses CreatePartialObject for the shared
' columns, read by COLS ordinal. Reservation states travel as single characters, converted by the
' two private helpers. Subclasses may replace selectClause, which most of the shared reads build
' on.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public MustInherit Class OracleCirculationDAL
    Inherits BaseDAL
    Implements ICirculationDAL

	'***********************************************************
    '
    '               V A R I A B L E S
    '
    '***********************************************************
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#Region "Variables SQL"

    ''' <summary>
    ''' Column list with the C alias. Its order fixes the reader ordinals in COLS, so a column added
    ''' or moved here must be matched there.
    ''' </summary>
    Friend selectCirculationBase As String = "C.IDCIRCULATION, C.IDCONVENTION, C.RESERVATIONEMPRUNT, C.EMPRUNTEUR, C.TELEPHONE, C.POSTE, C.SORTIE, C.RETOURPREVU, C.RETOUR, C.ENHISTORIQUE, C.CREELE, C.CREEPAR, C.MODIFIELE, C.MODIFIEPAR, C.COURRIEL, C.REMARQUE "
    ''' <summary>
    ''' Same columns without the alias, for the outer query of selectLastRetourPrevu, which reads
    ''' them from a subquery where the C prefix is no longer visible.
    ''' </summary>
    Friend selectCirculationBase2 As String = "IDCIRCULATION, IDCONVENTION, RESERVATIONEMPRUNT, EMPRUNTEUR, TELEPHONE, POSTE, SORTIE, RETOURPREVU, RETOUR, ENHISTORIQUE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, COURRIEL, REMARQUE "
    Friend fromCirculationBase As String = " FROM SYGID_CIRCULATION C "
    ''' <summary>
    ''' Default SELECT for the shared reads. A subclass may reassign it in its constructor, which
    ''' runs after these initializers, to add a join and an extra column.
    ''' </summary>
    Friend selectClause As String = "SELECT " & selectCirculationBase & fromCirculationBase

    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATION WHERE IDCIRCULATION = :idcirculation"
    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so an update never rewrites the creation stamps.
    ''' </summary>
    Private updateClause As String = "UPDATE  SYGID_CIRCULATION " & _
                                " SET   IDCONVENTION = :idconvention, RESERVATIONEMPRUNT = :reservationemprunt, EMPRUNTEUR = :emprunteur, TELEPHONE = :telephone, POSTE = :poste, SORTIE = :sortie, RETOURPREVU = :retourprevu, ENHISTORIQUE = :enhistorique, RETOUR = :retour, courriel = :courriel, remarque = :remarque, MODIFIELE = :Modifiele, MODIFIEPAR = :ModifiePar" & _
                                    " WHERE IDCIRCULATION = :idcirculation"

    ''' <summary>
    ''' {0} takes the extra column's name and {1} takes an inner ordered query. In Oracle, ROWNUM is
    ''' assigned before ORDER BY is applied, so the top row must be picked by an outer query over
    ''' the sorted subquery.
    ''' </summary>
    Protected selectLastRetourPrevu As String = "SELECT " & selectCirculationBase2 & ", {0} FROM " & " ({1}) WHERE ROWNUM = 1 "
    ''' <summary>
    ''' Same template under a second name; subclasses format it with different inner queries.
    ''' </summary>
    Protected selectLastReservation As String = selectLastRetourPrevu

#End Region

    '***********************************************************
    '
    '               C O N S T A N T E S
    '
    '***********************************************************

    Enum COLS
        ''' <summary>
        ''' Ordinals 0 to 15 follow selectCirculationBase. TYPECIRCULATION (16) is the extra column
        ''' a subclass appends after them, for example IDDOSSIERPHYSIQUE.
        ''' </summary>
        IDCIRCULATION
        IDCONVENTION
        RESERVATIONEMPRUNT
        EMPRUNTEUR
        TELEPHONE
        POSTE
        SORTIE
        RETOURPREVU
        RETOUR
        ENHISTORIQUE
        CREELE
        CREEPAR
        MODIFIELE
        MODIFIEPAR
        COURRIEL
        REMARQUE
        TYPECIRCULATION
    End Enum

    '***********************************************************
    '
    '               M E T H O D E S   P U B L I Q U E S
    '
    '***********************************************************


#Region " ICirculation "

	Public MustOverride Function ChercherListeActiveCirculationPar(idType As Long) As System.Collections.Generic.List(Of Circulation) Implements ICirculationDAL.ChercherListeActiveCirculationPar

	Public MustOverride Function GetDernierEmprunt(idtype As Long) As Circulation Implements ICirculationDAL.GetDernierEmprunt

	Public MustOverride Function GetDerniereActiveCirculation(idtype As Long) As Circulation Implements ICirculationDAL.GetDerniereActiveCirculation

	Public MustOverride Function ChercherListeHistoriqueCirculation(idType As Long) As System.Collections.Generic.List(Of Circulation) Implements ICirculationDAL.ChercherListeHistoriqueCirculation

	Public MustOverride Function GetDossierPhysiqueObjetGedList(idConvention As Long, idList As System.Collections.Generic.List(Of Long)) As ArrayList Implements ICirculationDAL.GetDossierPhysiqueObjetGedList

	Public MustOverride Function GetDocumentPhysiqueObjetGedList(idConvention As Long, idList As System.Collections.Generic.List(Of Long)) As ArrayList Implements ICirculationDAL.GetDocumentPhysiqueObjetGedList

	Public MustOverride Function GetContenuSommaireObjetGedList(idConvention As Long, idList As System.Collections.Generic.List(Of Long)) As ArrayList Implements ICirculationDAL.GetContenuSommaireObjetGedList

    ''' <summary>
    ''' Builds the concrete Circulation from the current reader row. GetCirculationList calls it
    ''' once per row.
    ''' </summary>
    Protected MustOverride Function CreateObject(item As IDataReader) As Circulation

	''' <summary>
	''' Inserts one row and writes the key generated by the database back into unite.Id, so callers
	''' and overriding subclasses can use that key as soon as this returns.
	''' </summary>
	Public Overridable Sub CreerUneCirculation(unite As Circulation) Implements ICirculationDAL.CreerUneCirculation
        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerUnDepot")

        Session.BindToTransaction(command)

		' The PL/SQL block wraps the INSERT so that RETURNING can pass the new IDCIRCULATION to
		' the :IDRETURN output parameter. The parameters below are added in the same order as the
		' placeholders here; keep that order, because Oracle's provider binds by position unless
		' binding by name is turned on.
		command.CommandText = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO SYGID_CIRCULATION (IDCONVENTION, RESERVATIONEMPRUNT, EMPRUNTEUR, TELEPHONE, COURRIEL, REMARQUE, POSTE, SORTIE, RETOURPREVU, ENHISTORIQUE, RETOUR, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (:idconvention, :reservationemprunt, :emprunteur, :telephone, :courriel, :remarque, :poste, :sortie, :retourprevu, :enhistorique, :retour, :Creele, :CreePar, :Modifiele, :ModifiePar) " & _
			" returning IDCIRCULATION into :IDRETURN; " & _
			" END; "

		Dim parm As IDataParameter = command.CreateParameter()
		parm.ParameterName = "idconvention"
		parm.Value = unite.IdConvention
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "reservationemprunt"
		' Stored as one character; see convertEtatReservationTo.
		parm.Value = convertEtatReservationTo(unite.ReservationEmprunt)
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "emprunteur"
		parm.Value = unite.Emprunteur
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "telephone"
		parm.Value = unite.Telephone
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "courriel"
		' A Courriel or Remarque that is Nothing is sent as DBNull, so the column is stored as
		' NULL.
		If unite.Courriel Is Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Courriel
		End If
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "remarque"
		If unite.Remarque Is Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Remarque
		End If
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "poste"
		parm.Value = unite.Poste
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "sortie"
		parm.Value = unite.Sortie
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "retourprevu"
		parm.Value = unite.RetourPrevu
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "enhistorique"
		' The flag is stored as the character '1' or '0'; CreatePartialObject reads back only '1'
		' as True.
		parm.Value = IIf(unite.EstHistorique, "1"c, "0"c)
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "retour"
		' A Retour equal to Nothing (the default value of its type) is stored as NULL instead of
		' that default.
		If unite.Retour = Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Retour
		End If
		command.Parameters.Add(parm)

		' Must run before the four audit parameters are bound, because it sets the CreerLe,
		' CreerPar, ModifieLe and ModifiePar values read below.
		unite.ModifyDateCreeUserProperties()

		parm = command.CreateParameter()
		parm.ParameterName = "Creele"
		parm.Value = unite.CreerLe
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "CreePar"
		parm.Value = unite.CreerPar
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "Modifiele"
		parm.Value = unite.ModifieLe
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "ModifiePar"
		parm.Value = unite.ModifiePar
		command.Parameters.Add(parm)

		' An OracleParameter is created here because the generic parameter interface cannot set an
		' Oracle type; Int64 holds the numeric key.
		Dim prmId As New Global.Oracle.DataAccess.Client.OracleParameter
		prmId.OracleDbType = Global.Oracle.DataAccess.Client.OracleDbType.Int64
		prmId.ParameterName = "IDRETURN"
		prmId.Direction = ParameterDirection.Output
		command.Parameters.Add(prmId)

		Try
			MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "CreerUneCirculation")

			' The output value is parsed from its string form; a key of 123 comes back as "123"
			' and becomes 123L.
			unite.Id = Long.Parse(prmId.Value.ToString())
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
		End Try

	End Sub

	''' <summary>
	''' Returns every row that selectClause yields, with no filter. In a subclass that has replaced
	''' selectClause, this means every joined row.
	''' </summary>
	Public Overridable Function GetListeCirculation() As System.Collections.Generic.List(Of Circulation) Implements ICirculationDAL.GetListeCirculation

        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")

        Session.BindToTransaction(command)

		command.CommandText = selectClause

		Return Me.GetCirculationList(command)
    End Function

    ''' <summary>
    ''' Writes all editable columns of the row whose key is unite.Id; the creation stamps keep their
    ''' stored values.
    ''' </summary>
    Public Sub MettreAJourUneCirculation(unite As Circulation) Implements ICirculationDAL.MettreAJourUneCirculation

        Dim command As IDbCommand
        Dim parm As IDataParameter

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAjourUneCirculation")

        Session.BindToTransaction(command)

        command.CommandText = updateClause

        ' CreateParameter adds each parameter with Value Nothing. A property skipped by the checks
        ' below therefore keeps Nothing rather than DBNull; only retour, courriel and remarque are
        ' set to DBNull explicitly.
        parm = CreateParameter(command, "idconvention")
		If (unite.IdConvention <> Nothing) Then
			parm.Value = unite.IdConvention
		End If

		parm = CreateParameter(command, "reservationemprunt")
		parm.Value = convertEtatReservationTo(unite.ReservationEmprunt)

		parm = CreateParameter(command, "emprunteur")
		If (unite.Emprunteur IsNot Nothing) Then
			parm.Value = unite.Emprunteur
		End If

		parm = CreateParameter(command, "telephone")
		If (unite.Telephone IsNot Nothing) Then
			parm.Value = unite.Telephone
		End If

		parm = CreateParameter(command, "poste")
		If (unite.Poste IsNot Nothing) Then
			parm.Value = unite.Poste
		End If

		parm = CreateParameter(command, "sortie")
		parm.Value = unite.Sortie

		parm = CreateParameter(command, "retourprevu")
		parm.Value = (unite.RetourPrevu)

		parm = CreateParameter(command, "enhistorique")
		parm.Value = IIf(unite.EstHistorique, "1"c, "0"c)

		parm = CreateParameter(command, "retour")
		If unite.Retour = Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Retour
		End If

		parm = CreateParameter(command, "courriel")
		If unite.Courriel Is Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Courriel
		End If

		parm = CreateParameter(command, "remarque")
		If unite.Remarque Is Nothing Then
			parm.Value = DBNull.Value
		Else
			parm.Value = unite.Remarque
		End If

		' Refreshes ModifieLe and ModifiePar on the entity before they are bound.
		unite.ModifyDateModifUserProperties()

		parm = command.CreateParameter()
		parm.ParameterName = "Modifiele"
		parm.Value = unite.ModifieLe
		command.Parameters.Add(parm)

		parm = command.CreateParameter()
		parm.ParameterName = "ModifiePar"
		parm.Value = unite.ModifiePar
		command.Parameters.Add(parm)

		' Added last because the WHERE placeholder comes after the whole SET list.
		parm = CreateParameter(command, "idcirculation")
		parm.Value = unite.Id

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "MettreAjourUneCirculation")
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Creates, names and adds a parameter in one step and returns it for the caller to set Value,
    ''' so parameter order follows call order.
    ''' </summary>
    Private Function CreateParameter(aCommand As IDbCommand, variable As String) As IDataParameter
        Dim parm As IDbDataParameter
        parm = aCommand.CreateParameter()
        parm.ParameterName = variable
        parm.Value = Nothing
        aCommand.Parameters.Add(parm)
        Return parm
    End Function

	''' <summary>
	''' Returns the circulation with this key, or Nothing when no row matches. More than one
	''' matching row also gives Nothing.
	''' </summary>
	Public Function ObtenirUneCirculation(id As Long) As Circulation Implements ICirculationDAL.ObtenirUneCirculation

        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirUneCirculation")

        Session.BindToTransaction(command)

		command.CommandText = selectClause + " WHERE C.IDCIRCULATION = :id"

		Dim parm As IDataParameter = command.CreateParameter()
		parm.ParameterName = "id"
		parm.Value = id
		command.Parameters.Add(parm)

		Dim uniteObtenu As Circulation = Nothing

        Dim list As System.Collections.Generic.List(Of Circulation)

        list = Me.GetCirculationList(command)

        If list.Count = 1 Then
            uniteObtenu = list(0)
        End If

        If Not command Is Nothing Then
            command.Dispose()
        End If

        Return uniteObtenu

    End Function

	''' <summary>
	''' Deletes by unite.Id alone; no other property is read.
	''' </summary>
	Public Overridable Sub SupprimerUneCirculation(unite As Circulation) Implements ICirculationDAL.SupprimerUneCirculation

		Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "supprimerUneCirculation")

        Session.BindToTransaction(command)

		command.CommandText = deleteClause

		Dim parm As IDataParameter = command.CreateParameter()
		parm.ParameterName = "idcirculation"
		parm.Value = unite.Id
		command.Parameters.Add(parm)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "SupprimerUneCirculation")
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

	End Sub

	''' <summary>
	''' Same mapping as the parameterless overload, narrowed to one convention.
	''' </summary>
	Public Overridable Function GetListeCirculation(idConvention As Long) As System.Collections.Generic.List(Of Circulation) Implements ICirculationDAL.GetListeCirculation

        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")

        Session.BindToTransaction(command)

		command.CommandText = selectClause & " WHERE C.IDCONVENTION = :idconvention "

		Dim parm As IDataParameter = command.CreateParameter()
		parm.ParameterName = "idconvention"
		parm.Value = idConvention
		command.Parameters.Add(parm)

		Return Me.GetCirculationList(command)

    End Function

	''' <summary>
	''' The idType argument is not used here, and every circulation is returned; subclasses override
	''' this to filter by their object.
	''' </summary>
	Public Overridable Function ChercherListeCirculationPar(idType As Long) As System.Collections.Generic.List(Of Circulation) Implements ICirculationDAL.ChercherListeCirculationPar

		Return Me.GetListeCirculation()

    End Function

	''' <summary>
	''' True when the query finds no row in state 'E' for the value bound as :idtype.
	''' </summary>
	Public Overridable Function EstEmpruntable(typeId As Long) As Boolean Implements ICirculationDAL.EstEmpruntable

		Return Me.GetListCirculationSelect(typeId, selectClause & " WHERE C.IDCIRCULATION = :idtype and C.RESERVATIONEMPRUNT = 'E' ").Count() = 0

	End Function

#End Region

    '***********************************************************
    '
    '               M E T H O D E S   P R O T E G E E S
    '
    '***********************************************************

    Protected Sub CreatePartialObject(item As IDataReader, circObj As Circulation)

        ' Fills the columns shared by every circulation, reading by COLS ordinal. A NULL column
        ' leaves the property at its current value.
        With circObj
            ' The key is read without a NULL check, so any query feeding this method must return a
            ' non-NULL IDCIRCULATION at ordinal 0.
            .Id = item.GetInt64(COLS.IDCIRCULATION)

            If Not item.IsDBNull(COLS.IDCONVENTION) Then
                .IdConvention = item.GetInt64(COLS.IDCONVENTION)
            End If

            If Not item.IsDBNull(COLS.RESERVATIONEMPRUNT) Then
                ' The stored string passes through EncodeString and is narrowed to a Char for the
                ' converter, which compares a single character.
                .ReservationEmprunt = convertCharToEtatReservation(BaseDAL.EncodeString(item.GetString(COLS.RESERVATIONEMPRUNT)))
            End If

            If Not item.IsDBNull(COLS.EMPRUNTEUR) Then
                .Emprunteur = BaseDAL.EncodeString(item.GetString(COLS.EMPRUNTEUR))
            End If

            If Not item.IsDBNull(COLS.TELEPHONE) Then
                .Telephone = BaseDAL.EncodeString(item.GetString(COLS.TELEPHONE))
            End If

            If Not item.IsDBNull(COLS.POSTE) Then
                .Poste = BaseDAL.EncodeString(item.GetString(COLS.POSTE))
            End If

            If Not item.IsDBNull(COLS.SORTIE) Then
                .Sortie = item.GetDateTime(COLS.SORTIE)
            End If

            If Not item.IsDBNull(COLS.RETOURPREVU) Then
                .RetourPrevu = item.GetDateTime(COLS.RETOURPREVU)
            End If

            If Not item.IsDBNull(COLS.ENHISTORIQUE) Then
                .EstHistorique = (item.GetString(COLS.ENHISTORIQUE) = "1")
            End If

            If Not item.IsDBNull(COLS.CREELE) Then
                .CreerLe = item.GetDateTime(COLS.CREELE)
            End If

            If Not item.IsDBNull(COLS.CREEPAR) Then
                .CreerPar = BaseDAL.EncodeString(item.GetString(COLS.CREEPAR))
            End If

            If Not item.IsDBNull(COLS.MODIFIELE) Then
                .ModifieLe = item.GetDateTime(COLS.MODIFIELE)
            End If

            If Not item.IsDBNull(COLS.MODIFIEPAR) Then
                .ModifiePar = BaseDAL.EncodeString(item.GetString(COLS.MODIFIEPAR))
            End If

            If Not item.IsDBNull(COLS.RETOUR) Then
                .Retour = item.GetDateTime(COLS.RETOUR)
            End If

            If Not item.IsDBNull(COLS.COURRIEL) Then
                .Courriel = BaseDAL.EncodeString(item.GetString(COLS.COURRIEL))
            End If

            If Not item.IsDBNull(COLS.REMARQUE) Then
                .Remarque = BaseDAL.EncodeString(item.GetString(COLS.REMARQUE))
            End If
        End With

    End Sub

    ''' <summary>
    ''' Maps EMPRUNTE, RESERVE and ANNULE to 'E', 'R' and 'A'. Any other state, RETOUR included, is
    ''' stored as 'L'.
    ''' </summary>
    Private Function convertEtatReservationTo(etat As Circulation.ETATRESERVATION) As Char
        Dim valeurDefaut As Char = "L"
        Select Case etat
            Case Circulation.ETATRESERVATION.EMPRUNTE
                Return "E"
            Case Circulation.ETATRESERVATION.RESERVE
                Return "R"
            Case Circulation.ETATRESERVATION.ANNULE
                Return "A"
            Case Else
                Return valeurDefaut
        End Select
    End Function

    ''' <summary>
    ''' Reverse mapping: 'E', 'R' and 'A' give back their states, and any other character, such as
    ''' 'L', gives RETOUR, so RETOUR round-trips through 'L'.
    ''' </summary>
    Private Function convertCharToEtatReservation(value As Char) As Circulation.ETATRESERVATION
        If value = "E"c Then
            Return Circulation.ETATRESERVATION.EMPRUNTE
        ElseIf value = "R"c Then
            Return Circulation.ETATRESERVATION.RESERVE
        ElseIf value = "A"c Then
            Return Circulation.ETATRESERVATION.ANNULE
        End If
        Return Circulation.ETATRESERVATION.RETOUR
    End Function

    ''' <summary>
    ''' Runs the reader and builds one Circulation per row through CreateObject, keeping reader
    ''' order. An empty result gives an empty list, not Nothing. The command passed in is always
    ''' disposed here, so callers must not run it again.
    ''' </summary>
    Protected Function GetCirculationList(aCommand As IDbCommand) As System.Collections.Generic.List(Of Circulation)

        Dim result As System.Collections.Generic.List(Of Circulation) = New List(Of Circulation)

        Dim reader As IDataReader = Nothing

        Try
            reader = aCommand.ExecuteReader()

            While reader.Read()
                Dim item As Circulation

                item = CreateObject(reader)

                result.Add(item)
            End While

        Catch exc As Exception

            ' A failure in the query or in CreateObject is logged and rethrown as the exception
            ' built by GetDALException, so no partial list is ever returned.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetCirculationList'", exc)

            Throw MyTableConfiguration.GetDALException("GetListeCirculation", exc)
        Finally
            If Not reader Is Nothing AndAlso
              Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If

            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
        End Try

        Return result

    End Function

	''' <summary>
	''' Appends a WHERE fragment to the current selectClause. The fragment must hold exactly one
	''' placeholder, which GetListCirculationSelect fills with idType.
	''' </summary>
	Protected Function GetListCirculationBy(idType As Long, where As String) As System.Collections.Generic.List(Of Circulation)

		Return Me.GetListCirculationSelect(idType, selectClause & where)

	End Function

	''' <summary>
	''' Runs any SQL text with a single parameter, named idtype and holding idType, and returns the
	''' mapped rows. SQL with more placeholders cannot go through here.
	''' </summary>
	Protected Function GetListCirculationSelect(idType As Long, sqlSelect As String) As System.Collections.Generic.List(Of Circulation)

		Dim command As IDbCommand

		command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")

		Session.BindToTransaction(command)

		command.CommandText = sqlSelect

		Dim parm As IDataParameter = command.CreateParameter()
		parm.ParameterName = "idtype"
		parm.Value = idType
		command.Parameters.Add(parm)

		Return Me.GetCirculationList(command)

	End Function

End Class
