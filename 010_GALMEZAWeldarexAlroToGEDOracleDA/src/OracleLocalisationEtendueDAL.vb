' Persists and queries the rows of SYGID_LOCALISATIONETENDUE through the session's connection, and
' binds each command to the session transaction before it runs. Create, update and delete build
' parameterised statements field by field. The create path runs a PL/SQL block whose RETURNING
' output writes the id assigned by the database back into the object. The simple lookups pass
' their command to ObtenirItems, which maps each row to a LocalisationEtendue and disposes the
' command. The Find methods run a count query and then a sorted query on their own OracleCommands,
' reading rows only until the requested page is filled, and every row read follows the
' twelve-column order set in selectClause.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.OleDb
Imports System.Text
Imports System.ComponentModel


'''<summary>
''' Cette classe permet de réaliser les opérations CRUD pour le type LocalisationEtendue
''' </summary>
Public Class OracleLocalisationEtendueDAL : Inherits BaseDAL : Implements ILocalisationEtendueDAL

    ''' <summary>
    ''' Shared by all instances; the read paths that catch exceptions log them here before
    ''' rethrowing them as DALException.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' Le constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Twelve columns are decoded by position in ObtenirItems and
    ''' CreateLocalisationEtendueFromDataReader, and the inline queries of the two Libre methods
    ''' repeat the same list, so adding or reordering a column means changing all four places. ETAT
    ''' is a correlated count of the containers that reference the location. The left join keeps
    ''' locations with no depot and gives them a null depot code in column 11. Callers append their
    ''' own WHERE and ORDER BY, so the clause ends without either.
    ''' </summary>
    Private selectClause As String = "SELECT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT  COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"

    ''' <summary>
    ''' Anonymous PL/SQL block: the insert's RETURNING clause puts the new IDLOCALISATIONETENDUE
    ''' into the :IDRETURN bind, which CreerLocalisationEtendue reads back through an output
    ''' OracleParameter.
    ''' </summary>
    Private insertClause As String = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO SYGID_LOCALISATIONETENDUE (IDCONVENTION, CODE, DESCRIPTION,  IDDEPOT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TJRSDISPONIBLE) VALUES (:idconvention, :code, :description, :iddepot, :Creele, :CreePar, :Modifiele, :ModifiePar, :tjrsdisponible) returning IDLOCALISATIONETENDUE into :IDRETURN; END; "

    ''' <summary>
    ''' Rewrites the editable columns and the modification audit pair only; CREELE and CREEPAR are
    ''' not in the SET list, so they keep the values written at insert.
    ''' </summary>
    Private updateClause As String = "UPDATE SYGID_LOCALISATIONETENDUE SET IDCONVENTION = :idconvention, CODE = :code , DESCRIPTION = :description,  IDDEPOT = :iddepot, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, TJRSDISPONIBLE=:tjrsdisponible WHERE IDLOCALISATIONETENDUE = :idlocalisationetendue "

    Private deleteClause As String = "DELETE FROM SYGID_LOCALISATIONETENDUE WHERE IDLOCALISATIONETENDUE = :idlocalisationetendue "

    ''' <summary>
    ''' Uses the same FROM and depot join as selectClause, so a filter on D.Code appended by
    ''' FindLocalisationEtendueByDepot works in both the count and the page query, and totalRecords
    ''' agrees with the rows that are paged.
    ''' </summary>
    Private selectCountClause As String = "SELECT count(*) FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"

    ''' <summary>
    ''' Cette fonction enregistre une localisationetendue
    ''' </summary>
    ''' <param name="objet">localisationetendue</param>
    ''' <remarks></remarks>
    Public Sub CreerLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.CreerLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerLocalisationEtendue")
        Session.BindToTransaction(command)
        command.CommandText = insertClause

        Dim param As IDataParameter = command.CreateParameter()
        param.ParameterName = "idconvention"
        ' An IdConvention of 0 is treated as unset and Nothing is bound instead of the number. IIf
        ' evaluates both branches and returns Object, so the value is boxed either way.
        param.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, Nothing)
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "code"
        param.Value = objet.Code
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "description"
        param.Value = objet.Description
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "iddepot"
        ' Only a strictly positive IdDepot is bound; 0 or a negative id becomes Nothing. This lets
        ' a location be stored without a depot, which the left join in selectClause tolerates on
        ' reading.
        param.Value = IIf(objet.IdDepot > 0, objet.IdDepot, Nothing)
        command.Parameters.Add(param)

        ' Called before the four audit parameters read CreerLe, CreerPar, ModifieLe and
        ' ModifiePar, so whatever it sets on objet is what gets written. Moving it below those
        ' lines would bind the previous values.
        objet.ModifyDateCreeUserProperties()
        param = command.CreateParameter()
        param.ParameterName = "Creele"
        param.Value = objet.CreerLe
        command.Parameters.Add(param)
        param = command.CreateParameter()
        param.ParameterName = "CreePar"
        param.Value = objet.CreerPar
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "Modifiele"
        param.Value = objet.ModifieLe
        command.Parameters.Add(param)
        param = command.CreateParameter()
        param.ParameterName = "ModifiePar"
        param.Value = objet.ModifiePar
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "TjrsDisponible"
        ' The flag is stored as the character "1" or "0". GetBoolValue and the TJRSDISPONIBLE =
        ' '1' test of the Libre queries read it back in that form.
        If objet.TjrsDisponible Then
            param.Value = "1"
        Else
            param.Value = "0"
        End If
        command.Parameters.Add(param)

        ' Built as an OracleParameter rather than through command.CreateParameter so that its type
        ' can be set to OracleDbType.Int64 for the id produced by the RETURNING clause.
        Dim parameter As New OracleParameter()
        parameter.OracleDbType = OracleDbType.Int64
        parameter.ParameterName = "IDRETURN"
        parameter.Direction = ParameterDirection.Output
        command.Parameters.Add(parameter)

        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "CreerLocalisationEtendue ")
        ' After execution the output parameter holds the new id. It is parsed through its string
        ' form into a Long and stored on objet, so the caller's instance carries its key once the
        ' call returns.
        objet.IdLocalisationEtendue = Long.Parse(parameter.Value.ToString())
        If (Not command Is Nothing) Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Cette fonction met à jour le contenu d'une localisation
    ''' </summary>
    ''' <param name="objet">localisationetendue</param>
    ''' <remarks></remarks>
    Public Sub MettreAJourLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.MettreAJourLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAJourLocalisation")
        Session.BindToTransaction(command)
        command.CommandText = updateClause

        Dim param As IDataParameter = command.CreateParameter()
        param.ParameterName = "idconvention"
        param.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, Nothing)
        command.Parameters.Add(param)
        param = command.CreateParameter()
        param.ParameterName = "code"
        param.Value = objet.Code
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "description"
        param.Value = objet.Description
        command.Parameters.Add(param)


        param = command.CreateParameter()
        param.ParameterName = "iddepot"
        ' Same depot rule as on insert: 0 or a negative id clears IDDEPOT rather than keeping the
        ' old value.
        param.Value = IIf(objet.IdDepot > 0, objet.IdDepot, Nothing)
        command.Parameters.Add(param)

        ' Only the modification audit pair is refreshed, before ModifieLe and ModifiePar are read
        ' into parameters; the creation pair is neither refreshed nor sent.
        objet.ModifyDateModifUserProperties()


        param = command.CreateParameter()
        param.ParameterName = "Modifiele"
        param.Value = objet.ModifieLe
        command.Parameters.Add(param)
        param = command.CreateParameter()
        param.ParameterName = "ModifiePar"
        param.Value = objet.ModifiePar
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "TjrsDisponible"
        If objet.TjrsDisponible Then
            param.Value = "1"
        Else
            param.Value = "0"
        End If
        command.Parameters.Add(param)

        ' The key is added last, in the placeholder order of updateClause. If no row has this id,
        ' the update changes nothing and the returned row count is not examined.
        param = command.CreateParameter()
        param.ParameterName = "idlocalisationetendue"
        param.Value = objet.IdLocalisationEtendue
        command.Parameters.Add(param)
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "MettreAJourLocalisatinEtendue")
        If (Not command Is Nothing) Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Cette fonction retourne la liste des localisations étendues d'une convention donnée
    ''' </summary>
    ''' <param name="idconvention">Identifiant de la convention</param>
    ''' <returns>Liste des localisations étendues</returns>
    ''' <remarks></remarks>
    Public Function ObtenirListeLocalisationEtenduePar(ByVal idconvention As Long) As System.Collections.Generic.List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirListeLocalisationEtenduePar
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(command)
        ' The convention filter is appended to selectClause; a convention with no locations yields
        ' an empty list, not Nothing.
        command.CommandText = selectClause & " WHERE L.IDCONVENTION = :idconvention "
        Dim param2 As IDataParameter = command.CreateParameter()
        param2.ParameterName = "idconvention"
        param2.Value = idconvention
        command.Parameters.Add(param2)
        ' ObtenirItems takes over the command and disposes it, so it is not touched again here.
        Return ObtenirItems(command)
    End Function

    ''' <summary>
    ''' Cette fonction supprime une localisationetendue donnée en paramètre
    ''' correspondant à un identifiant
    ''' </summary>
    ''' <param name="objet">localisationetendue</param>
    ''' <remarks></remarks>
    Public Sub SupprimerLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.SupprimerLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "SupprimerLocalisationEtendue")
        Session.BindToTransaction(command)
        command.CommandText = deleteClause
        Dim param As IDataParameter = command.CreateParameter()
        param.ParameterName = "idlocalisationetendue"
        ' Only the id of objet is used and its other properties are ignored. The affected-row
        ' count from ExecuteNonQuery is not examined, so an id that matches nothing is not
        ' reported from here.
        param.Value = objet.IdLocalisationEtendue
        command.Parameters.Add(param)
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "SupprimerLocalisationEtendue")
        If (Not command Is Nothing) Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Cette fonction permet de récupérer d'obtenir une locallisation etendue à partir
    ''' de son identifiant
    ''' </summary>
    ''' <param name="idLocal">identifant de la locallisationeetendue</param>
    ''' <returns>une objet de type Localissation etendue correspondant à ce identifiant</returns>
    ''' <remarks></remarks>
    Public Function ObtenirLocalisationEtendue(ByVal idLocal As Long) As LocalisationEtendue Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(command)
        command.CommandText = selectClause & " WHERE IDLOCALISATIONETENDUE = :idlocalisation "
        Dim param2 As IDataParameter = command.CreateParameter()
        param2.ParameterName = "idlocalisation"
        param2.Value = idLocal
        command.Parameters.Add(param2)
        ' The command is disposed inside ObtenirItems, as in the list lookup.
        Dim list As List(Of LocalisationEtendue) = ObtenirItems(command)
        Dim localisation As LocalisationEtendue = Nothing
        ' The filter is on the primary key, so at most one row is expected. With no match the
        ' method returns Nothing, which callers must test for.
        If list.Count > 0 Then
            localisation = list(0)
        End If
        Return localisation
    End Function
    ''' <summary>
    ''' Cette fonction est utilisée pour récupére la liste des differents objets contenus dans
    ''' la table SYGID_LOCALISATIONETENDUE.
    ''' </summary>
    ''' <param name="acommand">une commande de type IDbCommand</param>
    ''' <returns>Une liste d'objets de type LocalisationEtendue.</returns>
    ''' <remarks></remarks>
    Protected Function ObtenirItems(ByVal acommand As IDbCommand) As List(Of LocalisationEtendue)
        ' Runs the caller's command and maps each row by column position into a new
        ' LocalisationEtendue. The command is disposed in Finally, so callers must pass a fresh
        ' command and not use it afterwards. Any failure, including a type mismatch on a column,
        ' is logged and rethrown as DALException with the original exception as inner.
        Dim dataReader As IDataReader = Nothing
        Dim list As New List(Of LocalisationEtendue)
        Try
            dataReader = acommand.ExecuteReader()
            While dataReader.Read()
                Dim item As New LocalisationEtendue()
                ' Column 0 has no null check; the key is read straight as Int64.
                item.IdLocalisationEtendue = dataReader.GetInt64(0)
                If Not dataReader.IsDBNull(1) Then
                    ' Read as Decimal and converted to Long through its string form, e.g. 42 gives
                    ' "42" and then 42.
                    item.IdConvention = Long.Parse(dataReader.GetDecimal(1).ToString())
                End If
                If Not dataReader.IsDBNull(2) Then
                    item.Code = EncodeString(dataReader.GetString(2))
                End If
                If Not dataReader.IsDBNull(3) Then
                    item.Description = EncodeString(dataReader.GetString(3))
                End If
                If Not dataReader.IsDBNull(4) Then
                    ' Column 4 is the container count from the correlated subquery, read through
                    ' GetValue so that the numeric type returned for COUNT(*) does not matter.
                    ' Three containers give 3 > 0 and OCCCUPE; zero gives LIBRE.
                    If Long.Parse(dataReader.GetValue(4).ToString()) > 0 Then
                        item.EtatCourant = LocalisationEtendue.ETAT.OCCCUPE
                    Else
                        item.EtatCourant = LocalisationEtendue.ETAT.LIBRE
                    End If
                End If
                If Not dataReader.IsDBNull(5) Then
                    item.IdDepot = dataReader.GetInt64(5)
                End If

                If Not dataReader.IsDBNull(6) Then
                    item.CreerLe = dataReader.GetDateTime(6)
                End If

                If Not dataReader.IsDBNull(7) Then
                    item.CreerPar = EncodeString(dataReader.GetString(7))
                End If


                If Not dataReader.IsDBNull(8) Then
                    item.ModifieLe = dataReader.GetDateTime(8)
                End If

                If Not dataReader.IsDBNull(9) Then
                    item.ModifiePar = EncodeString(dataReader.GetString(9))
                End If


                ' No null check is needed here: GetBoolValue maps a null flag to False.
                item.TjrsDisponible = GetBoolValue(dataReader, 10)
                If Not dataReader.IsDBNull(11) Then

                    ' Column 11 is D.CODE from the depot join; it is null when the location has no
                    ' depot, and Depot is then left unset.
                    item.Depot = EncodeString(dataReader.GetString(11))
                End If
                list.Add(item)
            End While
        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", e)
            Throw New DALException("obtenirListeLocalisationEtendue", e)
        Finally
            ' The reader is closed only if it was opened. The command is disposed even when
            ' ExecuteReader itself failed and no reader exists.
            If (Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not acommand Is Nothing) Then acommand.Dispose()
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Connexion a la Bd
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' This is a direct cast, so it throws InvalidCastException if Session.Connection is
            ' not an OracleConnection. The four Find methods and IsExistLocalisationEtendue all
            ' depend on it because they build OracleCommand objects directly.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Cette fonction retourne la liste des localisationetendue libres associées a une convention
    ''' </summary>
    ''' <param name="idconvention">identifiant de la convention</param>
    ''' <returns>La liste des localisationetendue associée a une convention</returns>
    ''' <remarks></remarks>
    Public Function ObtenirLocalisationEtendueLibre(ByVal idconvention As Long) As List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendueLibre
        ' The left join to SYGID_CONTENANT keeps a location when no container references it
        ' (C.IDLOCALISATIONETENDUE IS NULL), or when its TJRSDISPONIBLE flag is '1' whatever its
        ' containers. A flagged location with three containers yields three joined rows with
        ' identical selected columns, which DISTINCT collapses into one. The column list repeats
        ' selectClause so that ObtenirItems can map it.
        Dim requete As String = "SELECT DISTINCT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_CONTENANT C ON L.IDLOCALISATIONETENDUE = C.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT WHERE  (L.IDCONVENTION = :idconvention) AND (C.IDLOCALISATIONETENDUE IS NULL OR L.TJRSDISPONIBLE = '1') "

        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(command)
        command.CommandText = requete
        Dim param2 As IDataParameter = command.CreateParameter()
        param2.ParameterName = "idconvention"
        param2.Value = idconvention
        command.Parameters.Add(param2)
        Return Me.ObtenirItems(command)
    End Function

    ''' <summary>
    ''' Cette fonction retourne la liste des localisationetendue libres associées a une convention et a un depot
    ''' </summary>
    ''' <param name="idconvention">identifiant de la convention</param>
    ''' <param name="depot">identifiant du depot</param>
    ''' <returns>La liste des localisationetendue associée a une convention</returns>
    ''' <remarks></remarks>
    Public Function ObtenirLocalisationEtendueLibreParDepot(ByVal idconvention As Long, ByVal depot As Long) As List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendueLibreParDepot
        ' Applies the same rule as ObtenirLocalisationEtendueLibre, plus D.IDDEPOT = :depot. That
        ' condition tests the outer-joined depot table, so a location without a depot has a null
        ' D.IDDEPOT and is never returned.
        Dim requete As String = "SELECT DISTINCT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_CONTENANT C ON L.IDLOCALISATIONETENDUE = C.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT WHERE (L.IDCONVENTION = :idconvention) AND (C.IDLOCALISATIONETENDUE IS NULL OR L.TJRSDISPONIBLE = '1') AND  D.IDDEPOT = :depot"

        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Dim param2 As IDataParameter = command.CreateParameter()
        Dim param As IDataParameter = command.CreateParameter()
        command.CommandText = requete
        Session.BindToTransaction(command)
        param2.ParameterName = "idconvention"
        param2.Value = idconvention
        command.Parameters.Add(param2)

        param.ParameterName = "depot"
        param.Value = depot
        command.Parameters.Add(param)
        Return ObtenirItems(command)
    End Function
    ''' <summary>
    ''' Maps the current row of a reader already advanced by Read, with the same positions and null
    ''' rules as the loop in ObtenirItems. It neither advances nor closes the reader, so the Find
    ''' methods keep control of paging.
    ''' </summary>
    Private Function CreateLocalisationEtendueFromDataReader(ByVal reader As IDataReader) As LocalisationEtendue
        Dim currentItem As New LocalisationEtendue()
        currentItem.IdLocalisationEtendue = reader.GetInt64(0)
        If Not reader.IsDBNull(1) Then currentItem.IdConvention = Long.Parse(reader.GetDecimal(1).ToString())
        If Not reader.IsDBNull(2) Then currentItem.Code = EncodeString(reader.GetString(2))
        If Not reader.IsDBNull(3) Then currentItem.Description = EncodeString(reader.GetString(3))
        If Not reader.IsDBNull(4) Then
            If Long.Parse(reader.GetValue(4).ToString()) > 0 Then
                currentItem.EtatCourant = LocalisationEtendue.ETAT.OCCCUPE
            Else
                currentItem.EtatCourant = LocalisationEtendue.ETAT.LIBRE
            End If
        End If
        If Not reader.IsDBNull(5) Then currentItem.IdDepot = reader.GetInt64(5)
        If Not reader.IsDBNull(6) Then currentItem.CreerLe = reader.GetDateTime(6)
        If Not reader.IsDBNull(7) Then currentItem.CreerPar = EncodeString(reader.GetString(7))
        If Not reader.IsDBNull(8) Then currentItem.ModifieLe = reader.GetDateTime(8)
        If Not reader.IsDBNull(9) Then currentItem.ModifiePar = EncodeString(reader.GetString(9))
        currentItem.TjrsDisponible = GetBoolValue(reader, 10)

        If Not reader.IsDBNull(11) Then currentItem.Depot = EncodeString(reader.GetString(11))

        Return currentItem
    End Function

    ''' <summary>
    ''' Returns one page of a convention's locations whose lower-cased code matches the pattern,
    ''' sorted by code, and sets totalRecords from a separate count over the same filter. A zero
    ''' count returns the empty list without running the page query. A null Code fails on IndexOfAny
    ''' inside the Try and surfaces as DALException.
    ''' </summary>
    Public Function FindLocalisationEtendueByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByCode
        Dim command As OracleCommand = Nothing, commandcount As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of LocalisationEtendue)
        Try
            commandcount = New OracleCommand
            ' Unlike the CRUD methods, the Find methods create their OracleCommand directly on
            ' DataSourceConnection rather than through MyTableConfiguration.Handler.
            commandcount.Connection = Me.DataSourceConnection
            Session.BindToTransaction(commandcount)
            commandcount.CommandType = CommandType.Text
            ' BindByName makes the order of the AddParamToCommand calls irrelevant. This matters
            ' here because IdConvention is added before Code although it comes after it in the
            ' text.
            commandcount.BindByName = True

            commandcount.CommandText = selectCountClause & " where lower(L.Code) like :Code AND L.IDCONVENTION = :IdConvention "

            'ajoute les param
            OracleCommon.AddParamToCommand(commandcount, "IdConvention", OracleDbType.Int64, idConvention)

            'ajoute les param
            If Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                ' Without % or _ the input becomes a case-insensitive prefix search: "AB" gives
                ' "ab%". An empty string gives "%", which matches every non-null code.
                OracleCommon.AddParamToCommand(commandcount, "Code", OracleDbType.Varchar2, Code.ToLower() + "%")
            Else
                ' A pattern that already contains a wildcard is used as typed, only lower-cased:
                ' "a_1" matches a three-character code such as "A01".
                OracleCommon.AddParamToCommand(commandcount, "Code", OracleDbType.Varchar2, Code.ToLower())
            End If

            ' The count covers every match in the convention, not just the requested page.
            totalRecords = CType(commandcount.ExecuteScalar(), Integer)
            ' With no match, totalRecords stays 0 and the second query is never built.
            If totalRecords <= 0 Then Return result
            '*****************************************************************
            command = New OracleCommand
            command.Connection = Me.DataSourceConnection
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            command.BindByName = True

            ' Uses the count's filter plus an ascending sort on L.Code, so successive pageIndex
            ' values walk the same ordering.
            command.CommandText = selectClause & " where lower(L.Code) like :Code AND L.IDCONVENTION = :IdConvention order by L.Code asc"

            'ajoute les param
            OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

            'ajoute les param
            If Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                OracleCommon.AddParamToCommand(command, "Code", OracleDbType.Varchar2, Code.ToLower() + "%")
            Else
                OracleCommon.AddParamToCommand(command, "Code", OracleDbType.Varchar2, Code.ToLower())
            End If

            dataReader = command.ExecuteReader()

            Dim currentRecord As Integer = 0
            ' Paging is done on the client by skipping rows. pageSize 20 and pageIndex 2 give
            ' startRecord 40 and endRecord 59: rows 0 to 39 are read and discarded, rows 40 to 59
            ' are mapped, and the loop stops after row 59.
            Dim startRecord As Integer = pageSize * pageIndex
            Dim endRecord As Integer = startRecord + pageSize - 1
            While dataReader.Read()
                If currentRecord >= startRecord Then
                    Dim currentItem As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(dataReader)
                    result.Add(currentItem)
                End If
                currentRecord += 1
                If currentRecord > endRecord Then
                    ' Once the page is full, the rest of the query is cancelled and the loop left,
                    ' so the remaining rows are not read. A page past the end reads every row and
                    ' returns an empty list.
                    command.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            ' The reader is closed before either command is disposed. The Nothing checks let this
            ' run whichever step failed, including an early Return after the count.
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not command Is Nothing) Then command.Dispose()
            If (Not commandcount Is Nothing) Then commandcount.Dispose()
        End Try


        Return result
    End Function
    ''' <summary>
    ''' Same count-then-page flow as FindLocalisationEtendueByCode, but it filters on the
    ''' lower-cased description instead of the code.
    ''' </summary>
    Public Function FindLocalisationEtendueByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByDescription
        Dim command As OracleCommand = Nothing, commandcount As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of LocalisationEtendue)
        Try
            commandcount = New OracleCommand
            commandcount.Connection = DataSourceConnection
            Session.BindToTransaction(commandcount)
            commandcount.CommandType = CommandType.Text
            commandcount.BindByName = True

            commandcount.CommandText = selectCountClause & " where lower(L.Description) like :Description AND L.IDCONVENTION = :IdConvention "

            'ajoute les param
            OracleCommon.AddParamToCommand(commandcount, "IdConvention", OracleDbType.Int64, idConvention)


            'ajoute les param
            If Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                ' Same pattern rule as the code search: "door" becomes "door%", while a value
                ' holding % or _ is kept as typed, lower-cased.
                OracleCommon.AddParamToCommand(commandcount, "Description", OracleDbType.Varchar2, Description.ToLower() + "%")
            Else
                OracleCommon.AddParamToCommand(commandcount, "Description", OracleDbType.Varchar2, Description.ToLower())
            End If

            totalRecords = CType(commandcount.ExecuteScalar(), Integer)
            If totalRecords <= 0 Then Return result
            '*****************************************************************
            command = New OracleCommand
            command.Connection = DataSourceConnection
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            command.BindByName = True

            ' Sorted by Description rather than by code; the paging loop below matches the code
            ' search.
            command.CommandText = selectClause & " where lower(L.Description) like :Description AND L.IDCONVENTION = :IdConvention order by Description asc"

            'ajoute les param
            OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

            'ajoute les param
            If Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                OracleCommon.AddParamToCommand(command, "Description", OracleDbType.Varchar2, Description.ToLower() + "%")
            Else
                OracleCommon.AddParamToCommand(command, "Description", OracleDbType.Varchar2, Description.ToLower())
            End If

            dataReader = command.ExecuteReader()

            Dim currentRecord As Integer = 0
            ' For example, pageSize 10 and pageIndex 0 give rows 0 to 9.
            Dim startRecord As Integer = pageSize * pageIndex
            Dim endRecord As Integer = startRecord + pageSize - 1

            While dataReader.Read()
                If currentRecord >= startRecord Then
                    Dim currentItem As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(dataReader)

                    result.Add(currentItem)
                End If

                currentRecord += 1
                If currentRecord > endRecord Then
                    command.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not command Is Nothing) Then command.Dispose()
            If (Not commandcount Is Nothing) Then commandcount.Dispose()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' totalRecords counts every location the filter selects; the page is read from the same
    ''' filter.
    ''' </summary>
    Public Function FindLocalisationEtendueByEtat(ByVal Etat As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByEtat
        Dim command As OracleCommand = Nothing, commandcount As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of LocalisationEtendue)
        ' Etat "0" appends "= 0" and selects locations that no container references. Any other
        ' value, including "1" or an empty string, appends "> 0" and selects occupied ones. Both
        ' queries use this one string, and only :IdConvention is bound.
        Dim whereEtat As String = " where L.IDCONVENTION = :IdConvention and (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE)" & If(Etat = "0", "= 0", "> 0")
        Try
            commandcount = New OracleCommand
            commandcount.Connection = Me.DataSourceConnection
            Session.BindToTransaction(commandcount)
            commandcount.CommandType = CommandType.Text
            ' BindByName is not set on this command; it has a single placeholder, so positional
            ' and named binding bind the same value.
            commandcount.CommandText = selectCountClause & whereEtat
            OracleCommon.AddParamToCommand(commandcount, "IdConvention", OracleDbType.Int64, idConvention)
            ' Unlike the other Find methods, there is no early return on a zero count; the page
            ' query still runs and yields an empty list.
            totalRecords = CType(commandcount.ExecuteScalar(), Integer)

            command = New OracleCommand
            command.Connection = DataSourceConnection
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            command.BindByName = True
            command.CommandText = selectClause & whereEtat & " order by L.Code asc"

            'ajoute les param
            OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)
            dataReader = command.ExecuteReader()


            Dim currentRecord As Integer = 0
            Dim startRecord As Integer = pageSize * pageIndex
            Dim endRecord As Integer = startRecord + pageSize - 1

            While dataReader.Read()
                If currentRecord >= startRecord Then
                    Dim currentItem As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(dataReader)

                    result.Add(currentItem)
                End If

                currentRecord += 1
                If currentRecord > endRecord Then
                    command.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not command Is Nothing) Then command.Dispose()
            If (Not commandcount Is Nothing) Then commandcount.Dispose()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Same count-then-page flow, filtering on the lower-cased code of the joined depot and sorting
    ''' by location code. LIKE on a null is never true, so locations without a depot never match,
    ''' even with "%".
    ''' </summary>
    Public Function FindLocalisationEtendueByDepot(ByVal Depot As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idconvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByDepot
        Dim command As OracleCommand = Nothing, commandcount As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of LocalisationEtendue)
        Try
            commandcount = New OracleCommand
            commandcount.Connection = Me.DataSourceConnection
            Session.BindToTransaction(commandcount)
            commandcount.CommandType = CommandType.Text
            commandcount.BindByName = True

            commandcount.CommandText = selectCountClause & " where lower(D.Code) like :Depot AND L.IDCONVENTION = :IdConvention "

            'ajoute les param
            OracleCommon.AddParamToCommand(commandcount, "IdConvention", OracleDbType.Int64, idconvention)
            'ajoute les param
            If Depot.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                ' Same prefix rule as the other searches: "dep" becomes "dep%".
                OracleCommon.AddParamToCommand(commandcount, "Depot", OracleDbType.Varchar2, Depot.ToLower() + "%")
            Else
                OracleCommon.AddParamToCommand(commandcount, "Depot", OracleDbType.Varchar2, Depot.ToLower())
            End If

            totalRecords = CType(commandcount.ExecuteScalar(), Integer)
            If totalRecords <= 0 Then Return result
            '*****************************************************************
            command = New OracleCommand
            command.Connection = DataSourceConnection
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            command.BindByName = True

            ' selectClause carries the depot join, so D.Code is available for this filter.
            command.CommandText = selectClause & " where lower(D.Code) like :Depot AND L.IDCONVENTION = :IdConvention order by L.Code asc"


            'ajoute les param
            OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idconvention)
            'ajoute les param
            If Depot.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                OracleCommon.AddParamToCommand(command, "Depot", OracleDbType.Varchar2, Depot.ToLower() + "%")
            Else
                OracleCommon.AddParamToCommand(command, "Depot", OracleDbType.Varchar2, Depot.ToLower())
            End If

            dataReader = command.ExecuteReader()

            Dim currentRecord As Integer = 0
            Dim startRecord As Integer = pageSize * pageIndex
            Dim endRecord As Integer = startRecord + pageSize - 1

            While dataReader.Read()
                If currentRecord >= startRecord Then
                    Dim currentItem As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(dataReader)

                    result.Add(currentItem)
                End If

                currentRecord += 1
                If currentRecord > endRecord Then
                    command.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not command Is Nothing) Then command.Dispose()
            If (Not commandcount Is Nothing) Then commandcount.Dispose()
        End Try


        Return result
    End Function
    ''' <summary>
    ''' Counts rows with this code, depot and convention, and any count above zero gives True. The
    ''' stored code is trimmed before comparison but the argument is not, so "A1" matches a stored "
    ''' A1 ", while " A1" matches nothing stored as "A1". Declared Private, it is reachable only
    ''' through ILocalisationEtendueDAL.
    ''' </summary>
    Private Function IsExistLocalisationEtendue(idConvention As Long, codeLocalisation As String, idDepot As Long) As Boolean Implements ILocalisationEtendueDAL.IsExistLocalisationEtendue
        Dim command As OracleCommand = Nothing
        Try
            command = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM SYGID_LOCALISATIONETENDUE WHERE trim(code)=:codeLocalisation and iddepot=:idDepot and idconvention=:idConvention", Me.DataSourceConnection)
            Session.BindToTransaction(command)
            OracleCommon.AddParamToCommand(command, "codeLocalisation", OracleDbType.Varchar2, codeLocalisation)
            OracleCommon.AddParamToCommand(command, "idDepot", OracleDbType.Int64, idDepot)
            OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)
            ' COUNT(*) is converted to Long before the comparison. Any failure is logged and
            ' rethrown as DALException, with the original message appended to the new one.
            Return CType(command.ExecuteScalar(), Long) > 0
        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsExistLocalisationEtendue' ", e)
            Throw New DALException("Erreur à l'exécution de la fonction 'IsExistLocalisationEtendue' " & e.Message, e)
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cette fonction permet d'obtenir la valeur d'un champ BooleanFlag dans un
    ''' DataReader
    ''' </summary>
    ''' <param name="reader">source data</param>
    ''' <param name="index">index du champ</param>
    ''' <returns>boolean value</returns>
    ''' <remarks></remarks>
    Private Function GetBoolValue(ByVal reader As IDataReader, ByVal index As Integer) As Boolean

        ' A null column keeps the default "0" and reads as False. Only a value that is exactly "1"
        ' after EncodeString gives True, so "Y", "true" or " 1" all read as False.
        Dim val As String = "0"
        If Not reader.IsDBNull(index) Then val = EncodeString(reader.GetString(index))

        Return (String.CompareOrdinal(val, "1") = 0)
    End Function
End Class
