' Maps Emplacement objects to and from a SQL Server table: read by id, read by convention and
' title, full list, filtered search, insert, update and delete. Every public method gets its
' command through MyTableConfiguration.Handler on the Session connection, binds it with
' Session.BindToTransaction, and sends text SQL whose values travel as named parameters. Read
' paths build their select list from columnNames and rebuild each row in createObject, which reads
' columns by the ordinal constants, so the array and the constants must keep the same order.
' Failures in command creation or execution are rethrown as DALException, either by Handler or by
' the Try blocks that log and rethrow.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlEmplacementDAL
    Inherits BaseDAL
    Implements IEmplacementDAL

    ''' <summary>
    ''' Ordinal of each column in the select list. Each value must equal the index of the matching
    ''' name in columnNames because createObject reads by position; for example, titre = 2 picks
    ''' "titre", the third name.
    ''' </summary>
    Private Const idEmplacement As Integer = 0
    Private Const idConvention As Integer = 1
    Private Const titre As Integer = 2
    Private Const DESCRIPTION As Integer = 3
    Private Const Adresse1 As Integer = 4
    Private Const Adresse2 As Integer = 5
    Private Const Ville As Integer = 6
    Private Const Province As Integer = 7
    Private Const Pays As Integer = 8
    Private Const CodePostal As Integer = 9
    Private Const Telephone As Integer = 10
    Private Const Poste As Integer = 11
    Private Const Telecopieur As Integer = 12
    Private Const RessourceNom As Integer = 13
    Private Const RessourcePrenom As Integer = 14
    Private Const RessourceCourriel As Integer = 15
    Private Const CreerLe As Integer = 16
    Private Const CreerPar As Integer = 17
    Private Const ModifieLe As Integer = 18
    Private Const ModifiePar As Integer = 19


    ''' <summary>
    ''' Column list used by every select, joined by GetColumnames. Its order fixes the ordinals
    ''' above, so inserting a name here shifts every later constant.
    ''' </summary>
    Private columnNames() As String = {"idEmplacement", "idConvention", "titre", "Description", "Adresse1", "Adresse2", "Ville", "Province", "Pays", "CodePostal", _
                                            "Telephone", "Poste", "Telecopieur", "RessourceNom", "RessourcePrenom", "RessourceCourriel", "Creele", "CreePar", "ModifieLe", "ModifiePar"}

    ''' <summary>
    ''' Shared across instances and used to log read failures in the catch blocks before they are
    ''' rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' With the current Prefix this resolves to "SYGID_Emplacement". It is set per instance when
    ''' the object is constructed.
    ''' </summary>
    Private tableName As String = MyTableConfiguration.Prefix + "Emplacement"

    
    ''' <summary>
    ''' Builds an Emplacement from the reader's current row, so the caller must already have called
    ''' Read and got True. Id is read without a null check, so that column must hold a value. Every
    ''' other column is assigned only when it is not DBNull; otherwise the property keeps its
    ''' default. Text values pass through EncodeString, while dates are assigned as read.
    ''' </summary>
    Private Function createObject(ByVal oracleReader As System.Data.IDataReader) As Emplacement

        Dim unite = New Emplacement

        With unite
            ' GetInt64 already yields a Long, so the ToString and Long.Parse round trip returns
            ' the same number: 42 becomes "42" and then 42 again.
            .Id = Long.Parse(oracleReader.GetInt64(idEmplacement).ToString())
            If Not oracleReader.IsDBNull(idConvention) Then .Convention = Long.Parse(oracleReader.GetInt64(idConvention).ToString())
            If Not oracleReader.IsDBNull(titre) Then .Titre = EncodeString(oracleReader.GetString(titre))
            If Not oracleReader.IsDBNull(DESCRIPTION) Then .Description = EncodeString(oracleReader.GetString(DESCRIPTION))
            If Not oracleReader.IsDBNull(Adresse1) Then .Adresse1 = EncodeString(oracleReader.GetString(Adresse1))
            If Not oracleReader.IsDBNull(Adresse2) Then .Adresse2 = EncodeString(oracleReader.GetString(Adresse2))
            If Not oracleReader.IsDBNull(Ville) Then .Ville = EncodeString(oracleReader.GetString(Ville))
            If Not oracleReader.IsDBNull(Province) Then .Province = EncodeString(oracleReader.GetString(Province))
            If Not oracleReader.IsDBNull(Pays) Then .Pays = EncodeString(oracleReader.GetString(Pays))
            If Not oracleReader.IsDBNull(CodePostal) Then .CodePostal = EncodeString(oracleReader.GetString(CodePostal))
            If Not oracleReader.IsDBNull(Telephone) Then .Telephone = EncodeString(oracleReader.GetString(Telephone))
            If Not oracleReader.IsDBNull(Poste) Then .Poste = EncodeString(oracleReader.GetString(Poste))
            If Not oracleReader.IsDBNull(Telecopieur) Then .Telecopieur = EncodeString(oracleReader.GetString(Telecopieur))
            If Not oracleReader.IsDBNull(RessourceNom) Then .RessourceNom = EncodeString(oracleReader.GetString(RessourceNom))
            If Not oracleReader.IsDBNull(RessourcePrenom) Then .RessourcePrenom = EncodeString(oracleReader.GetString(RessourcePrenom))
            If Not oracleReader.IsDBNull(RessourceCourriel) Then .RessourceCourriel = EncodeString(oracleReader.GetString(RessourceCourriel))
            If Not oracleReader.IsDBNull(CreerLe) Then .CreerLe = oracleReader.GetDateTime(CreerLe)
            If Not oracleReader.IsDBNull(CreerPar) Then .CreerPar = EncodeString(oracleReader.GetString(CreerPar))
            If Not oracleReader.IsDBNull(ModifieLe) Then .ModifieLe = oracleReader.GetDateTime(ModifieLe)
            If Not oracleReader.IsDBNull(ModifiePar) Then .ModifiePar = EncodeString(oracleReader.GetString(ModifiePar))
        End With

        Return unite

    End Function

    ''' <summary>
    ''' Appends a comma after each name and lets TrimEnd drop the last one, so {"a","b"} gives
    ''' "a,b," and then "a,b". The string is rebuilt on every call.
    ''' </summary>
    Private Function GetColumnames() As String
        Dim colNames As New StringBuilder
        For Each name In columnNames
            colNames.Append(name).Append(",")
        Next
        Return colNames.ToString().TrimEnd(","c)
    End Function


    ''' <summary>
    ''' Creates a provider parameter on the command, sets its name, value and DbType, and appends
    ''' it. The name is given without the @ that the SQL text uses.
    ''' </summary>
    Private Sub AssignValue(ByVal aCommand As System.Data.IDbCommand, ByVal variable As String, ByVal value As Object, ByVal oracleType As System.Data.DbType, Optional ByVal isNullable As Boolean = True)

        Dim p = aCommand.CreateParameter()
        p.ParameterName = variable
        p.Value = value
        p.DbType = oracleType
        aCommand.Parameters.Add(p)

    End Sub

    
    ''' <summary>
    ''' Rewrites every editable column of the row whose idEmplacement equals unite.Id, building the
    ''' SET clause and its parameters side by side. The command is disposed in Finally whether or
    ''' not execution succeeds.
    ''' </summary>
    Public Sub MettreAJourUnEmplacement(ByVal unite As Emplacement) Implements IEmplacementDAL.MettreAJourUnEmplacement

        ' Handler wraps command creation, so a failure there surfaces as a DALException carrying
        ' the given label.
        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAJourEmplacement")

        aCommand.CommandType = Data.CommandType.Text
        Session.BindToTransaction(aCommand)

        ' Each fragment ends with a comma except the final MODIFIEPAR one. This keeps the list
        ' valid whether or not the optional idConvention fragment is present.
        Dim aUpdateClause As New StringBuilder

        ' A Convention of 0 leaves idConvention out of the statement, keeping the stored value.
        ' Any other value, negative included, is written.
        If unite.Convention <> 0 Then
            aUpdateClause.Append(" idConvention =  @code, ")
            AssignValue(aCommand, "code", unite.Convention, System.Data.DbType.Int64)
        End If

        aUpdateClause.Append(" titre = @titre, ")
        AssignValue(aCommand, "titre", unite.Titre, System.Data.DbType.String)

        aUpdateClause.Append("   Description =  @description, ")
        AssignValue(aCommand, "description", unite.Description, System.Data.DbType.String)

        aUpdateClause.Append(" Adresse1 =  @adresse1, ")
        AssignValue(aCommand, "adresse1", unite.Adresse1, System.Data.DbType.String)

        aUpdateClause.Append(" Adresse2 =  @adresse2, ")
        AssignValue(aCommand, "adresse2", unite.Adresse2, System.Data.DbType.String)

        aUpdateClause.Append(" Ville =  @ville, ")
        AssignValue(aCommand, "ville", unite.Ville, System.Data.DbType.String)

        aUpdateClause.Append(" Province = @province, ")
        AssignValue(aCommand, "province", unite.Province, System.Data.DbType.String)

        aUpdateClause.Append(" Pays = @pays, ")
        AssignValue(aCommand, "pays", unite.Pays, System.Data.DbType.String)

        aUpdateClause.Append(" CodePostal = @postal, ")
        AssignValue(aCommand, "postal", unite.CodePostal, System.Data.DbType.String)

        aUpdateClause.Append(" RessourceNom = @rn, ")
        AssignValue(aCommand, "rn", unite.RessourceNom, System.Data.DbType.String)

        aUpdateClause.Append(" RessourcePrenom = @rp, ")
        AssignValue(aCommand, "rp", unite.RessourcePrenom, System.Data.DbType.String)

        aUpdateClause.Append(" Telephone = @tel, ")
        AssignValue(aCommand, "tel", unite.Telephone, System.Data.DbType.String)

        aUpdateClause.Append(" Poste = @poste, ")
        AssignValue(aCommand, "poste", unite.Poste, System.Data.DbType.String)

        aUpdateClause.Append(" Telecopieur = @tcopieur, ")
        AssignValue(aCommand, "tcopieur", unite.Telecopieur, System.Data.DbType.String)

        aUpdateClause.Append(" RessourceCourriel = @rc, ")
        AssignValue(aCommand, "rc", unite.RessourceCourriel, System.Data.DbType.String)


        ' This runs before ModifieLe and ModifiePar are read below, so the bound values are the
        ' ones present after this call.
        unite.ModifyDateModifUserProperties()

        aUpdateClause.Append(" MODIFIELE = @Modifiele, ")
        AssignValue(aCommand, "Modifiele", unite.ModifieLe, System.Data.DbType.DateTime)

        aUpdateClause.Append(" MODIFIEPAR = @ModifiePar ")
        AssignValue(aCommand, "ModifiePar", unite.ModifiePar, System.Data.DbType.String)


        ' Only the table name is formatted into the text; every value goes through parameters. The
        ' id parameter is added after the text is set, which works because parameters are matched
        ' by name.
        aCommand.CommandText = String.Format("update {0} set {1}  where idEmplacement = @idunite ", tableName, aUpdateClause.ToString)

        AssignValue(aCommand, "idunite", unite.Id, System.Data.DbType.Int64)

        Try
            ' A failure here becomes a DALException labelled MettreAJourEmplacement. The
            ' affected-row count is discarded, so an Id that matches no row changes nothing and
            ' raises no error.
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "MettreAJourEmplacement")
        Finally
            If Not aCommand Is Nothing Then aCommand.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Reads one row by id. When no row matches, the Emplacement created at the start is returned
    ''' rather than Nothing, so callers must inspect the returned object to tell a miss from a hit.
    ''' </summary>
    Public Function ObtenirUnEmplacement(ByVal id As Long) As Emplacement Implements IEmplacementDAL.ObtenirUnEmplacement

        Dim unite = New Emplacement

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        Dim param As System.Data.IDbDataParameter = aCommand.CreateParameter()

        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)

        ' The select list comes from GetColumnames, so the column positions line up with the
        ' ordinals that createObject reads.
        aCommand.CommandText = String.Format("select {0} from {1} where idEmplacement = @UniteId ", GetColumnames(), tableName)

        param.ParameterName = "UniteId"
        param.DbType = System.Data.DbType.Int64
        param.Value = id

        aCommand.Parameters.Add(param)
        Dim aReader As IDataReader = Nothing

        Try
            ' SingleRow lets the provider stop after the first row, and only one Read is
            ' attempted.
            aReader = aCommand.ExecuteReader(CommandBehavior.SingleRow)

            If aReader.Read() Then
                unite = createObject(aReader)
            End If

            ' The reader is closed here on success. The Finally block closes it only when an
            ' exception left it open.
            aReader.Close()

        Catch ex As System.Exception
            ' The error is logged here and again inside GetDALException before the wrapped
            ' exception is thrown.
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirEmplacement'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirEmplacement", ex)
        Finally
            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
            If Not aReader Is Nothing AndAlso (aReader.IsClosed = False) Then
                aReader.Close()
            End If
        End Try

        Return unite

    End Function

    
    ''' <summary>
    ''' Finds a row by convention and title equality, as decided by the column's collation. With
    ''' several matches only the first returned row is used, and no ORDER BY fixes which one that
    ''' is. With none, the new Emplacement created at the start is returned.
    ''' </summary>
    Public Function ObtenirUnEmplacementBy(ByVal idConvention As Long, ByVal titre As String) As Emplacement Implements IEmplacementDAL.ObtenirUnEmplacementBy

        Dim unite As New Emplacement

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplcement")

        Dim paramIdConvention As IDbDataParameter = aCommand.CreateParameter()
        Dim paramTitre As IDbDataParameter = aCommand.CreateParameter()

        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)
        ' Both filter values are parameters, so the title text never enters the SQL string.
        aCommand.CommandText = String.Format("select {0} from {1} where idConvention = @idConvention and titre = @titre ", GetColumnames(), tableName)

        paramIdConvention.ParameterName = "idConvention"
        paramIdConvention.DbType = System.Data.DbType.Int64
        paramIdConvention.Value = idConvention

        paramTitre.ParameterName = "titre"
        paramTitre.DbType = System.Data.DbType.String
        paramTitre.Value = titre

        aCommand.Parameters.Add(paramIdConvention)
        aCommand.Parameters.Add(paramTitre)

        Dim aReader As IDataReader = Nothing

        Try
            aReader = aCommand.ExecuteReader(CommandBehavior.SingleRow)

            If aReader.Read() Then
                unite = createObject(aReader)
            End If

            aReader.Close()

        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirEmplcementBy'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirEmplacementBy", ex)
        Finally
            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
            If Not aReader Is Nothing AndAlso (aReader.IsClosed = False) Then
                aReader.Close()
            End If
        End Try

        Return unite

    End Function

    
    Public Sub CreerUnEmplacement(ByVal unite As Emplacement) Implements IEmplacementDAL.CreerUnEmplacement

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)

        aCommand.CommandText = String.Format("insert into {0}(idConvention, titre, Description, Adresse1, Adresse2, Ville, Province, Pays, CodePostal, Telephone, Poste, Telecopieur, RessourceNom, RessourcePrenom, RessourceCourriel, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " + _
                                             "values (@conv, @titre, @description, @adresse1, @adresse2, @ville, @pro, @pays, @cp, @tel, @poste, @tc, @rn, @rp, @rc, @Creele, @CreePar, @Modifiele, @ModifiePar) SET @Id = SCOPE_IDENTITY()", tableName, GetColumnames())

        ' Only a positive Convention is bound as the value. Zero or a negative number binds
        ' a database null instead.
        If (unite.Convention > 0) Then
            AssignValue(aCommand, "conv", unite.Convention, System.Data.DbType.Int64)
        Else
            AssignValue(aCommand, "conv", DBNull.Value, System.Data.DbType.Int64)
        End If
        ' String properties are bound exactly as held by the object. Unlike createObject, nothing
        ' is passed through EncodeString on the way in.
        AssignValue(aCommand, "titre", unite.Titre, System.Data.DbType.String)
        AssignValue(aCommand, "description", unite.Description, System.Data.DbType.String)
        AssignValue(aCommand, "adresse1", unite.Adresse1, System.Data.DbType.String)
        AssignValue(aCommand, "adresse2", unite.Adresse2, System.Data.DbType.String)
        AssignValue(aCommand, "ville", unite.Ville, System.Data.DbType.String)
        AssignValue(aCommand, "pro", unite.Province, System.Data.DbType.String)
        AssignValue(aCommand, "pays", unite.Pays, System.Data.DbType.String)
        AssignValue(aCommand, "cp", unite.CodePostal, System.Data.DbType.String)

        AssignValue(aCommand, "tel", unite.Telephone, System.Data.DbType.String)
        AssignValue(aCommand, "poste", unite.Poste, System.Data.DbType.String)
        AssignValue(aCommand, "tc", unite.Telecopieur, System.Data.DbType.String)
        AssignValue(aCommand, "rn", unite.RessourceNom, System.Data.DbType.String)
        AssignValue(aCommand, "rp", unite.RessourcePrenom, System.Data.DbType.String)
        AssignValue(aCommand, "rc", unite.RessourceCourriel, System.Data.DbType.String)

        ' This runs before the creation and modification values are bound, so those four
        ' parameters carry the values present after this call.
        unite.ModifyDateCreeUserProperties()

        AssignValue(aCommand, "Creele", unite.CreerLe, System.Data.DbType.DateTime)
        AssignValue(aCommand, "CreePar", unite.CreerPar, System.Data.DbType.String)

        AssignValue(aCommand, "Modifiele", unite.ModifieLe, System.Data.DbType.DateTime)
        AssignValue(aCommand, "ModifiePar", unite.ModifiePar, System.Data.DbType.String)

        ' A BigInt output parameter receives SCOPE_IDENTITY. Because it is a SqlParameter, the
        ' command must be a SqlCommand for the Add to be accepted.
        Dim idParam As New _
  SqlParameter("@Id", SqlDbType.BigInt)
        idParam.Direction = _
  ParameterDirection.Output
        aCommand.Parameters.Add(idParam)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "CreerUniteEmplacement")
            ' Output values are readable once ExecuteNonQuery returns, and CType unboxes the Int64
            ' into Long. If execution throws, this line never runs and Id keeps its previous
            ' value.
            unite.Id = CType(idParam.Value, Long)
        Finally
            If Not aCommand Is Nothing Then aCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the row whose idEmplacement equals unite.Id, and only Id is read from the object. As
    ''' with the update, an Id matching no row is not reported.
    ''' </summary>
    Public Sub SupprimerUnEmplacement(ByVal unite As Emplacement) Implements IEmplacementDAL.SupprimerUnEmplacement

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)

        ' T-SQL accepts delete without FROM, so this form targets tableName directly.
        aCommand.CommandText = String.Format(" delete {0} where idEmplacement = @idunite ", tableName)
        AssignValue(aCommand, "idunite", unite.Id, System.Data.DbType.Int64)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "SupprimerEmplacement")
        Finally
            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
        End Try

    End Sub

    
    ''' <summary>
    ''' Returns every row of the table with no filter and no ORDER BY, so list order is whatever the
    ''' server returns. GetListe executes the command and disposes of it.
    ''' </summary>
    Public Function GetListeEmplacements() As SortableBindingList(Of Emplacement) Implements IEmplacementDAL.GetListeEmplacements

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")
        aCommand.CommandText = String.Format("Select {0} from {1} ", GetColumnames(), tableName)
        Session.BindToTransaction(aCommand)
        aCommand.CommandType = Data.CommandType.Text

        Return GetListe(aCommand)

    End Function

    
    ''' <summary>
    ''' Runs a prepared select whose columns follow columnNames and turns each row into an
    ''' Emplacement through createObject. It takes ownership of the command and disposes it in
    ''' Finally, so callers must not reuse it. An empty result yields an empty list, not Nothing.
    ''' </summary>
    Protected Function GetListe(ByVal aCommand As System.Data.IDbCommand) As SortableBindingList(Of Emplacement)

        Dim aReader As IDataReader = Nothing
        Dim liste As New SortableBindingList(Of Emplacement)

        Try
            aReader = aCommand.ExecuteReader()

            While (aReader.Read())
                liste.Add(createObject(aReader))
            End While

        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListe'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeEmplacements", ex)
        Finally
            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
            If Not aReader Is Nothing AndAlso (aReader.IsClosed = False) Then
                aReader.Close()
            End If
        End Try

        Return liste

    End Function

    ''' <summary>
    ''' Lists the rows of one convention by exact idConvention. Unlike the search overload below, 0
    ''' is sent as a value here and is not treated as "no filter".
    ''' </summary>
    Public Function GetListeEmplacementsPar(ByVal idConvention As Long) As SortableBindingList(Of Emplacement) Implements IEmplacementDAL.GetListeEmplacementsPar

        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")

        aCommand.CommandText = String.Format("SELECT {0} FROM {1} ", GetColumnames(), tableName) _
                    & " WHERE IDCONVENTION = @idconvention "
        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)

        ' No DbType is set, so the provider infers the type from the Long value.
        Dim p As IDataParameter = aCommand.CreateParameter()
        p.Value = idConvention
        p.ParameterName = "idconvention"
        aCommand.Parameters.Add(p)

        Return GetListe(aCommand)

    End Function

    ''' <summary>
    ''' Searches one of four text columns, optionally narrowed to a convention, and reads the rows
    ''' itself instead of going through GetListe.
    ''' </summary>
    Public Function GetListeEmplacementsPar(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of Emplacement) Implements IEmplacementDAL.GetListeEmplacementsPar
        Dim liste As New SortableBindingList(Of Emplacement)
        Dim aReader As IDataReader = Nothing
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")

        aCommand.CommandText = String.Format("SELECT {0} FROM {1} ", GetColumnames(), tableName)
        aCommand.CommandType = Data.CommandType.Text

        Session.BindToTransaction(aCommand)

        Dim paramConvention As IDataParameter = aCommand.CreateParameter()
        Dim paramSearch As IDataParameter = aCommand.CreateParameter()


        ' Only these four literal values put a column name into the SQL text, so the searched
        ' column never comes from caller input. Any other value, including Nothing, resets
        ' typeSearch to "" and skips the text filter.
        If typeSearch = "Titre" Then
            aCommand.CommandText = aCommand.CommandText & " WHERE lower(Titre) like @textSearch "
        ElseIf typeSearch = "Description" Then
            aCommand.CommandText = aCommand.CommandText & " WHERE lower(Description) like @textSearch "
        ElseIf typeSearch = "Ville" Then
            aCommand.CommandText = aCommand.CommandText & " WHERE lower(Ville) like @textSearch "
        ElseIf typeSearch = "RessourceNom" Then
            aCommand.CommandText = aCommand.CommandText & " WHERE lower(RessourceNom) like @textSearch "
        Else
            typeSearch = ""
        End If

        If typeSearch <> "" Then
            paramSearch.ParameterName = "textSearch"
            ' Lowercases the text and appends % unless it already ends with one, giving a prefix
            ' match on the lowercased column. For example, "Mont" becomes "mont%", "%rue%" stays
            ' as it is, and an empty string becomes "%", which matches every non-null value.
            If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%" Then
                paramSearch.Value = textSearch.ToLower & "%"
            Else
                paramSearch.Value = textSearch.ToLower
            End If
            aCommand.Parameters.Add(paramSearch)
        End If

        ' A value of 0 means no convention filter. The clause joins with WHERE or AND depending on
        ' whether a text filter was added: typeSearch "Ville" with idConvention 5 gives "WHERE
        ' lower(Ville) like @textSearch AND IDCONVENTION = @idConvention".
        If idConvention <> 0 Then
            If typeSearch = "" Then
                aCommand.CommandText = aCommand.CommandText + " WHERE IDCONVENTION = @idConvention"
            Else
                aCommand.CommandText = aCommand.CommandText + " AND IDCONVENTION = @idConvention"
            End If
            paramConvention.ParameterName = "idconvention"
            paramConvention.Value = idConvention
            aCommand.Parameters.Add(paramConvention)
        End If

        ' Uses the same read, wrap and dispose pattern as GetListe. An empty result returns an
        ' empty list.
        Try
            aReader = aCommand.ExecuteReader()

            While (aReader.Read())
                liste.Add(createObject(aReader))
            End While

        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeEmplacementsPar'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeEmplacements", ex)
        Finally
            If Not aCommand Is Nothing Then
                aCommand.Dispose()
            End If
            If Not aReader Is Nothing AndAlso (aReader.IsClosed = False) Then
                aReader.Close()
            End If
        End Try

        Return liste
    End Function
End Class
