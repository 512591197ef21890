' Reads and writes administrative-unit rows in the Oracle table SYGID_UNITEADMINISTRATIVE, using
' the connection and transaction held by the inherited Session. Every command is bound to the
' session transaction with Session.BindToTransaction before it runs, and each call creates its own
' command and reader and disposes them before returning. The shared sqlSelect text, joined to the
' emplacement and convention tables, feeds the list, lookup and search methods, which all map rows
' by column position through CreateUniteAdminisFromDataReader. The rule and emplacement queries
' use a narrower column list and CreateUniteAdminisGroupFromDataReader. Writes run through
' MyTableConfiguration.Handler, while most reads log failures and rethrow the exception built by
' MyTableConfiguration.GetDALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports System
Imports System.Data
Imports Oracle.DataAccess.Client
Imports System.Data.Common
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.ComponentModel
Imports System.Text
Imports System.Collections.Generic

Public Class OracleUniteAdministrativeDAL : Inherits BaseDAL : Implements IUniteAdministrativeDAL

#Region "Champs privés"

    ''' <summary>
    ''' One logger is shared by all instances and is used in the catch blocks to log a failure
    ''' before it is wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' The insert is wrapped in a PL/SQL block so that INSERT ... RETURNING can pass the generated
    ''' IDUNITEADMINISTRATIVE out through the bind :IDRETURN, which CreerUniteAdmininistrative reads
    ''' after execution. The VALUES placeholders appear in the same order as that method adds its
    ''' parameters.
    ''' </summary>
    Private sqlInsertion As String = " DECLARE IDRETURN NUMBER(16); " & _
                                     "BEGIN INSERT INTO SYGID_UNITEADMINISTRATIVE (DESCRIPTION, CODE, IDEMPLACEMENT, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, REMARQUE, ANCIENNOM, DESCRIPTION_2) " & _
                                     "VALUES (:description, :code, :idemplacement, :idconvention, :Creele, :CreePar, :Modifiele, :ModifiePar, :inactivedate, :remarque, :anciennom, :description_2) " & _
                                     " returning IDUNITEADMINISTRATIVE into :IDRETURN; END; "

    ''' <summary>
    ''' Deletes by primary key only, so callers need to supply just the Id of the unit.
    ''' </summary>
    Private sqlDelete As String = "DELETE SYGID_UNITEADMINISTRATIVE WHERE IDUNITEADMINISTRATIVE = :idunite "

    ''' <summary>
    ''' Column order is a contract: CreateUniteAdminisFromDataReader reads ordinals 0 to 14 in
    ''' exactly this order, ending with the convention CODE at 14, so inserting or moving a column
    ''' shifts every field after it. Both joins are outer, so units with no emplacement or
    ''' convention still appear, with nulls in the joined columns. There is no WHERE clause, so
    ''' callers append one that begins with WHERE.
    ''' </summary>
    Private sqlSelect As String = "SELECT U.IDUNITEADMINISTRATIVE AS IDUNITEADMINISTRATIVE, U.CODE AS CODE, " & _
           "       U.DESCRIPTION AS DESCRIPTION, U.CREELE, U.CREEPAR, U.MODIFIELE, U.MODIFIEPAR, " & _
           "       U.INACTIVEDATE, U.IDCONVENTION, U.IDEMPLACEMENT AS IDEMPLACEMENT, E.TITRE AS NOMEMPLACEMENT, " & _
           "       U.REMARQUE AS REMARQUE, U.ANCIENNOM AS ANCIENNOM, U.DESCRIPTION_2, C.CODE FROM SYGID_UNITEADMINISTRATIVE U " & _
           "       LEFT OUTER JOIN SYGID_EMPLACEMENT E ON U.IDEMPLACEMENT = E.IDEMPLACEMENT " & _
           "       LEFT OUTER JOIN CONVENTION C ON U.IDCONVENTION = C.OBJETID "

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' Inserts a new unit and then writes the database-generated key back into unite.Id, so the
    ''' caller's object is updated in place; the audit properties of unite are also assigned during
    ''' the call.
    ''' </summary>
    Public Sub CreerUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteAdministrativeDAL.CreerUniteAdmininistrative
        ' Command creation and execution both go through MyTableConfiguration.Handler with this
        ' method's name, and BindToTransaction must come before execution so the insert runs
        ' inside the session's current transaction.
        Dim command As IDbCommand = MyTableConfiguration.Handler(Function() Session.Connection.CreateCommand(), "CreerUniteAdmininistrative")
        Session.BindToTransaction(command)

        command.CommandText = sqlInsertion

        ' Parameters are added in the same order as the placeholders in sqlInsertion. A command
        ' created this way does not set BindByName, and ODP.NET binds by position by default, so
        ' reordering these blocks would put values in the wrong columns.
        Dim dtlParameter As IDataParameter = command.CreateParameter()

        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "description"
        dtlParameter.Value = unite.Description
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "code"
        dtlParameter.Value = unite.Code
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.Int64
        dtlParameter.ParameterName = "idemplacement"
        ' A missing emplacement and an Id of 0 are treated alike: Value stays unassigned instead
        ' of sending 0 as a foreign key.
        If (Not unite.Emplacement Is Nothing) AndAlso (unite.Emplacement.Id <> 0) Then
            dtlParameter.Value = unite.Emplacement.Id
        End If
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.Int64
        dtlParameter.ParameterName = "idconvention"
        If (Not unite.Convention Is Nothing) AndAlso (unite.Convention.ID <> 0) Then
            dtlParameter.Value = unite.Convention.ID
        End If
        command.Parameters.Add(dtlParameter)

        ' This must run before the four audit parameters below, because they read CreerLe,
        ' CreerPar, ModifieLe and ModifiePar from unite and so take whatever this call assigns.
        unite.ModifyDateCreeUserProperties()

        ' No DbType is set on the audit parameters, so the provider infers the type from the
        ' assigned value.
        dtlParameter = command.CreateParameter()

        dtlParameter.ParameterName = "Creele"
        dtlParameter.Value = unite.CreerLe
        command.Parameters.Add(dtlParameter)


        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "CreePar"
        dtlParameter.Value = unite.CreerPar
        command.Parameters.Add(dtlParameter)


        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "Modifiele"
        dtlParameter.Value = unite.ModifieLe
        command.Parameters.Add(dtlParameter)


        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "ModifiePar"
        dtlParameter.Value = unite.ModifiePar
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "inactivedate"
        ' Date.MinValue stands for "no inactive date" in the object and is stored as NULL.
        If unite.InactiveDate = Date.MinValue Then
            dtlParameter.Value = System.DBNull.Value
        Else
            dtlParameter.Value = unite.InactiveDate
        End If
        command.Parameters.Add(dtlParameter)


        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "remarque"
        dtlParameter.Value = unite.Remarque
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "anciennom"
        dtlParameter.Value = unite.AncienNom
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "description_2"
        ' Null and empty strings both become NULL in DESCRIPTION_2, so the two cannot be told
        ' apart after a round trip.
        If String.IsNullOrEmpty(unite.Description2) Then
            dtlParameter.Value = System.DBNull.Value
        Else
            dtlParameter.Value = unite.Description2
        End If
        command.Parameters.Add(dtlParameter)

        ' The output bind is a concrete OracleParameter with OracleDbType.Int64, so Value holds
        ' the returned key after execution. It is added last because :IDRETURN is the last
        ' placeholder in the block.
        Dim param As New OracleParameter()
        param.OracleDbType = OracleDbType.Int64
        param.ParameterName = "IDRETURN"
        param.Direction = ParameterDirection.Output
        command.Parameters.Add(param)

        ' After execution, the :IDRETURN value is turned into unite.Id through ToString and
        ' Long.Parse.
        MyTableConfiguration.Handler(Function() command.ExecuteNonQuery(), "CreerUniteAdmininistrative")

        'Recuperer la cle autoincrement
        unite.Id = Long.Parse(param.Value.ToString())

        If command IsNot Nothing Then
            command.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Updates the editable columns of the row whose key is unite.Id. CREELE and CREEPAR are never
    ''' part of the statement, so the creation audit values are kept.
    ''' </summary>
    Public Sub MettreAJourUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteAdministrativeDAL.MettreAJourUniteAdmininistrative
        Dim command As IDbCommand = MyTableConfiguration.Handler(Function() Session.Connection.CreateCommand(), "MettreAJourUniteAdmininistrative")
        Session.BindToTransaction(command)

        ' The statement is assembled in pieces: the SET list may gain IDEMPLACEMENT and the WHERE
        ' clause is appended last, so the text is assigned to the command only once it is
        ' complete.
        Dim sqlQuery As String = "UPDATE SYGID_UniteAdministrative " & _
                                 "SET DESCRIPTION=:description, CODE=:code, IDCONVENTION=:idconvention, " & _
                                 "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, INACTIVEDATE=:inactivedate, REMARQUE=:remarque, ANCIENNOM=:anciennom, DESCRIPTION_2=:description_2 "

        ' As in the insert, parameters follow placeholder order because binding on this command is
        ' positional; this is why refid is added before idunite.
        Dim dtlParameter As IDataParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.Value = unite.Description
        dtlParameter.ParameterName = "description"
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.Value = unite.Code
        dtlParameter.ParameterName = "code"
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.Int64
        dtlParameter.ParameterName = "idconvention"
        ' Unlike the insert, a convention with ID 0 is sent as 0; only a Nothing convention leaves
        ' Value unassigned.
        If Not unite.Convention Is Nothing Then
            dtlParameter.Value = unite.Convention.ID
        End If
        command.Parameters.Add(dtlParameter)

        ' This is called before Modifiele and ModifiePar are read, so those parameters carry the
        ' values it assigns on unite.
        unite.ModifyDateModifUserProperties()

        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "Modifiele"
        dtlParameter.Value = unite.ModifieLe
        command.Parameters.Add(dtlParameter)


        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "ModifiePar"
        dtlParameter.Value = unite.ModifiePar
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.ParameterName = "inactivedate"
        If unite.InactiveDate = Date.MinValue Then
            dtlParameter.Value = System.DBNull.Value
        Else
            dtlParameter.Value = unite.InactiveDate
        End If
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.Value = unite.Remarque
        dtlParameter.ParameterName = "remarque"
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.Value = unite.AncienNom
        dtlParameter.ParameterName = "anciennom"
        command.Parameters.Add(dtlParameter)

        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.String
        dtlParameter.ParameterName = "description_2"
        If String.IsNullOrEmpty(unite.Description2) Then
            dtlParameter.Value = System.DBNull.Value
        Else
            dtlParameter.Value = unite.Description2
        End If
        command.Parameters.Add(dtlParameter)

        ' When Emplacement is Nothing, IDEMPLACEMENT is left out of SET entirely, so the stored
        ' emplacement is kept rather than cleared; an Emplacement with Id 0 is written as 0.
        If Not unite.Emplacement Is Nothing Then
            sqlQuery &= ", IDEMPLACEMENT = :refid "

            Dim param As IDataParameter = command.CreateParameter()
            param.Value = unite.Emplacement.Id
            param.ParameterName = "refid"
            param.DbType = DbType.Int64
            command.Parameters.Add(param)
        End If

        sqlQuery &= " WHERE IDUNITEADMINISTRATIVE = :idunite "

        command.CommandText = sqlQuery
        command.CommandType = CommandType.Text

        ' idunite is added last to match its position at the end of the statement.
        dtlParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.Int64
        dtlParameter.ParameterName = "idunite"
        dtlParameter.Value = unite.Id
        command.Parameters.Add(dtlParameter)

        MyTableConfiguration.Handler(Function() command.ExecuteNonQuery(), "MettreAJourUniteAdmininistrative")
        If command IsNot Nothing Then
            command.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns every unit with no filter, in whatever order the database yields, since sqlSelect
    ''' has no ORDER BY.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrative() As SortableBindingList(Of UniteAdministrative) Implements IUniteAdministrativeDAL.ObtenirListeUniteAdministrative
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        ' GetListe takes ownership of the command and disposes it, so the command is not touched
        ' again here.
        command.CommandText = sqlSelect

        Return GetListe(command)
    End Function

    ''' <summary>
    ''' Runs an already prepared command and maps each row with the full sqlSelect layout, so the
    ''' command must select those columns in that order. Both the reader and the passed command are
    ''' disposed in Finally, which means callers hand over ownership. Failures are logged and
    ''' rethrown as the exception from MyTableConfiguration.GetDALException. A query with no rows
    ''' gives an empty list, not Nothing.
    ''' </summary>
    Protected Function GetListe(aCommand As IDbCommand) As SortableBindingList(Of UniteAdministrative)
        Dim uniteAdmins As SortableBindingList(Of UniteAdministrative) = New SortableBindingList(Of UniteAdministrative)()

        Dim dataReader As IDataReader = Nothing
        Try
            dataReader = aCommand.ExecuteReader()

            While dataReader.Read()
                Dim uniteAdmin As UniteAdministrative = CreateUniteAdminisFromDataReader(dataReader)
                uniteAdmins.Add(uniteAdmin)
            End While

        Catch exception As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetListe'", exception)
            Throw MyTableConfiguration.GetDALException("GetListe", exception)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try

        Return uniteAdmins
    End Function

    ''' <summary>
    ''' An idConvention of 0 means no filter, giving the same result as
    ''' ObtenirListeUniteAdministrative; any other value keeps only the units attached to that
    ''' convention.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrativePar(ByVal idConvention As Long) As SortableBindingList(Of UniteAdministrative) Implements IUniteAdministrativeDAL.ObtenirListeUniteAdministrativePar
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)

        command.CommandText = sqlSelect

        If idConvention <> 0 Then
            ' sqlSelect has no WHERE yet, so this filter starts one, using the alias U declared in
            ' its FROM clause.
            command.CommandText &= " WHERE U.IDCONVENTION  = :idconvention "
            Dim dtlParameter As IDataParameter = command.CreateParameter()
            dtlParameter.ParameterName = "idconvention"
            dtlParameter.Value = idConvention
            command.Parameters.Add(dtlParameter)
        End If

        Return GetListe(command)
    End Function

    ''' <summary>
    ''' Looks up a unit by primary key. When no row matches, the freshly constructed
    ''' UniteAdministrative is returned rather than Nothing, so a Nothing test cannot detect a
    ''' missing unit.
    ''' </summary>
    Public Function ObtenirUniteAdministrative(ByVal id As Long) As UniteAdministrative Implements IUniteAdministrativeDAL.ObtenirUniteAdministrative
        Dim uniteAdministrative As UniteAdministrative = New UniteAdministrative()
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        command.CommandText = sqlSelect & " where U.iduniteadministrative = :idunite "

        'paramètres
        Dim param As IDataParameter = command.CreateParameter()
        param.ParameterName = "idunite"
        param.DbType = DbType.Int64
        param.Value = id
        command.Parameters.Add(param)

        Dim dataReader As IDataReader = Nothing
        Try
            dataReader = command.ExecuteReader()
            ' Only the first row is read, since the primary key allows at most one.
            If dataReader.Read() Then
                uniteAdministrative = CreateUniteAdminisFromDataReader(dataReader)
            End If
        Catch exception As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'ObtenirUniteAdministrative'", exception)
            Throw MyTableConfiguration.GetDALException("ObternirUniteAdministrative", exception)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return uniteAdministrative

    End Function

    ''' <summary>
    ''' Deletes by unite.Id alone; the other properties of unite are ignored.
    ''' </summary>
    Public Sub SupprimerUniteAdmininistrative(ByVal unite As UniteAdministrative) Implements IUniteAdministrativeDAL.SupprimerUniteAdmininistrative
        Dim command As IDbCommand = MyTableConfiguration.Handler(Function() Session.Connection.CreateCommand(), "SupprimerUniteAdmininistrative")
        Session.BindToTransaction(command)

        command.CommandText = sqlDelete

        Dim dtlParameter As IDataParameter = command.CreateParameter()
        dtlParameter.DbType = DbType.Int64
        dtlParameter.ParameterName = "idunite"
        dtlParameter.Value = unite.Id
        command.Parameters.Add(dtlParameter)

        MyTableConfiguration.Handler(Function() command.ExecuteNonQuery(), "SupprimerUniteAdmininistrative")

        If command IsNot Nothing Then
            command.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Returns the units that belong to any unit group linked to rule idregle, by joining the
    ''' group-to-rule, unit-to-group and unit tables. There is no DISTINCT, so a unit reached
    ''' through two groups of the same rule appears twice. There is no Catch, so provider exceptions
    ''' reach the caller unwrapped.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrativesPourRegle(ByVal idregle As Long) As System.Collections.Generic.List(Of UniteAdministrative) Implements IUniteAdministrativeDAL.ObtenirListeUniteAdministrativesPourRegle
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        Dim param As IDataParameter = command.CreateParameter
        Dim uniteAdmins As List(Of UniteAdministrative) = New List(Of UniteAdministrative)
        Dim dataReader As IDataReader = Nothing
        Dim uniteAdmin As UniteAdministrative
        command.CommandType = CommandType.Text
        ' Column order here must match the ordinals read by CreateUniteAdminisGroupFromDataReader:
        ' id, convention id, code, description, emplacement id.
        command.CommandText = "SELECT SYGID_UNITEADMINISTRATIVE.iduniteadministrative, SYGID_UNITEADMINISTRATIVE.idconvention, SYGID_UNITEADMINISTRATIVE.code, SYGID_UNITEADMINISTRATIVE.description, SYGID_UNITEADMINISTRATIVE.idemplacement from SYGID_UNITEADMGROUPEAREGLE, SYGID_UNITEADMAUNITEADMGROUPE, SYGID_UNITEADMINISTRATIVE where SYGID_UNITEADMGROUPEAREGLE.idgroupeuniteadm = SYGID_UNITEADMAUNITEADMGROUPE.IDGROUPEUNITEADM and SYGID_UNITEADMAUNITEADMGROUPE.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE and SYGID_UNITEADMGROUPEAREGLE.IDREGLE = :idregle"
        param.Value = idregle
        param.ParameterName = "IdRegle"
        command.Parameters.Add(param)
        Try
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                uniteAdmin = CreateUniteAdminisGroupFromDataReader(dataReader)
                uniteAdmins.Add(uniteAdmin)
            End While
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return uniteAdmins
    End Function

    ''' <summary>
    ''' Uses the same narrow column list and mapper as the rule query, filtered on IDEMPLACEMENT.
    ''' Exceptions are not wrapped here either.
    ''' </summary>
    Public Function ObtenirListeUniteAdministrativesPourEmplacement(ByVal idEmplacement As Long) As List(Of UniteAdministrative) Implements IUniteAdministrativeDAL.ObtenirListeUniteAdministrativesPourEmplacement
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        Dim param As IDataParameter = command.CreateParameter
        Dim uniteAdmins As List(Of UniteAdministrative) = New List(Of UniteAdministrative)
        Dim dataReader As IDataReader = Nothing
        Dim uniteAdmin As UniteAdministrative
        command.CommandType = CommandType.Text
        command.CommandText = "SELECT SYGID_UNITEADMINISTRATIVE.iduniteadministrative, SYGID_UNITEADMINISTRATIVE.idconvention, SYGID_UNITEADMINISTRATIVE.code, SYGID_UNITEADMINISTRATIVE.description, SYGID_UNITEADMINISTRATIVE.idemplacement from SYGID_UNITEADMINISTRATIVE where SYGID_UNITEADMINISTRATIVE.idemplacement = :idEmplacement"
        ' The single parameter fills :idEmplacement by position on this command, not by its name.
        param.Value = idEmplacement
        param.ParameterName = "IdRegle"
        command.Parameters.Add(param)
        Try
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                uniteAdmin = CreateUniteAdminisGroupFromDataReader(dataReader)
                uniteAdmins.Add(uniteAdmin)
            End While
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return uniteAdmins
    End Function

#End Region

#Region "Methodes privées"

    ''' <summary>
    ''' Maps the five-column rows of the rule and emplacement queries. Convention and Emplacement
    ''' objects are created only when their ids are not null, and each holds nothing but its id.
    ''' </summary>
    Private Function CreateUniteAdminisGroupFromDataReader(ByVal reader As IDataReader) As UniteAdministrative
        Dim uniteAdmin As UniteAdministrative = New UniteAdministrative()

        uniteAdmin.Id = reader.GetInt64(0)

        If Not reader.IsDBNull(1) Then
            uniteAdmin.Convention = New Convention()
            uniteAdmin.Convention.ID = reader.GetInt64(1)
        End If

        If Not reader.IsDBNull(2) Then
            uniteAdmin.Code = BaseDAL.EncodeString(reader.GetString(2))
        End If

        If Not reader.IsDBNull(3) Then
            uniteAdmin.Description = BaseDAL.EncodeString(reader.GetString(3))
        End If

        If Not reader.IsDBNull(4) Then
            Dim idEmplacement As Long = reader.GetInt64(4)
            uniteAdmin.Emplacement = New Emplacement()
            uniteAdmin.Emplacement.Id = idEmplacement
        End If

        Return uniteAdmin
    End Function

    ''' <summary>
    ''' Maps one sqlSelect row by ordinal. Every nullable column is checked with IsDBNull first, so
    ''' a null column leaves the matching property as the UniteAdministrative constructor set it.
    ''' </summary>
    Private Function CreateUniteAdminisFromDataReader(ByVal reader As IDataReader) As UniteAdministrative
        Dim uniteAdmin As UniteAdministrative = New UniteAdministrative()

        uniteAdmin.Id = reader.GetInt64(0)
        If Not reader.IsDBNull(1) Then
            uniteAdmin.Code = BaseDAL.EncodeString(reader.GetString(1))
        End If
        If Not reader.IsDBNull(2) Then
            uniteAdmin.Description = BaseDAL.EncodeString(reader.GetString(2))
        End If
        If Not reader.IsDBNull(3) Then
            uniteAdmin.CreerLe = reader.GetDateTime(3)
        End If
        If Not reader.IsDBNull(4) Then
            uniteAdmin.CreerPar = BaseDAL.EncodeString(reader.GetString(4))
        End If
        If Not reader.IsDBNull(5) Then
            uniteAdmin.ModifieLe = reader.GetDateTime(5)
        End If
        If Not reader.IsDBNull(6) Then
            uniteAdmin.ModifiePar = BaseDAL.EncodeString(reader.GetString(6))
        End If
        If Not reader.IsDBNull(7) Then
            uniteAdmin.InactiveDate = reader.GetDateTime(7)
        End If

        If Not reader.IsDBNull(8) Then
            uniteAdmin.Convention = New Convention()
            uniteAdmin.Convention.ID = reader.GetInt64(8)
        End If

        If Not reader.IsDBNull(9) Then
            ' Ordinal 10 is the joined E.TITRE. It fills both Emplacement.Titre and
            ' EmplacementDescr, so a list can show the title without loading the full emplacement.
            Dim emplacementId As Long = reader.GetInt64(9)
            uniteAdmin.Emplacement = New Emplacement()
            uniteAdmin.Emplacement.Id = emplacementId
            'On remplit le titre avec la description  (utilisé dans le LOV)
            uniteAdmin.Emplacement.Titre = BaseDAL.EncodeString(reader.GetString(10))

            'Optimisation (30/01/2008) : Charger seulement la description de l'emplacement lors de la consultation des unités administratives
            uniteAdmin.EmplacementDescr = BaseDAL.EncodeString(reader.GetString(10))
        End If

        If Not reader.IsDBNull(11) Then
            uniteAdmin.Remarque = BaseDAL.EncodeString(reader.GetString(11))
        End If
        If Not reader.IsDBNull(12) Then
            uniteAdmin.AncienNom = BaseDAL.EncodeString(reader.GetString(12))
        End If
        If Not reader.IsDBNull(13) Then
            uniteAdmin.Description2 = BaseDAL.EncodeString(reader.GetString(13))
        End If
        ' Ordinal 14 is the joined convention CODE and is stored in Convention.description, on the
        ' Convention object created for ordinal 8.
        If Not reader.IsDBNull(14) Then
            uniteAdmin.Convention.description = BaseDAL.EncodeString(reader.GetString(14))
        End If
        Return uniteAdmin
    End Function

#End Region

    ''' <summary>
    ''' Runs a prefix or contains search on one column chosen by typeSearch, optionally limited to
    ''' one convention, and maps rows with the full sqlSelect layout. The command is built directly
    ''' as an OracleCommand with BindByName set, so parameters match by name and the IdConvention
    ''' clause can be appended after textSearch has been added.
    ''' </summary>
    Public Function FindUnitesAdminBy(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of UniteAdministrative) Implements IUniteAdministrativeDAL.FindUnitesAdminBy
        Dim command As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim uniteAdmins As New SortableBindingList(Of UniteAdministrative)

        Try
            command = New OracleCommand
            command.Connection = Me.DataSourceConnection
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            command.BindByName = True

            ' A leading % switches from a prefix match to a contains match. Example: "%abc%" picks
            ' the contains pattern and becomes "abc%" here, then "abc" once the trailing % is
            ' dropped below, giving like '%abc%'; plain "abc" gives like 'abc%'.
            If textSearch.StartsWith("%") Then
                ' Both sides go through lower() and are converted to US7ASCII to drop accents,
                ' so the comparison does not depend on the case or accents the user typed.
                command.CommandText = Me.sqlSelect & " where CONVERT(lower(u.Code), 'US7ASCII') like '%' || CONVERT(lower(:textSearch), 'US7ASCII') || '%'"
                textSearch = textSearch.Substring(1, textSearch.Length - 1)
            Else
                command.CommandText = Me.sqlSelect & " where CONVERT(lower(u.Code), 'US7ASCII') like CONVERT(lower(:textSearch), 'US7ASCII') || '%'"
            End If
            ' A trailing % is dropped because the pattern already ends with '%'. Only the last %
            ' is removed, so any inner % is kept and still acts as a wildcard.
            If textSearch.EndsWith("%") Then
                textSearch = textSearch.Remove(textSearch.LastIndexOf("%"), 1)
            End If

            ' Replace is case sensitive and sqlSelect writes its columns in upper case, so only
            ' the lowercase WHERE expression is rewritten. Any other typeSearch, including "Code",
            ' keeps the search on u.Code, and "Emplacement" searches the joined title through
            ' alias e.
            If (typeSearch = "Description") Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Description)")
            ElseIf (typeSearch = "Emplacement") Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(e.titre)")
            ElseIf (typeSearch = "Remarque") Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Remarque)")
            ElseIf (typeSearch = "AncienNom") Then
                command.CommandText = command.CommandText.Replace("lower(u.Code)", "lower(u.Anciennom)")
            End If

            'paramètres
            OracleCommon.AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())
            ' textSearch was lowered before binding and SQL lowers it again, so the case of the
            ' input has no effect. An idConvention of 0 searches across all conventions.
            If (idConvention <> 0) Then
                command.CommandText = command.CommandText & " AND u.IDCONVENTION = :IdConvention"
                OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

            End If
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                uniteAdmins.Add(Me.CreateUniteAdminisFromDataReader(dataReader))
            End While

        Catch ex As Exception
            ' Unlike the other reads, the failure is wrapped in a new DALException that carries
            ' the original message.
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If Not command Is Nothing Then command.Dispose()
        End Try

        Return uniteAdmins
    End Function

    ''' <summary>
    ''' Obtenir la liste des code d'unite administrattive dans une intervalle
    ''' </summary>
    ''' <param name="fromCode">Code de debut d'intervalle</param>
    ''' <param name="toCode">Code de fin d'intervalle</param>
    ''' <remarks></remarks>
    Public Function GetIntervalCodeUnitAdm(fromCode As String, toCode As String, idConvList As List(Of Long)) As List(Of String) Implements IUniteAdministrativeDAL.GetIntervalCodeUnitAdm
        ' Returns the distinct codes whose upper-cased value lies between fromCode and toCode,
        ' both ends included, optionally limited to a list of conventions. The codes come back as
        ' stored; only the comparison uses upper case.
        Dim codesList As New List(Of String)
        Dim command As IDbCommand = Session.Connection.CreateCommand()
        Session.BindToTransaction(command)
        Dim dataReader As IDataReader = Nothing
        Dim intervalParam As IDataParameter

        If String.IsNullOrEmpty(fromCode) Then fromCode = String.Empty
        ' A missing upper bound becomes a long run of Z, leaving the range open above for every
        ' code that sorts below it. Example: fromCode "a10" and toCode "b" compare upper(code)
        ' between 'A10' and 'B', so "B" matches but "B1" does not, because 'B1' sorts after 'B'.
        If String.IsNullOrEmpty(toCode) Then toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"

        command.CommandType = CommandType.Text
        command.CommandText = "SELECT DISTINCT SYGID_UNITEADMINISTRATIVE.code from SYGID_UNITEADMINISTRATIVE where upper(SYGID_UNITEADMINISTRATIVE.code) between :fromCode and :toCode"

        intervalParam = command.CreateParameter()
        intervalParam.Value = fromCode.ToUpper
        intervalParam.ParameterName = "fromCode"
        command.Parameters.Add(intervalParam)

        intervalParam = command.CreateParameter()
        intervalParam.Value = toCode.ToUpper
        intervalParam.ParameterName = "toCode"
        command.Parameters.Add(intervalParam)

        'Filter by convention in list
        If (idConvList.Count > 0) Then
            ' Ids are written into the SQL text rather than bound: each is prefixed with a comma
            ' and the first comma is then removed, so [3, 7] yields " and idConvention in (3,7)".
            ' An empty list adds no filter.
            Dim convList As New StringBuilder

            For Each id As Long In idConvList
                convList.Append("," & id.ToString)
            Next
            convList.Remove(0, 1)
            command.CommandText += " and idConvention in (" + convList.ToString() + ")"
        End If


        Try
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                codesList.Add(BaseDAL.EncodeString(dataReader.GetString(0)))
            End While
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return codesList
    End Function

#Region "Threading"

    ''' <summary>
    ''' Casts the session connection to the ODP.NET type for the methods that build OracleCommand
    ''' objects directly. The cast throws InvalidCastException if the session holds another kind of
    ''' connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Get Unit Admin by Code and ID Convention
    ''' </summary>
    ''' <param name="code">Unit Admin Code</param>
    ''' <param name="idConvention">ID Convention</param>
    ''' <returns>Unit Admin</returns>
    ''' <remarks></remarks>
    Public Function GetUnitAdminByCode(code As String, idConvention As Long) As UniteAdministrative Implements IUniteAdministrativeDAL.GetUnitAdminByCode
        ' Finds a unit by code within one convention, ignoring case. It returns Nothing when no
        ' row matches, unlike ObtenirUniteAdministrative, and takes only the first row if several
        ' match.
        Dim unAdm As UniteAdministrative = Nothing
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        command.Connection = Me.DataSourceConnection
        Session.BindToTransaction(command)
        command.CommandType = CommandType.Text
        ' BindByName makes :code and :idConvention match their parameters by name instead of by
        ' position.
        command.BindByName = True
        command.CommandText = Me.sqlSelect & " where LOWER(U.CODE) = LOWER(:code) and U.IDCONVENTION = :idConvention"
        OracleCommon.AddParamToCommand(command, "code", OracleDbType.Varchar2, code)
        OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

        Try

            reader = command.ExecuteReader()
            If reader.Read() Then
                unAdm = Me.CreateUniteAdminisFromDataReader(reader)
            End If

        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetunitAdminByCode'", ex)
            Throw MyTableConfiguration.GetDALException("GetUnitAdminByCode", ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return unAdm
    End Function

    ''' <summary>
    ''' check if unit admin with specific "code" and "id convention" exists
    ''' </summary>
    ''' <param name="code">Unit Admin Code</param>
    ''' <param name="idConvention">ID Convention</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public Function IsUnitAdmCodeExist(code As String, idConvention As Long) As Boolean Implements IUniteAdministrativeDAL.IsUnitAdmCodeExist
        ' Counts the rows whose code equals code, ignoring case, within idConvention. This is the
        ' same matching rule as GetUnitAdminByCode.
        Dim isExist As Boolean = False
        Dim command As New OracleCommand
        command.CommandType = CommandType.Text
        command.Connection = Me.DataSourceConnection
        Session.BindToTransaction(command)
        command.CommandText = "SELECT COUNT(*) AS compte FROM SYGID_UNITEADMINISTRATIVE WHERE LOWER(CODE) = LOWER(:code) AND IDCONVENTION = :idConvention"
        OracleCommon.AddParamToCommand(command, "code", OracleDbType.Varchar2, code)
        OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            ' The COUNT(*) result arrives as a provider numeric and is converted with CLng; any
            ' count above 0 means the code exists.
            Dim scalarRetValue As Long = CLng(command.ExecuteScalar())
            If scalarRetValue > 0 Then
                isExist = True
            End If
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'IsUnitAdmCodeExist'", ex)
            Throw MyTableConfiguration.GetDALException("IsUnitAdmCodeExist", ex)
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return isExist
    End Function

    ''' <summary>
    ''' Gets list of Unit Admin codes
    ''' </summary>
    ''' <param name="idList">List of ID</param>
    ''' <returns>List of unit admin codes</returns>
    ''' <remarks></remarks>
    Private Function GetUnitAdmCodesList(idList As List(Of Long)) As List(Of String) Implements IUniteAdministrativeDAL.GetUnitAdmCodesList
        ' Although declared Private, the method is still reachable through the
        ' IUniteAdministrativeDAL interface it implements. An empty idList adds no WHERE clause,
        ' so every distinct code in the table is returned.
        Dim codeList As New List(Of String)
        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Try
            command = OracleCommon.CreateOracleTextCommand("SELECT DISTINCT CODE FROM SYGID_UNITEADMINISTRATIVE", Me.DataSourceConnection)
            Session.BindToTransaction(command)

            If idList.Count > 0 Then
                ' Ids are written into the text as an OR chain: [4, 9] gives " WHERE
                ' (IDUNITEADMINISTRATIVE=4 OR IDUNITEADMINISTRATIVE=9)".
                Dim strBuilder As New StringBuilder
                For Each Id As Long In idList
                    If strBuilder.Length > 0 Then
                        strBuilder.Append(" OR ")
                    Else
                        strBuilder.Append(" WHERE (")
                    End If
                    strBuilder.Append("IDUNITEADMINISTRATIVE=" + Id.ToString())
                Next
                strBuilder.Append(")")

                command.CommandText += strBuilder.ToString()
            End If

            reader = command.ExecuteReader()
            While reader.Read()
                ' DISTINCT applies to the raw codes before Trim and ToLower, so codes that differ
                ' only in case or surrounding spaces produce equal entries in the list.
                codeList.Add(BaseDAL.EncodeString(reader.GetString(0)).Trim.ToLower)
            End While
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetUnitAdmCodesList'", ex)
            Throw MyTableConfiguration.GetDALException("GetUnitAdmCodesList", ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return codeList
    End Function

    ''' <summary>
    ''' Gets list of Ids (Doc/Fold) using Unit administrative
    ''' </summary>
    ''' <param name="idUniteAdmin">ID Unit admin</param>
    ''' <returns>List of Ids (Doc/Fold)</returns>
    ''' <remarks></remarks>
    Public Function GetListeIDUsingUnitAdm(idUniteAdmin As Long) As List(Of Long) Implements IUniteAdministrativeDAL.GetListeIDUsingUnitAdm
        ' Returns the ids of OBJET rows whose IDUNITEADMINISTRATIVE is this unit; an empty list
        ' means no such row exists.
        Dim listeID As New List(Of Long)
        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim cmdText As String = "SELECT ID FROM OBJET where IDUNITEADMINISTRATIVE = :iduniteadministrative "

        Try
            command = OracleCommon.CreateOracleTextCommand(cmdText, Me.DataSourceConnection)
            Session.BindToTransaction(command)
            OracleCommon.AddParamToCommand(command, "iduniteadministrative", OracleDbType.Int64, idUniteAdmin)
            reader = command.ExecuteReader()

            While reader.Read()
                listeID.Add(reader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetListeIDUsingUnitAdm'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeIDUsingUnitAdm", ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return listeID
    End Function

#End Region

End Class
