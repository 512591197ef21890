' Reads and writes Emplacement rows in the prefixed Emplacement table through the session's
' connection, binding every command to the session's transaction before it runs. Each public
' method creates its command through MyTableConfiguration.Handler, passes only values as
' parameters, and disposes the command in a Finally block, either itself or through GetListe. The
' selects and the insert list the columns of columnNames in array order, and createObject reads
' them back by position, so the array and the reader indexes must change together. Writes stamp
' the audit fields on the entity just before binding them.
Option Explicit On
Option Strict On
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Text

Public Class OracleEmplacementDAL
    Inherits BaseDAL
    Implements IEmplacementDAL

    Private Shared m_logger As Logger = LoggingManager.GetLogger


    ' Please specify column in the correct order
    Dim columnNames As String() = {"idEmplacement", "idConvention", "titre", "Description", "Adresse1", "Adresse2", "Ville", "Province", "Pays", "CodePostal", "Telephone", "Poste", "Telecopieur", "RessourceNom", "RessourcePrenom", "RessourceCourriel", "Creele", "CreePar", "ModifieLe", "ModifiePar"}
    ''' <summary>
    ''' Resolves to SYGID_Emplacement and is used by every statement except the insert, which spells
    ''' SYGID_EMPLACEMENT literally. Both are the same unquoted Oracle identifier, but changing
    ''' Prefix would not move inserts.
    ''' </summary>
    Dim tableName As String = MyTableConfiguration.Prefix & "Emplacement"

    ''' <summary>
    ''' Builds a new Emplacement from the reader's current row by column position, so index n must
    ''' be the nth entry of columnNames. Every column except the key is guarded by IsDBNull, so a
    ''' null leaves the property at its default. Text values pass through EncodeString, while dates
    ''' are assigned unchanged.
    ''' </summary>
    Private Function createObject(ByVal oracleReader As IDataReader) As Emplacement

        Dim oUniteEmplacement As New Emplacement
        With oUniteEmplacement
            ' The key is read without a null check, so any query feeding createObject must return
            ' a non-null idEmplacement as its first column.
            .Id = Long.Parse(oracleReader.GetInt64(0).ToString())

            If Not oracleReader.IsDBNull(1) Then
                .Convention = Long.Parse(oracleReader.GetInt64(1).ToString())
            End If
            If Not oracleReader.IsDBNull(2) Then
                .Titre = EncodeString(oracleReader.GetString(2))
            End If

            If Not oracleReader.IsDBNull(3) Then
                .Description = EncodeString(oracleReader.GetString(3))
            End If

            If Not oracleReader.IsDBNull(4) Then
                .Adresse1 = EncodeString(oracleReader.GetString(4))
            End If

            If Not oracleReader.IsDBNull(5) Then
                .Adresse2 = EncodeString(oracleReader.GetString(5))
            End If

            If Not oracleReader.IsDBNull(6) Then
                .Ville = EncodeString(oracleReader.GetString(6))
            End If

            If Not oracleReader.IsDBNull(7) Then
                .Province = EncodeString(oracleReader.GetString(7))
            End If

            If Not oracleReader.IsDBNull(8) Then
                .Pays = EncodeString(oracleReader.GetString(8))
            End If

            If Not oracleReader.IsDBNull(9) Then
                .CodePostal = EncodeString(oracleReader.GetString(9))
            End If

            If Not oracleReader.IsDBNull(10) Then
                .Telephone = EncodeString(oracleReader.GetString(10))
            End If

            If Not oracleReader.IsDBNull(11) Then
                .Poste = EncodeString(oracleReader.GetString(11))
            End If

            If Not oracleReader.IsDBNull(12) Then
                .Telecopieur = EncodeString(oracleReader.GetString(12))
            End If

            If Not oracleReader.IsDBNull(13) Then
                .RessourceNom = EncodeString(oracleReader.GetString(13))
            End If

            If Not oracleReader.IsDBNull(14) Then
                .RessourcePrenom = EncodeString(oracleReader.GetString(14))
            End If

            If Not oracleReader.IsDBNull(15) Then
                .RessourceCourriel = EncodeString(oracleReader.GetString(15))
            End If
            If Not oracleReader.IsDBNull(16) Then
                .CreerLe = oracleReader.GetDateTime(16)
            End If

            If Not oracleReader.IsDBNull(17) Then
                .CreerPar = EncodeString(oracleReader.GetString(17))
            End If

            If Not oracleReader.IsDBNull(18) Then
                .ModifieLe = oracleReader.GetDateTime(18)
            End If

            If Not oracleReader.IsDBNull(19) Then
                .ModifiePar = EncodeString(oracleReader.GetString(19))
            End If

        End With

        Return oUniteEmplacement
    End Function

    ''' <summary>
    ''' Appends a comma after each name and trims the last one. For example, {"idEmplacement",
    ''' "idConvention"} gives "idEmplacement,idConvention," and then "idEmplacement,idConvention".
    ''' </summary>
    Private Function GetColumnames() As String
        Dim sb As New StringBuilder
        For Each c As String In columnNames
            sb.Append(c).Append(",")

        Next
        Return sb.ToString().TrimEnd(","c)
    End Function

    ''' <summary>
    ''' Adds one named parameter to the command; the name omits the colon that marks the placeholder
    ''' in the SQL. Callers add parameters in the same order their placeholders appear, so they
    ''' still match if the Oracle provider binds by position, which it does unless BindByName is
    ''' set.
    ''' </summary>
    Private Sub AssignValue(ByVal aCommand As IDbCommand, ByVal variable As String, ByVal value As Object, ByVal oracleType As DbType, Optional ByVal isNullable As Boolean = True)
        Dim dataParameter As IDbDataParameter = aCommand.CreateParameter
        dataParameter.ParameterName = variable
        dataParameter.Value = value
        dataParameter.DbType = oracleType
        aCommand.Parameters.Add(dataParameter)
    End Sub


    ''' <summary>
    ''' Updates every editable column plus the modification audit fields of the row whose
    ''' idEmplacement equals unite.Id. The SET list is built from comma-terminated fragments, each
    ''' paired with its parameter. The row count from ExecuteNonQuery is discarded, so an id with no
    ''' matching row updates nothing and raises no error.
    ''' </summary>
    Public Sub MettreAJourUnEmplacement(ByVal unite As GED.Emplacement) Implements IEmplacementDAL.MettreAJourUnEmplacement

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAJourEmplacement")

        Session.BindToTransaction(aCommand)

        aCommand.CommandType = CommandType.Text
        Dim sb As New StringBuilder

        ' Zero means no convention: the fragment and its parameter are both skipped, so the stored
        ' idConvention keeps its value. For example, 0 leaves it unchanged, while 7 or -3 writes
        ' that number.
        If unite.Convention <> 0 Then
            sb.Append(" idConvention =  :code, ")
            AssignValue(aCommand, "code", unite.Convention, DbType.Int64)
        End If

        sb.Append(" titre = :titre, ")
        AssignValue(aCommand, "titre", unite.Titre, DbType.String)

        sb.Append("   Description =  :description, ")
        AssignValue(aCommand, "description", unite.Description, DbType.String)

        sb.Append(" Adresse1 =  :adresse1, ")
        AssignValue(aCommand, "adresse1", unite.Adresse1, DbType.String)

        sb.Append(" Adresse2 =  :adresse2, ")
        AssignValue(aCommand, "adresse2", unite.Adresse2, DbType.String)

        sb.Append(" Ville =  :ville, ")
        AssignValue(aCommand, "ville", unite.Ville, DbType.String)

        sb.Append(" Province = :province, ")
        AssignValue(aCommand, "province", unite.Province, DbType.String)

        sb.Append(" Pays = :pays, ")
        AssignValue(aCommand, "pays", unite.Pays, DbType.String)

        sb.Append(" CodePostal = :postal, ")
        AssignValue(aCommand, "postal", unite.CodePostal, DbType.String)

        sb.Append(" RessourceNom = :rn, ")
        AssignValue(aCommand, "rn", unite.RessourceNom, DbType.String)

        sb.Append(" RessourcePrenom = :rp, ")
        AssignValue(aCommand, "rp", unite.RessourcePrenom, DbType.String)

        sb.Append(" Telephone = :tel, ")
        AssignValue(aCommand, "tel", unite.Telephone, DbType.String)

        sb.Append(" Poste = :poste, ")
        AssignValue(aCommand, "poste", unite.Poste, DbType.String)

        sb.Append(" Telecopieur = :tcopieur, ")
        AssignValue(aCommand, "tcopieur", unite.Telecopieur, DbType.String)

        sb.Append(" RessourceCourriel = :rc, ")
        AssignValue(aCommand, "rc", unite.RessourceCourriel, DbType.String)


        ' Runs before ModifieLe and ModifiePar are read for binding, so whatever it sets on the
        ' entity is what gets written. Moving it below those AssignValue calls would bind the
        ' earlier values.
        unite.ModifyDateModifUserProperties()

        sb.Append(" MODIFIELE = :Modifiele, ")
        AssignValue(aCommand, "Modifiele", unite.ModifieLe, DbType.DateTime)

        ' This is the only fragment without a trailing comma, because the WHERE clause follows it.
        ' Any new field must be added above it.
        sb.Append(" MODIFIEPAR = :ModifiePar ")

        AssignValue(aCommand, "ModifiePar", unite.ModifiePar, DbType.String)

        aCommand.CommandText = String.Format("update {0} set {1}  where idEmplacement = :idunite ", tableName, sb.ToString)
        AssignValue(aCommand, "idunite", unite.Id, DbType.Int64)
        Try
            ' Handler logs a failure and rethrows it as a DALException; the Finally block disposes
            ' the command on both paths.
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "MettreAJourEmplacement")
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the row with this key, or a fresh default Emplacement when none matches, never
    ''' Nothing. Callers must therefore detect absence from the returned values. SingleRow tells the
    ''' provider only one row is wanted.
    ''' </summary>
    Public Function ObtenirUnEmplacement(ByVal id As Long) As Emplacement Implements IEmplacementDAL.ObtenirUnEmplacement
        Dim unite As New Emplacement

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        Session.BindToTransaction(aCommand)
        Dim dataParameter As IDbDataParameter = aCommand.CreateParameter
        aCommand.CommandType = CommandType.Text
        aCommand.CommandText = String.Format("select {0} from {1} where idEmplacement = :UniteId ", GetColumnames(), tableName)
        dataParameter.ParameterName = "UniteId"
        dataParameter.DbType = DbType.Int64
        dataParameter.Value = id
        aCommand.Parameters.Add(dataParameter)
        Dim reader As IDataReader = Nothing
        Try
            reader = aCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                unite = createObject(reader)
            End If
            ' Closing here on success lets the Finally check skip the reader. After an exception
            ' the reader is still open, and Finally closes and disposes it.
            reader.Close()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirEmplacement'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirEmplacement", ex)
        Finally
            If ((reader IsNot Nothing) AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
        Return unite
    End Function

    ''' <summary>
    ''' Same lookup as ObtenirUnEmplacement, but keyed on convention and exact title, which Oracle
    ''' compares case-sensitively, unlike the lowered prefix search below. With SingleRow only the
    ''' first of several matches is read, and no match returns a default Emplacement.
    ''' </summary>
    Public Function ObtenirUnEmplacementBy(ByVal idConvention As Long, ByVal titre As String) As Emplacement Implements IEmplacementDAL.ObtenirUnEmplacementBy
        Dim unite As New Emplacement

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplcement")
        Session.BindToTransaction(aCommand)
        Dim dataParameter As IDbDataParameter = aCommand.CreateParameter
        Dim titreParameter As IDbDataParameter = aCommand.CreateParameter
        aCommand.CommandType = CommandType.Text

        Session.BindToTransaction(aCommand)
        aCommand.CommandText = String.Format("select {0} from {1} where idConvention = :idConvention and titre = :titre ", GetColumnames(), tableName)
        dataParameter.ParameterName = "idConvention"
        dataParameter.DbType = DbType.Int64
        dataParameter.Value = idConvention


        titreParameter.ParameterName = "titre"
        titreParameter.DbType = DbType.String
        titreParameter.Value = titre

        aCommand.Parameters.Add(dataParameter)
        aCommand.Parameters.Add(titreParameter)
        Dim reader As IDataReader = Nothing
        Try
            reader = aCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                unite = createObject(reader)
            End If
            reader.Close()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirEmplcementBy'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirEmplacementBy", ex)
        Finally
            If ((reader IsNot Nothing) AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
        Return unite
    End Function

    ''' <summary>
    ''' Inserts inside an anonymous PL/SQL block so that RETURNING INTO can pass the stored
    ''' idEmplacement back through the IDRETURN output parameter, whose value then replaces
    ''' unite.Id. Values bind in columnNames order, starting with unite.Id as the key.
    ''' </summary>
    Public Sub CreerUnEmplacement(ByVal unite As GED.Emplacement) Implements IEmplacementDAL.CreerUnEmplacement
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        Session.BindToTransaction(aCommand)
        aCommand.CommandType = CommandType.Text
        aCommand.CommandText = String.Format(" DECLARE IDRETURN NUMBER(16); BEGIN insert into SYGID_EMPLACEMENT ({0}) values ( :idEmp, :conv, :titre, :description, :adresse1, :adresse2, :ville, :pro, :pays, :cp, :tel, :poste, :tc, :rn, :rp, :rc, :Creele, :CreePar, :Modifiele, :ModifiePar)  returning IDEMPLACEMENT into :IDRETURN; END; ", GetColumnames)

        AssignValue(aCommand, "idEmp", unite.Id, DbType.Int64, True)

        ' A Convention of zero or less binds Nothing instead of the number. For example, 0 and -3
        ' both take the Else branch here, whereas the update writes any non-zero value, including
        ' -3.
        If unite.Convention > 0 Then
            AssignValue(aCommand, "conv", unite.Convention, DbType.Int64, True)
        Else
            AssignValue(aCommand, "conv", Nothing, DbType.Int64, True)
        End If
        AssignValue(aCommand, "titre", unite.Titre, DbType.String, True)
        AssignValue(aCommand, "description", unite.Description, DbType.String, True)
        AssignValue(aCommand, "adresse1", unite.Adresse1, DbType.String, True)
        AssignValue(aCommand, "adresse2", unite.Adresse2, DbType.String, True)
        AssignValue(aCommand, "ville", unite.Ville, DbType.String, True)
        AssignValue(aCommand, "pro", unite.Province, DbType.String, True)
        AssignValue(aCommand, "pays", unite.Pays, DbType.String, True)
        AssignValue(aCommand, "cp", unite.CodePostal, DbType.String, True)
        AssignValue(aCommand, "tel", unite.Telephone, DbType.String, True)
        AssignValue(aCommand, "poste", unite.Poste, DbType.String, True)

        AssignValue(aCommand, "tc", unite.Telecopieur, DbType.String, True)
        AssignValue(aCommand, "rn", unite.RessourceNom, DbType.String, True)
        AssignValue(aCommand, "rp", unite.RessourcePrenom, DbType.String, True)
        AssignValue(aCommand, "rc", unite.RessourceCourriel, DbType.String, True)

        ' Runs before the four audit values are bound, so what it sets on the entity is what gets
        ' inserted. On insert, both the created and the modified fields are written.
        unite.ModifyDateCreeUserProperties()
        AssignValue(aCommand, "Creele", unite.CreerLe, DbType.DateTime, True)
        AssignValue(aCommand, "CreePar", unite.CreerPar, DbType.String, True)

        AssignValue(aCommand, "Modifiele", unite.ModifieLe, DbType.DateTime, True)
        AssignValue(aCommand, "ModifiePar", unite.ModifiePar, DbType.String, True)
        ' Created as an OracleParameter because its Direction and OracleDbType are set and its
        ' Value is read after execution. It is added last to match :IDRETURN at the end of the
        ' block.
        Dim oracleParam As New OracleParameter
        oracleParam.OracleDbType = OracleDbType.Int64
        oracleParam.ParameterName = "IDRETURN"
        oracleParam.Direction = ParameterDirection.Output
        aCommand.Parameters.Add(oracleParam)
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "CreerUniteEmplacement")
            ' The returned number is converted through its string form. If execution fails,
            ' Handler throws before this line and unite.Id keeps the value passed in.
            unite.Id = Long.Parse(oracleParam.Value.ToString)
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes by unite.Id only, using Oracle's DELETE without FROM. The row count is discarded, so
    ''' deleting a missing id is a silent no-op.
    ''' </summary>
    Public Sub SupprimerUnEmplacement(ByVal unite As GED.Emplacement) Implements IEmplacementDAL.SupprimerUnEmplacement
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "OracleUniteEmplacement")
        Session.BindToTransaction(aCommand)
        aCommand.CommandType = CommandType.Text
        aCommand.CommandText = String.Format(" delete {0} where idEmplacement = :idunite ", tableName)
        AssignValue(aCommand, "idunite", unite.Id, DbType.Int64, True)
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "SupprimerEmplacement")
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads the whole table without filtering; GetListe runs the command and disposes it.
    ''' </summary>
    Public Function GetListeEmplacements() As SortableBindingList(Of GED.Emplacement) Implements IEmplacementDAL.GetListeEmplacements
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")
        Session.BindToTransaction(aCommand)
        aCommand.CommandText = String.Format("Select {0} from {1} ", GetColumnames, tableName)
        aCommand.CommandType = CommandType.Text
        Return GetListe(aCommand)
    End Function

    ''' <summary>
    ''' Executes the given command, maps each row through createObject, and disposes both the reader
    ''' and the command, so callers must not reuse the command. No rows give an empty list, and any
    ''' failure becomes a DALException tagged GetListeEmplacements.
    ''' </summary>
    Protected Function GetListe(ByVal aCommand As IDbCommand) As SortableBindingList(Of Emplacement)
        Dim reader As IDataReader = Nothing
        Dim listeEmplacement As New SortableBindingList(Of Emplacement)
        Try
            reader = aCommand.ExecuteReader()
            While reader.Read
                listeEmplacement.Add(createObject(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListe'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeEmplacements", ex)
        Finally
            If ((reader IsNot Nothing) AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If (aCommand IsNot Nothing) Then
                aCommand.Dispose()
            End If
        End Try
        Return listeEmplacement
    End Function


    ''' <summary>
    ''' Filters on convention only. The parameter has no DbType, so the provider infers it from the
    ''' Long value. Zero is not special here: it returns rows whose IDCONVENTION is 0, unlike the
    ''' three-argument overload.
    ''' </summary>
    Public Function GetListeEmplacementsPar(ByVal idConvention As Long) As SortableBindingList(Of Emplacement) Implements IEmplacementDAL.GetListeEmplacementsPar

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")

        Session.BindToTransaction(aCommand)
        aCommand.CommandText = String.Format("SELECT {0} FROM {1} ", GetColumnames, tableName) + " WHERE IDCONVENTION = :idconvention "
        aCommand.CommandType = CommandType.Text

        Dim dataParameter As IDataParameter = aCommand.CreateParameter
        dataParameter.Value = idConvention
        dataParameter.ParameterName = "idconvention"
        aCommand.Parameters.Add(dataParameter)

        Return GetListe(aCommand)

    End Function

    ''' <summary>
    ''' Combines an optional prefix search on one column with an optional convention filter.
    ''' typeSearch must equal Titre, Description, Ville or RessourceNom exactly; only these literals
    ''' ever reach the SQL, and any other value drops the search. textSearch must not be Nothing
    ''' when a column is chosen, because its Length is read outside the Try.
    ''' </summary>
    Public Function GetListeEmplacementsPar(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of Emplacement) Implements IEmplacementDAL.GetListeEmplacementsPar

        Dim listeEmplacement As New SortableBindingList(Of Emplacement)
        Dim reader As IDataReader = Nothing

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ChercherListeEmplacement")
        Session.BindToTransaction(aCommand)
        aCommand.CommandText = String.Format("SELECT {0} FROM {1} ", GetColumnames, tableName)
        aCommand.CommandType = CommandType.Text
        Session.BindToTransaction(aCommand)

        Dim dataParameter As IDataParameter = aCommand.CreateParameter
        Dim textSearchParameter As IDataParameter = aCommand.CreateParameter

        ' Both the column and the text are lowered, so the prefix search ignores case. Only
        ' these four column names add a WHERE clause; any other type counts as no search.
        If typeSearch = "Titre" Then
            aCommand.CommandText &= " WHERE lower(Titre) like :textSearch "
        ElseIf typeSearch = "Description" Then
            aCommand.CommandText &= " WHERE lower(Description) like :textSearch "
        ElseIf typeSearch = "Ville" Then
            aCommand.CommandText &= " WHERE lower(Ville) like :textSearch "
        ElseIf typeSearch = "RessourceNom" Then
            aCommand.CommandText &= " WHERE lower(RessourceNom) like :textSearch "
        Else
            ' Cleared so the later checks treat the call as unfiltered and start the convention
            ' clause with WHERE.
            typeSearch = ""
        End If

        If typeSearch <> "" Then
            textSearchParameter.ParameterName = "textSearch"
            ' Appends % unless the text already ends with one, which makes it a prefix match;
            ' empty text becomes % and matches every non-null value. For example, "Mon" gives
            ' "mon%", and "mon%" stays as is. A % or _ inside the text still acts as a wildcard.
            If textSearch.Length = 0 OrElse textSearch.Chars(textSearch.Length - 1) <> "%" Then
                textSearchParameter.Value = textSearch.ToLower & "%"
            Else
                textSearchParameter.Value = textSearch.ToLower
            End If
            aCommand.Parameters.Add(textSearchParameter)
        End If

        ' Zero means no convention filter. Otherwise the clause starts with WHERE when no search
        ' was added and with AND when one was. For example, Ville and 5 give "WHERE lower(Ville)
        ' like :textSearch AND IDCONVENTION = :idConvention", with the parameters added in that
        ' order.
        If idConvention <> 0 Then
            If typeSearch = "" Then
                aCommand.CommandText &= " WHERE IDCONVENTION = :idConvention"
            Else
                aCommand.CommandText &= " AND IDCONVENTION = :idConvention"
            End If
            dataParameter.ParameterName = "idconvention"
            dataParameter.Value = idConvention
            aCommand.Parameters.Add(dataParameter)
        End If

        Try
            reader = aCommand.ExecuteReader()
            While reader.Read
                listeEmplacement.Add(createObject(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeEmplacementsPar'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeEmplacements", ex)
        Finally
            If ((reader IsNot Nothing) AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If (aCommand IsNot Nothing) Then
                aCommand.Dispose()
            End If
        End Try
        Return listeEmplacement

    End Function


End Class
