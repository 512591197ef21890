' Reads and writes administrative units in the SQL Server table SYGID_UNITEADMINISTRATIVE: it
' inserts, updates and deletes single units, and returns them in lists, by id, by code, by rule,
' by location or by text search. Every method creates a command on Session.Connection and binds it
' to the session transaction before it runs, then disposes the command and any reader it opened.
' The full reads share the sqlSelect text, whose column positions CreateUniteAdminisFromDataReader
' reads by ordinal. The narrower five-column queries feed CreateUniteAdminisGroupFromDataReader
' instead. A convention id of 0 means "no convention" when a unit is inserted and "no filter" when
' a list is searched.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades


''' <summary>
''' Data access class for administrative units. SqlParameter and SqlCommand are used directly and
''' Session.Connection is cast to SqlConnection, so the session must hold a SQL Server connection.
''' </summary>
Public Class MssqlUniteAdministrativeDAL
    Inherits BaseDAL
    Implements IUniteAdministrativeDAL
#Region "Variables"
    Dim sqlInsertion As String = "INSERT INTO SYGID_UNITEADMINISTRATIVE " +
   "(DESCRIPTION, CODE, IDEMPLACEMENT, IDCONVENTION, " +
   "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, " +
   "REMARQUE, ANCIENNOM, DESCRIPTION_2) " +
   "VALUES (@description, @code, @idemplacement, @idconvention, " +
   "@Creele, @CreePar, @Modifiele, @ModifiePar, @inactivedate, " +
   "@remarque, @anciennom, @description_2) SET @Id = SCOPE_IDENTITY()"

    ''' <summary>
    ''' Deletes exactly one unit by its primary key. Rows in OBJET that reference the unit are not
    ''' touched here; GetListeIDUsingUnitAdm lists them.
    ''' </summary>
    Dim sqlDelete As String = "DELETE SYGID_UNITEADMINISTRATIVE " +
            "WHERE IDUNITEADMINISTRATIVE = @idunite "

    ''' <summary>
    ''' Shared base query for full reads; callers append their own WHERE clause.
    ''' CreateUniteAdminisFromDataReader reads its columns by position 0 to 14, from id through
    ''' DESCRIPTION_2 to the convention code C.CODE. Adding, removing or reordering a column here
    ''' shifts every ordinal there. Both joins are LEFT OUTER, so units with no location or
    ''' convention are still returned, with NULL in the joined columns.
    ''' </summary>
    Dim sqlSelect As String = "SELECT U.IDUNITEADMINISTRATIVE AS IDUNITEADMINISTRATIVE, U.CODE AS CODE, " +
        "       U.DESCRIPTION AS DESCRIPTION, U.CREELE, U.CREEPAR, U.MODIFIELE, U.MODIFIEPAR, " +
        "       U.INACTIVEDATE, U.IDCONVENTION, U.IDEMPLACEMENT AS IDEMPLACEMENT, E.TITRE AS NOMEMPLACEMENT, " +
        "       U.REMARQUE AS REMARQUE, U.ANCIENNOM AS ANCIENNOM, U.DESCRIPTION_2, C.CODE " +
        "FROM SYGID_UNITEADMINISTRATIVE U " +
        "       LEFT OUTER JOIN SYGID_EMPLACEMENT E ON U.IDEMPLACEMENT = E.IDEMPLACEMENT " +
        "       LEFT OUTER JOIN CONVENTION C ON U.IDCONVENTION = C.OBJETID "

    ''' <summary>
    ''' One logger shared by all instances; each catch block writes the error to it before
    ''' rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Methodes"
    ''' <summary>
    ''' Inserts a new unit and sets unite.Id from the identity the database generated. Optional
    ''' references become NULL: a missing location, a missing or zero convention, an InactiveDate
    ''' equal to Date.MinValue, and an empty Description2.
    ''' </summary>
    Public Sub CreerUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteAdministrativeDAL.CreerUniteAdmininistrative

        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "CreerUniteAdmininistrative")
        Dim p As IDataParameter = command.CreateParameter

        command.CommandText = sqlInsertion
        Session.BindToTransaction(command)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "description"
        p.Value = unite.Description
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "code"
        p.Value = unite.Code
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.Int64
        p.ParameterName = "idemplacement"
        If unite.Emplacement Is Nothing Then
            p.Value = DBNull.Value
        Else
            p.Value = unite.Emplacement.Id
        End If
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.Int64
        p.ParameterName = "idconvention"

        ' A convention with ID 0 is handled the same as no convention: in both cases the
        ' column is stored as NULL.
        If unite.Convention IsNot Nothing AndAlso unite.Convention.ID <> 0 Then
            p.Value = unite.Convention.ID
        Else
            p.Value = DBNull.Value
        End If

        command.Parameters.Add(p)

        ' Runs before the four audit parameters are filled, so any values it assigns to CreerLe,
        ' CreerPar, ModifieLe and ModifiePar are the ones written in the insert.
        unite.ModifyDateCreeUserProperties()

        p = command.CreateParameter
        p.ParameterName = "Creele"
        p.Value = unite.CreerLe
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "CreePar"
        p.Value = unite.CreerPar
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "Modifiele"
        p.Value = unite.ModifieLe
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "ModifiePar"
        p.Value = unite.ModifiePar
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "inactivedate"
        ' Date.MinValue marks "not inactive", and the column gets NULL.
        ' CreateUniteAdminisFromDataReader leaves InactiveDate unset when the column is NULL.
        If unite.InactiveDate = Date.MinValue Then
            p.Value = DBNull.Value
        Else
            p.Value = unite.InactiveDate
        End If
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "remarque"
        p.Value = unite.Remarque
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "anciennom"
        p.Value = unite.AncienNom
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "description_2"
        If String.IsNullOrEmpty(unite.Description2) Then
            p.Value = DBNull.Value
        Else
            p.Value = unite.Description2
        End If
        command.Parameters.Add(p)
        ' Built as a SqlParameter rather than through CreateParameter so it can be typed BigInt
        ' with an output direction. Its name carries the @ prefix to match the SET @Id in
        ' sqlInsertion.
        p = New SqlParameter("@Id", SqlDbType.BigInt)
        p.Direction = ParameterDirection.Output
        command.Parameters.Add(p)

        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "CreerUniteAdmininistrative")
        ' p still refers to the @Id output parameter. Its value is only filled once
        ' ExecuteNonQuery has returned, so this assignment must stay after the execute.
        unite.Id = p.Value
        If command IsNot Nothing Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Updates an existing unit, matched by unite.Id, and refreshes its modification audit fields.
    ''' CREELE and CREEPAR are never in the SET list, so the creation audit values are kept.
    ''' </summary>
    Public Sub MettreAJourUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteadministrativeDAL.MettreAJourUniteAdmininistrative

        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "MettreAJourUniteAdmininistrative")
        ' The SET list is built in pieces. The location assignment may be appended further down,
        ' and the WHERE clause is added last, just before CommandText is set.
        Dim query As String = "UPDATE SYGID_UNITEADMINISTRATIVE" + " SET DESCRIPTION=@description, CODE=@code, " +
                               "IDCONVENTION=@idconvention, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, " +
                               "INACTIVEDATE=@inactivedate, REMARQUE=@remarque, ANCIENNOM=@anciennom, DESCRIPTION_2=@description_2"

        Session.BindToTransaction(command)
        Dim p As IDataParameter = command.CreateParameter
        p.DbType = DbType.String
        p.Value = unite.Description
        p.ParameterName = "description"
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.Value = unite.Code
        p.ParameterName = "code"
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.Int64
        p.ParameterName = "idconvention"
        ' Unlike the insert, a convention with ID 0 is written here as 0 rather than stored
        ' as NULL.
        If unite.Convention IsNot Nothing Then
            p.Value = unite.Convention.ID
        Else
            p.Value = DBNull.Value
        End If
        command.Parameters.Add(p)

        ' Called before Modifiele and ModifiePar are read, so the values written are whatever it
        ' leaves on the unit.
        unite.ModifyDateModifUserProperties()

        p = command.CreateParameter
        p.ParameterName = "Modifiele"
        p.Value = unite.ModifieLe
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "ModifiePar"
        p.Value = unite.ModifiePar
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.ParameterName = "inactivedate"
        If unite.InactiveDate = Date.MinValue Then
            p.Value = DBNull.Value
        Else
            p.Value = unite.InactiveDate
        End If
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.Value = unite.Remarque
        p.ParameterName = "remarque"
        command.Parameters.Add(p)

        p = command.CreateParameter
        p.DbType = DbType.String
        p.Value = unite.AncienNom
        p.ParameterName = "anciennom"
        command.Parameters.Add(p)

        ' With no location on the unit, IDEMPLACEMENT is left out of the SET list and keeps its
        ' current database value; the update never clears it. The insert, by contrast, stores NULL
        ' for a missing location.
        If unite.Emplacement IsNot Nothing Then
            query += ", IDEMPLACEMENT = @refid "
            Dim pRefId As IDataParameter = command.CreateParameter
            pRefId.Value = unite.Emplacement.Id
            pRefId.ParameterName = "refid"
            pRefId.DbType = DbType.Int64
            command.Parameters.Add(pRefId)
        End If

        p = command.CreateParameter
        p.DbType = DbType.String
        p.ParameterName = "description_2"
        If String.IsNullOrEmpty(unite.Description2) Then
            p.Value = DBNull.Value
        Else
            p.Value = unite.Description2
        End If
        command.Parameters.Add(p)

        ' The WHERE clause is appended only after the optional IDEMPLACEMENT assignment. Otherwise
        ' that assignment would land after the WHERE and break the statement.
        query += " WHERE IDUNITEADMINISTRATIVE = @idunite "
        command.CommandText = query
        command.CommandType = CommandType.Text

        p = command.CreateParameter
        p.DbType = DbType.Int64
        p.ParameterName = "idunite"
        p.Value = unite.Id
        command.Parameters.Add(p)

        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "MettreAJourUniteAdmininistrative")
        If command IsNot Nothing Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Returns every unit with its joined location title and convention code, unfiltered and in no
    ''' particular order, since sqlSelect has no ORDER BY.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrative() As SortableBindingList(Of UniteAdministrative) Implements IUniteadministrativeDAL.ObtenirListeUniteAdministrative
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        command.CommandText = sqlSelect

        Return GetListe(command)
    End Function

    ''' <summary>
    ''' Runs the given command and maps each row through CreateUniteAdminisFromDataReader, so the
    ''' command must select sqlSelect's columns in sqlSelect's order. The command is disposed here,
    ''' so callers must not use it again. Any failure is logged and rethrown as the exception built
    ''' by MyTableConfiguration.GetDALException.
    ''' </summary>
    Protected Function GetListe(ByVal aCommand As IDbCommand) As SortableBindingList(Of UniteAdministrative)

        Dim liste As New SortableBindingList(Of UniteAdministrative)

        Dim reader As IDataReader = Nothing

        Try
            reader = aCommand.ExecuteReader()

            While reader.Read()
                Dim nouvelleUnite As UniteAdministrative = CreateUniteAdminisFromDataReader(reader)

                liste.Add(nouvelleUnite)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListe'", ex)
            Throw MyTableConfiguration.GetDALException("GetListe", ex)
        Finally
            ' The reader is closed only if it is still open. The command is disposed afterwards,
            ' in the same Finally, whether the read succeeded or failed.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Lists the units of one convention. An idConvention of 0 adds no WHERE clause, so it returns
    ''' every unit, exactly as ObtenirListeUniteAdministrative does.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrativePar(idConvention As Long) As SortableBindingList(Of UniteAdministrative) Implements IUniteadministrativeDAL.ObtenirListeUniteAdministrativePar
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        command.CommandText = sqlSelect
        Session.BindToTransaction(command)

        If idConvention <> 0 Then
            Dim p As IDataParameter = command.CreateParameter
            command.CommandText &= " WHERE U.IDCONVENTION  = @idconvention "
            p.ParameterName = "idconvention"
            p.Value = idConvention
            command.Parameters.Add(p)
        End If

        Return GetListe(command)
    End Function

    ''' <summary>
    ''' Loads one unit by id with the full column set. When no row matches, it returns a freshly
    ''' constructed UniteAdministrative instead of Nothing, unlike GetUnitAdminByCode. Callers must
    ''' therefore check the loaded fields to tell a miss from a hit.
    ''' </summary>
    Public Function ObtenirUniteAdministrative(ByVal id As Long) As UniteAdministrative Implements IUniteadministrativeDAL.ObtenirUniteAdministrative

        Dim resultat As New UniteAdministrative()
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Dim p As IDataParameter = command.CreateParameter()
        Dim reader As IDataReader = Nothing
        Session.BindToTransaction(command)

        command.CommandText = sqlSelect + " where U.iduniteadministrative = @idunite "
        p.ParameterName = "idunite"
        p.DbType = DbType.Int64
        p.Value = id
        command.Parameters.Add(p)

        Try
            reader = command.ExecuteReader()
            If reader.Read() Then
                resultat = CreateUniteAdminisFromDataReader(reader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirUniteAdministrative'", ex)
            Throw MyTableConfiguration.GetDALException("ObternirUniteAdministrative", ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If

        End Try

        Return resultat
    End Function

    ''' <summary>
    ''' Deletes the row whose id is unite.Id. Only the Id is read from the object; its other fields
    ''' play no part in the delete.
    ''' </summary>
    Public Sub SupprimerUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteadministrativeDAL.SupprimerUniteAdmininistrative
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "SupprimerUniteAdmininistrative")
        Dim p As IDataParameter = command.CreateParameter()

        Session.BindToTransaction(command)

        command.CommandText = sqlDelete
        p.DbType = DbType.Int64
        p.ParameterName = "idunite"
        p.Value = unite.Id
        command.Parameters.Add(p)

        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "SupprimerUniteAdmininistrative")
        If command IsNot Nothing Then command.Dispose()
    End Sub

    ''' <summary>
    ''' Lists the units reached through groups: each group linked to rule idregle in
    ''' SYGID_UNITEADMGROUPEAREGLE, then each unit linked to such a group. There is no DISTINCT, so
    ''' a unit in two groups tied to the same rule appears twice in the list. Only id, convention
    ''' id, code, description and location id are loaded.
    ''' </summary>
    Function ObtenirListeUniteAdministrativesPourRegle(ByVal idregle As Long) As List(Of UniteAdministrative) Implements IUniteadministrativeDAL.ObtenirListeUniteAdministrativesPourRegle
        Dim command As IDbCommand = Session.Connection.CreateCommand
        Dim parameter As IDataParameter = command.CreateParameter
        Dim liste As List(Of UniteAdministrative) = New List(Of UniteAdministrative)
        Dim reader As IDataReader = Nothing

        Session.BindToTransaction(command)

        command.CommandType = CommandType.Text
        ' Five columns in the order CreateUniteAdminisGroupFromDataReader expects: id,
        ' idconvention, code, description, idemplacement. The three tables are joined through the
        ' WHERE conditions.
        command.CommandText = "SELECT SYGID_UNITEADMINISTRATIVE.iduniteadministrative, SYGID_UNITEADMINISTRATIVE.idconvention, SYGID_UNITEADMINISTRATIVE.code, SYGID_UNITEADMINISTRATIVE.description, SYGID_UNITEADMINISTRATIVE.idemplacement " +
        "from SYGID_UNITEADMGROUPEAREGLE, SYGID_UNITEADMAUNITEADMGROUPE, SYGID_UNITEADMINISTRATIVE " +
        "where SYGID_UNITEADMGROUPEAREGLE.idgroupeuniteadm = SYGID_UNITEADMAUNITEADMGROUPE.IDGROUPEUNITEADM and " +
        "SYGID_UNITEADMAUNITEADMGROUPE.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE and " +
        "SYGID_UNITEADMGROUPEAREGLE.IDREGLE = @idregle"

        parameter.Value = idregle
        parameter.ParameterName = "IdRegle"
        command.Parameters.Add(parameter)

        Try
            reader = command.ExecuteReader()

            ' There is no Catch block here. Errors reach the caller without being logged or
            ' wrapped, but the Finally still closes the reader and disposes the command.
            While (reader.Read)
                Dim unite As UniteAdministrative = CreateUniteAdminisGroupFromDataReader(reader)
                liste.Add(unite)
            End While
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return liste

    End Function
    ''' <summary>
    ''' Retourne la liste d'unité administrative pour l'emplacement passé en paramètre
    ''' </summary>
    ''' <param name="idEmplacement">l'id de l'emplacement</param>
    ''' <returns>Retourne la liste des unités administratives de l'emplacement</returns>
    Function ObtenirListeUniteAdministrativesPourEmplacement(idEmplacement As Long) As List(Of UniteAdministrative) Implements IUniteadministrativeDAL.ObtenirListeUniteAdministrativesPourEmplacement
        Dim command As IDbCommand = Session.Connection.CreateCommand
        Dim parameter As IDataParameter = command.CreateParameter
        Dim liste As List(Of UniteAdministrative) = New List(Of UniteAdministrative)
        Dim reader As IDataReader = Nothing

        Session.BindToTransaction(command)

        command.CommandType = CommandType.Text
        ' Same five-column layout as the rule query, filtered only on the location id. A unit with
        ' a NULL location never matches.
        command.CommandText = "SELECT SYGID_UNITEADMINISTRATIVE.iduniteadministrative, SYGID_UNITEADMINISTRATIVE.idconvention, SYGID_UNITEADMINISTRATIVE.code, SYGID_UNITEADMINISTRATIVE.description, SYGID_UNITEADMINISTRATIVE.idemplacement " +
        "from SYGID_UNITEADMINISTRATIVE " +
        "where SYGID_UNITEADMINISTRATIVE.idemplacement = @idEmplacement "

        parameter.Value = idEmplacement
        parameter.ParameterName = "IdEmplacement"
        command.Parameters.Add(parameter)

        Try
            reader = command.ExecuteReader()

            While (reader.Read)
                Dim unite As UniteAdministrative = CreateUniteAdminisGroupFromDataReader(reader)
                liste.Add(unite)
            End While
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return liste

    End Function

    ''' <summary>
    ''' Builds a partial unit from the five-column layout. The convention and the location become
    ''' objects holding only their id, and are created only when their column is not NULL. The
    ''' location title, the audit fields and the remarks are left unset.
    ''' </summary>
    Private Function CreateUniteAdminisGroupFromDataReader(ByVal reader As IDataReader) As UniteAdministrative
        Dim uniteAdmin As UniteAdministrative = New UniteAdministrative()

        With reader
            uniteAdmin.Id = .GetInt64(0)
            If (Not reader.IsDBNull(1)) Then
                uniteAdmin.Convention = New GED.Convention()
                uniteAdmin.Convention.ID = reader.GetInt64(1)
            End If
            If (Not .IsDBNull(2)) Then uniteAdmin.Code = EncodeString(.GetString(2))
            If (Not .IsDBNull(3)) Then uniteAdmin.Description = EncodeString(.GetString(3))
            If (Not reader.IsDBNull(4)) Then
                uniteAdmin.Emplacement = New GED.Emplacement
                uniteAdmin.Emplacement.Id = reader.GetInt64(4)
            End If
        End With
        Return uniteAdmin
    End Function

    ''' <summary>
    ''' Maps one sqlSelect row onto a new unit, column by position. Each nullable column is skipped
    ''' when NULL, so that field keeps its default. Every string goes through EncodeString.
    ''' </summary>
    Private Function CreateUniteAdminisFromDataReader(ByVal reader As IDataReader) As UniteAdministrative
        Dim uniteAdmin As UniteAdministrative = New UniteAdministrative()
        With reader
            uniteAdmin.Id = .GetInt64(0)
            If (Not .IsDBNull(1)) Then uniteAdmin.Code = EncodeString(.GetString(1))
            If (Not .IsDBNull(2)) Then uniteAdmin.Description = EncodeString(.GetString(2))
            If (Not .IsDBNull(3)) Then uniteAdmin.CreerLe = .GetDateTime(3)
            If (Not .IsDBNull(4)) Then uniteAdmin.CreerPar = EncodeString(.GetString(4))
            If (Not .IsDBNull(5)) Then uniteAdmin.ModifieLe = .GetDateTime(5)
            If (Not .IsDBNull(6)) Then uniteAdmin.ModifiePar = EncodeString(.GetString(6))
            If (Not .IsDBNull(7)) Then uniteAdmin.InactiveDate = .GetDateTime(7)
            If (Not reader.IsDBNull(8)) Then
                uniteAdmin.Convention = New GED.Convention()
                uniteAdmin.Convention.ID = reader.GetInt64(8)
            End If
            If (Not reader.IsDBNull(9)) Then
                Dim idEmplacement As Long = reader.GetInt64(9)
                uniteAdmin.Emplacement = New GED.Emplacement()
                uniteAdmin.Emplacement.Id = idEmplacement
                ' Column 10 is the joined location title; it fills both the location's Titre and
                ' EmplacementDescr.
                uniteAdmin.Emplacement.Titre = EncodeString(reader.GetString(10))
                uniteAdmin.EmplacementDescr = EncodeString(reader.GetString(10))
            End If
            If (Not .IsDBNull(11)) Then uniteAdmin.Remarque = EncodeString(.GetString(11))
            If (Not .IsDBNull(12)) Then uniteAdmin.AncienNom = EncodeString(.GetString(12))
            If (Not .IsDBNull(13)) Then uniteAdmin.Description2 = EncodeString(.GetString(13))
            ' Column 14 is C.CODE. It can be non-NULL only when the LEFT JOIN found a convention,
            ' which needs a non-NULL IDCONVENTION, so Convention was already created at column 8.
            If (Not .IsDBNull(14)) Then uniteAdmin.Convention.description = EncodeString(.GetString(14))
        End With
        Return uniteAdmin
    End Function


    ''' <summary>
    ''' Searches units with a case- and accent-insensitive LIKE on one chosen column. typeSearch
    ''' selects the column: "Description", "Emplacement" (location title), "Remarque" or
    ''' "AncienNom". Any other value, including "Code", searches on the code. An idConvention other
    ''' than 0 also limits the results to that convention.
    ''' </summary>
    Public Function FindUnitesAdminBy(ByVal typeSearch As String,
                                    ByVal textSearch As String,
                                    ByVal idConvention As Long) As SortableBindingList(Of UniteAdministrative) _
                                    Implements IUniteAdministrativeDAL.FindUnitesAdminBy
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim liste As New SortableBindingList(Of UniteAdministrative)
        Try
            command = New SqlCommand
            command.Connection = DataSourceConnection
            command.CommandType = CommandType.Text
            Session.BindToTransaction(command)

            ' The WHERE clause is first written against lower(u.Code), and the branches below
            ' replace that exact, case-sensitive text. sqlSelect only contains U.CODE in upper
            ' case, so only the WHERE clause is rewritten. COLLATE French_CI_AI makes the
            ' comparison ignore case and accents.
            command.CommandText = String.Concat(sqlSelect, " where lower(u.Code) like @textSearch COLLATE French_CI_AI")
            If typeSearch = "Description" Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Description)")
            ElseIf typeSearch = "Emplacement" Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(e.titre)")
            ElseIf typeSearch = "Remarque" Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Remarque)")
            ElseIf typeSearch = "AncienNom" Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Anciennom)")
            End If
            ' The search is a prefix match unless the caller supplies a trailing wildcard. For
            ' example, "Ab" becomes the pattern "ab%", "%ab%" is passed unchanged, and an empty
            ' string becomes "%", which matches every non-NULL value.
            If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%" Then
                MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, textSearch.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If
            If idConvention <> 0 Then
                command.CommandText += " AND u.IDCONVENTION = @IdConvention"
                MssqlCommun.AddParamToCommand(command, "IdConvention", SqlDbType.BigInt, idConvention)
            End If

            reader = command.ExecuteReader()

            While reader.Read()
                liste.Add(CreateUniteAdminisFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then command.Dispose()
        End Try
        Return liste
    End Function


    ''' <summary>
    ''' Returns the distinct unit codes whose upper-cased value lies between fromCode and toCode,
    ''' both bounds included and both upper-cased before the compare. An empty fromCode leaves the
    ''' range open at the bottom. An empty toCode is replaced with a long run of "Z", which sits
    ''' above ordinary codes. For example, "a1" to "b" keeps "A5" and "B", but not "B2".
    ''' </summary>
    Public Function GetIntervalCodeUnitAdm(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String) Implements IUniteAdministrativeDAL.GetIntervalCodeUnitAdm
        Dim liste As New List(Of String)
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Dim reader As IDataReader = Nothing

        If String.IsNullOrEmpty(fromCode) Then
            fromCode = String.Empty
        End If

        If String.IsNullOrEmpty(toCode) Then
            toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"
        End If

        Session.BindToTransaction(command)

        command.CommandType = CommandType.Text
        command.CommandText = "SELECT DISTINCT SYGID_UNITEADMINISTRATIVE.code from SYGID_UNITEADMINISTRATIVE " +
                              "where upper(SYGID_UNITEADMINISTRATIVE.code) between @fromCode and @toCode"

        Dim p As IDataParameter = command.CreateParameter()

        p.Value = fromCode.ToUpper()
        p.ParameterName = "fromCode"
        command.Parameters.Add(p)

        p = command.CreateParameter()
        p.Value = toCode.ToUpper()
        p.ParameterName = "toCode"
        command.Parameters.Add(p)

        'Classe(s)Dossier(s)
        If idConvList.Count > 0 Then
            Dim strNumConv As New Text.StringBuilder()
            For Each NumConv As Long In idConvList
                strNumConv.Append("," & NumConv.ToString)
            Next
            strNumConv.Remove(0, 1)
            command.CommandText += " and idConvention in (" & strNumConv.ToString & ")"
        End If

        ' There is no Catch block here. Errors propagate unlogged and unwrapped, while the Finally
        ' still releases the reader and the command.
        Try
            reader = command.ExecuteReader()

            While reader.Read()
                liste.Add(EncodeString(reader.GetString(0)))
            End While
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Casts the session connection to SqlConnection for the methods that build a SqlCommand
    ''' directly. CType throws InvalidCastException when the session holds another kind of
    ''' connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, Data.SqlClient.SqlConnection)
        End Get
    End Property

    Public Function GetUnitAdminByCode(ByVal code As String, ByVal idConvention As Long) As UniteAdministrative Implements IUniteAdministrativeDAL.GetUnitAdminByCode
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim UnitAdmin As UniteAdministrative = Nothing

        command = New SqlCommand
        command.Connection = DataSourceConnection
        command.CommandType = CommandType.Text
        Session.BindToTransaction(command)

        command.CommandText = String.Concat(sqlSelect, " where U.CODE = @code and U.IDCONVENTION = @idConvention")
        MssqlCommun.AddParamToCommand(command, "code", SqlDbType.NVarChar, code)
        MssqlCommun.AddParamToCommand(command, "IdConvention", SqlDbType.BigInt, idConvention)

        Try
            reader = command.ExecuteReader()

            If reader.Read Then
                UnitAdmin = CreateUniteAdminisFromDataReader(reader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUnitAdminByCode'", ex)
            Throw MyTableConfiguration.GetDALException("GetUnitAdminByCode", ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return UnitAdmin
    End Function

    ''' <summary>
    ''' Returns True when at least one unit has exactly this code in this convention, by counting
    ''' the matching rows. The same NULL rule as GetUnitAdminByCode applies: with idConvention 0,
    ''' units stored without a convention are not counted.
    ''' </summary>
    Public Function IsUnitAdmCodeExist(ByVal code As String, ByVal idConvention As Long) As Boolean Implements IUniteAdministrativeDAL.IsUnitAdmCodeExist
        Dim exists As Boolean
        Dim command As SqlCommand = Nothing

        command = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) AS compte FROM SYGID_UNITEADMINISTRATIVE WHERE CODE = @code AND IDCONVENTION = @idConvention", DataSourceConnection)
        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "code", SqlDbType.NVarChar, code)
        MssqlCommun.AddParamToCommand(command, "IdConvention", SqlDbType.BigInt, idConvention)

        Try
            ' ExecuteScalar returns the single COUNT(*) value, converted to Long. Zero rows gives
            ' 0, so exists keeps its default of False.
            Dim result As Long = CLng(command.ExecuteScalar())

            If result > 0 Then
                exists = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsUnitAdmCodeExist'", ex)
            Throw MyTableConfiguration.GetDALException("IsUnitAdmCodeExist", ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return exists
    End Function

    ''' <summary>
    ''' Private, so it is reached only through IUniteAdministrativeDAL.GetUnitAdmCodesList. It
    ''' returns the distinct codes of the given unit ids, or of every unit when idList is empty.
    ''' Each code is trimmed and lower-cased after DISTINCT has run in SQL, so codes that differ
    ''' only in case or padding can appear more than once.
    ''' </summary>
    Private Function IUniteAdministrativeDAL_GetUnitAdmCodesList(idList As List(Of Long)) As List(Of String) Implements IUniteAdministrativeDAL.GetUnitAdmCodesList
        Dim results As New List(Of String)
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        Try
            command = MssqlCommun.CreateMssqlTextCommand("SELECT DISTINCT CODE FROM SYGID_UNITEADMINISTRATIVE", DataSourceConnection)
            Session.BindToTransaction(command)

            ' The ids are joined with OR inside one parenthesised WHERE. For example, [5, 9]
            ' appends " WHERE (IDUNITEADMINISTRATIVE=5 OR IDUNITEADMINISTRATIVE=9)". The first id
            ' adds " WHERE (" and each later id adds " OR ".
            If idList.Count > 0 Then
                Dim sbClause As New Text.StringBuilder
                For Each id As Long In idList
                    If sbClause.Length > 0 Then
                        sbClause.Append(" OR ")
                    Else
                        sbClause.Append(" WHERE (")
                    End If
                    sbClause.Append("IDUNITEADMINISTRATIVE=" & id.ToString)
                Next
                sbClause.Append(")")
                command.CommandText += sbClause.ToString
            End If

            reader = command.ExecuteReader
            While reader.Read
                results.Add(EncodeString(reader.GetString(0)).Trim.ToLower)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUnitAdmCodesList'", ex)
            Throw MyTableConfiguration.GetDALException("GetUnitAdmCodesList", ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return results
    End Function


    ''' <summary>
    ''' Returns the ID of each OBJET row whose IDUNITEADMINISTRATIVE is the given unit, which shows
    ''' which objects depend on that unit. No rows gives an empty list.
    ''' </summary>
    Function GetListeIDUsingUnitAdm(idUniteAdmin As Long) As List(Of Long) Implements IUniteAdministrativeDAL.GetListeIDUsingUnitAdm
        Dim resultLIst As New List(Of Long)
        Dim sql As String = "SELECT ID FROM OBJET where IDUNITEADMINISTRATIVE = @iduniteadministrative "

        Dim command As SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing

        Try
            command = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(command)

            MssqlCommun.AddParamToCommand(command, "iduniteadministrative", System.Data.SqlDbType.BigInt, idUniteAdmin)

            reader = command.ExecuteReader()

            While reader.Read
                resultLIst.Add(reader.GetInt64(0))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeIDUsingUnitAdm'", ex)
            ' The error is logged and then the same exception object is rethrown. It is not
            ' wrapped in a DAL exception the way the other lookups wrap theirs.
            Throw ex
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return resultLIst
    End Function
#End Region


End Class
