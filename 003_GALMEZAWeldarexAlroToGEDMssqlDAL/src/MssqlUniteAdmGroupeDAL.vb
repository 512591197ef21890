' Reads and writes administrative-unit group rows in the SQL Server table SYGID_UNITEADMGROUPE,
' along with the link tables that tie groups to rules and to administrative units. Every command
' runs on the session's connection and is bound to its current transaction through
' BindToTransaction. The insert, update and delete start and commit their own transaction only
' when none is active; otherwise they leave the commit to the caller. Every group read goes
' through SQLFETCHUNITEADMGROUPE and one mapper that reads columns by position, so the select list
' and the mapper must change together. The link-table setters replace a whole set by deleting and
' then reinserting, and they open no transaction of their own.
Imports GALMEZA.Weldarex.AlroTo.Commun.Logger
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL


Public Class MssqlUniteAdmGroupeDAL
    Inherits MssqlObjetDAL
    Implements IUniteAdmGroupeDAL

#Region "Declarations"

    ''' <summary>
    ''' Shared by all instances; the writers log the exception itself, while the readers of single
    ''' rows and lists log only a message.
    ''' </summary>
    Private Shared m_logger As Logger = Commun.LoggingManager.GetLogger

    'Constante d'erreur...
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order here is the contract with CreateUniteAdmGroupeObjectFromDataReader, which reads
    ''' ordinals 0 to 9; inserting or reordering a column shifts every field the mapper fills.
    ''' </summary>
    Private Const SQLFETCHUNITEADMGROUPE As String = "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE"

    'Propriétés
    Private ReadOnly Property ConnexionMssql() As SqlClient.SqlConnection
        Get
            ' Direct cast of the session connection; if the session ever holds a non-SqlClient
            ' connection this throws InvalidCastException on first use.
            Return CType(Session.Connection, System.Data.SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Instance initializers run in declaration order, so this must stay above m_InsertGroupesRegle
    ''' and m_deleteGroupesRegle, which concatenate it when the object is built.
    ''' </summary>
    Private m_groupeRegleTable As String = "SYGID_UNITEADMGROUPEAREGLE"

#End Region

    ''' <summary>
    ''' Inserts one group and writes the generated identity back into the entity, so callers can use
    ''' NewUniteAdmGroupe.IdUniteAdmGroupe right after the call.
    ''' </summary>
    Public Sub InsererUneUniteAdmGroupe(ByVal NewUniteAdmGroupe As UniteAdmGroupe) Implements IUniteAdmGroupeDAL.InsererUneUniteAdmGroupe

        Dim cmd As SqlCommand = Nothing
        Dim returnValue As SqlParameter = Nothing

        Dim CreateTransaction As Boolean

        ' Transaction ownership: only when no transaction is active does this method start one,
        ' and only then does it commit or roll back; inside a caller's transaction it just enlists
        ' and lets the caller decide.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            CreateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New SqlCommand

            'Initialisation de la Command...
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            ' Without binding, a command on a connection with an open transaction would be
            ' rejected by SqlClient, so every command here is bound before execution.
            Me.Session.BindToTransaction(cmd)

            ' SCOPE_IDENTITY is read in the same batch so the identity returned is the one
            ' produced by this INSERT, not by a trigger or another session.
            cmd.CommandText = "INSERT INTO SYGID_UNITEADMGROUPE (IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT)" & _
               " VALUES (@idConvention, @titre, @description, @Creele, @CreePar, @Modifiele, @ModifiePar, @inactivedate, @detouvert)" & _
               " SET @Id = SCOPE_IDENTITY()"

            'Création des paramètres...

            With NewUniteAdmGroupe
                MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, .IdConvention)
                MssqlCommun.AddParamToCommand(cmd, "titre", SqlDbType.VarChar, .Titre)
                MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
                ' Called on the entity before its creation and modification dates and users are
                ' read, so whatever it sets on them is what gets bound.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' A default (Nothing) date is sent as DBNull so the column stores NULL instead of
                ' a default date value; any other date is stored as given.
                If (.InactiveDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", System.Data.SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", System.Data.SqlDbType.DateTime, .InactiveDate)
                End If
                MssqlCommun.AddParamToCommand(cmd, "detouvert", SqlDbType.Char, .DetOuvert)
            End With

            'Ajout du paramètre de sortie...
            returnValue = New SqlParameter("@Id", SqlDbType.BigInt)
            ' Output direction lets the batch's SET @Id hand the new key back through
            ' returnValue.Value after execution.
            returnValue.Direction = ParameterDirection.Output

            cmd.Parameters.Add(returnValue)
            cmd.ExecuteNonQuery()


            'Loader le ID qui as ete donnee par le store...
            NewUniteAdmGroupe.IdUniteAdmGroupe = CLng(returnValue.Value)

            If CreateTransaction Then Me.Session.CommitTransaction()

        Catch ex As Exception
            ' On any failure the locally opened transaction is undone, the error is logged, and a
            ' DALException wrapping the original is raised in its place.
            If CreateTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites every editable column of one row keyed by IdUniteAdmGroupe; CREELE and CREEPAR are
    ''' absent from the SET, so creation audit values are never changed here.
    ''' </summary>
    Public Sub MettreAJourUneUniteAdmGroupe(ByVal oUniteAdmGroupe As UniteAdmGroupe) Implements IUniteAdmGroupeDAL.MettreAJourUneUniteAdmGroupe

        Dim cmd As SqlCommand = Nothing
        Dim CreateTransaction As Boolean

        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            CreateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New SqlCommand

            'Initialisation de la Command...
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            Me.Session.BindToTransaction(cmd)

            cmd.CommandText = "UPDATE SYGID_UNITEADMGROUPE SET IDCONVENTION = @idConvention, TITRE = @titre, " & _
                                "DESCRIPTION = @description, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, " & _
                                "INACTIVEDATE= @inactivedate, " & _
                                "DETOUVERT = @detouvert " & _
                                "WHERE IDGROUPEUNITEADM = @idGroupeUniteAdm "

            'Création des paramètres...
            With oUniteAdmGroupe
                MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, .IdConvention)
                MssqlCommun.AddParamToCommand(cmd, "titre", SqlDbType.VarChar, .Titre)
                MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
                ' Refreshes the modification date and user on the entity before they are bound, in
                ' the same way the insert refreshes its audit fields.
                oUniteAdmGroupe.ModifyDateModifUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, oUniteAdmGroupe.ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, oUniteAdmGroupe.ModifiePar)

                If (.InactiveDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", System.Data.SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", System.Data.SqlDbType.DateTime, .InactiveDate)
                End If

                MssqlCommun.AddParamToCommand(cmd, "detouvert", SqlDbType.Char, .DetOuvert)
                ' Key for the WHERE clause; if no row has this id the update affects nothing and
                ' no error is raised, since the affected count is ignored.
                MssqlCommun.AddParamToCommand(cmd, "idGroupeUniteAdm", SqlDbType.BigInt, .IdUniteAdmGroupe)
            End With

            cmd.ExecuteNonQuery()

            If CreateTransaction Then Me.Session.CommitTransaction()

        Catch ex As Exception
            If CreateTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads one group by its key within whatever transaction the session holds, opening none
    ''' itself.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupe(ByVal idUniteAdmGroupe As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupe

        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim BObject As UniteAdmGroupe = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.ConnexionMssql

        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUNITEADMGROUPE & " WHERE IDGROUPEUNITEADM = @idGroupeUniteAdm"

        MssqlCommun.AddParamToCommand(cmd, "idGroupeUniteAdm", SqlDbType.BigInt, idUniteAdmGroupe)

        Try
            ' SingleRow tells the provider only one row is wanted; with a key lookup at most one
            ' row can match anyway.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                BObject = CreateUniteAdmGroupeObjectFromDataReader(reader)
            Else
                ' A missing row is reported as RecordInexistantException, which the next Catch
                ' rethrows unchanged so callers can tell "not found" from a data-source failure.
                Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & idUniteAdmGroupe & " in table UniteAdmGroupe.")
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            ' Every other failure is logged with the requested id and wrapped in DALException.
            m_logger.Error("Erreur " & "à la lecture du UniteAdmGroupe ID #" & idUniteAdmGroupe)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return BObject
    End Function

    ''' <summary>
    ''' Exact match on title within one convention; if several rows match, only the first row the
    ''' server returns is mapped, as there is no ORDER BY.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeByTitre(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeByTitre

        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim objUniteAdmGroupe As UniteAdmGroupe = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.ConnexionMssql

        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUNITEADMGROUPE & " WHERE TITRE = @titre AND IDCONVENTION = @idConvention "

        MssqlCommun.AddParamToCommand(cmd, "titre", SqlDbType.VarChar, titre)
        MssqlCommun.AddParamToCommand(cmd, "IDConvention", SqlDbType.BigInt, idConvention)

        Try
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                objUniteAdmGroupe = CreateUniteAdmGroupeObjectFromDataReader(reader)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with TITRE " & titre & " in table UniteAdmGroupe.")
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du UniteAdmGroupe TITRE " & titre)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeBy") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return objUniteAdmGroupe
    End Function

    Public Function ObtenirUneUniteAdmGroupeByTitreMinuscule(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeByTitreMinuscule

        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim objUniteAdmGroupe As UniteAdmGroupe = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.ConnexionMssql

        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUNITEADMGROUPE & " WHERE lower(TITRE) = @titre COLLATE French_CI_AI AND IDCONVENTION = @idConvention "

        MssqlCommun.AddParamToCommand(cmd, "titre", SqlDbType.VarChar, titre)
        MssqlCommun.AddParamToCommand(cmd, "IDConvention", SqlDbType.BigInt, idConvention)

        Try
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                objUniteAdmGroupe = CreateUniteAdmGroupeObjectFromDataReader(reader)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with TITRE " & titre & " in table UniteAdmGroupe.")
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du UniteAdmGroupe TITRE " & titre)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeBy") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return objUniteAdmGroupe
    End Function


    ''' <summary>
    ''' Returns every group of one convention; when none exist the list is simply empty rather than
    ''' an exception.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeList(ByVal idConvention As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeList

        Dim liste As New UniteAdmGroupeList
        Dim cmd As New SqlClient.SqlCommand
        Dim reader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.ConnexionMssql

        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUNITEADMGROUPE & " WHERE IDCONVENTION = @idConvention"

        MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, idConvention)

        Try

            reader = cmd.ExecuteReader
            While reader.Read
                liste.Add(CreateUniteAdmGroupeObjectFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier UniteAdmGroupe ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return liste
    End Function


    ''' <summary>
    ''' Builds a filtered list: typeSearch picks the column ("Titre" or "Description"), textSearch
    ''' is matched as a lowercase LIKE pattern, and a non-zero idConvention adds a convention
    ''' filter. For example, "Titre", "Abc", 5 gives WHERE lower(Titre) like 'abc%' AND IDCONVENTION
    ''' = 5; an empty typeSearch with idConvention 0 returns every row.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeListBy

        Dim liste As New UniteAdmGroupeList
        Dim cmd As New SqlClient.SqlCommand
        Dim reader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.ConnexionMssql

        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUNITEADMGROUPE

        If typeSearch = "Titre" Then
            cmd.CommandText += " WHERE lower(Titre) like @textSearch "
        ElseIf typeSearch = "Description" Then
            cmd.CommandText += " WHERE lower(Description) like @textSearch "
        End If

        ' A trailing % is added unless one is present: "Abc" becomes "abc%", a prefix match, and
        ' an empty text becomes "%". A leading % supplied by the caller is kept.
        If typeSearch <> String.Empty Then
            ' textSearch is dereferenced here outside the Try, so a Nothing value with a non-empty
            ' typeSearch raises NullReferenceException directly, not a DALException.
            If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%"c Then
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower & "%")
            Else
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower)
            End If
        End If

        ' Zero means "all conventions", so no convention clause or parameter is added.
        If idConvention <> 0 Then
            ' A WHERE exists only when typeSearch was one of the two known columns, so this picks
            ' between starting the clause and extending it with AND.
            If typeSearch <> "Titre" AndAlso typeSearch <> "Description" Then
                cmd.CommandText += " WHERE IDCONVENTION = @idConvention"
            Else
                cmd.CommandText += " AND IDCONVENTION = @idConvention"
            End If
            MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)
        End If

        Try

            reader = cmd.ExecuteReader
            While reader.Read
                liste.Add(CreateUniteAdmGroupeObjectFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier Groupe d'unité administrative ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeListBy") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Deletes one group row by key; a missing id deletes nothing and raises no error, since the
    ''' affected count is not checked.
    ''' </summary>
    Public Sub SupprimerUneUniteAdmGroupe(ByVal idUniteAdmGroupe As Long) Implements IUniteAdmGroupeDAL.SupprimerUneUniteAdmGroupe
        Dim cmd As SqlCommand = Nothing
        Dim CreateTransaction As Boolean

        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            CreateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New SqlCommand

            'Initialisation de la Command...
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            Me.Session.BindToTransaction(cmd)

            'Initialisation de la Command...
            cmd.CommandText = "DELETE SYGID_UNITEADMGROUPE WHERE IDGROUPEUNITEADM = @idUniteAdmGroupe"

            'Création des paramètres...
            MssqlCommun.AddParamToCommand(cmd, "idUniteAdmGroupe", SqlDbType.BigInt, idUniteAdmGroupe)

            cmd.ExecuteNonQuery()

            If CreateTransaction Then Me.Session.CommitTransaction()

        Catch ex As Exception
            If CreateTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps the current reader row in SQLFETCHUNITEADMGROUPE column order. Ordinals 0 and 1 are
    ''' read without a null check, while NULL in any later column leaves that property at the value
    ''' a new UniteAdmGroupe starts with. Text columns pass through BaseDAL.EncodeString before
    ''' being stored, and DetOuvert keeps the first character of its column.
    ''' </summary>
    Private Function CreateUniteAdmGroupeObjectFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader) As UniteAdmGroupe

        Dim objUniteAdmGroupe As New UniteAdmGroupe

        With objReader
            objUniteAdmGroupe.IdUniteAdmGroupe = objReader.GetInt64(0)
            objUniteAdmGroupe.IdConvention = objReader.GetInt64(1)

            If Not .IsDBNull(2) Then objUniteAdmGroupe.Titre = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objUniteAdmGroupe.Description = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objUniteAdmGroupe.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then objUniteAdmGroupe.CreerPar = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objUniteAdmGroupe.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then objUniteAdmGroupe.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objUniteAdmGroupe.InactiveDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then objUniteAdmGroupe.DetOuvert = CChar(BaseDAL.EncodeString(.GetString(9)))
        End With

        Return objUniteAdmGroupe

    End Function


    ''' <summary>
    ''' Runs the shared select with a caller-supplied condition appended after " where " and
    ''' attaches the given parameters as they are; the reader is cast to SqlDataReader for the
    ''' mapper, so this works only on a SqlClient connection.
    ''' </summary>
    Protected Function SelectAndRun(ByVal where As String, ByVal parameters() As IDataParameter) As UniteAdmGroupeList
        ' The command is created through MyTableConfiguration.Handler, with the string as a label
        ' for that call, rather than by building a SqlCommand directly.
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "SelectAndRun")
        Dim result As New UniteAdmGroupeList
        Dim reader As IDataReader = Nothing

        cmd.CommandText = SQLFETCHUNITEADMGROUPE & " where " & where
        Me.Session.BindToTransaction(cmd)

        For Each param As IDataParameter In parameters
            cmd.Parameters.Add(param)
        Next

        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                result.Add(CreateUniteAdmGroupeObjectFromDataReader(CType(reader, SqlDataReader)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier UniteAdmGroupe ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Insert and delete texts for the group-to-rule link table, built once per instance from
    ''' m_groupeRegleTable.
    ''' </summary>
    Private m_InsertGroupesRegle As String = "INSERT INTO " & m_groupeRegleTable & " (IDGROUPEUNITEADM, IDREGLE) VALUES (@idgroupe, @idregle) "
    Private m_deleteGroupesRegle As String = "delete from " & m_groupeRegleTable & " where idregle = @idregle "

    ''' <summary>
    ''' Returns the groups linked to one rule by selecting the group ids for that rule in the link
    ''' table as a subquery and passing it to SelectAndRun.
    ''' </summary>
    Public Function ObtenirListeAdmGroupeSelon(ByVal idRegle As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirListeAdmGroupeSelon
        Dim where As String = " IDGROUPEUNITEADM IN (SELECT IDGROUPEUNITEADM FROM " & m_groupeRegleTable & " where idregle = @idregle ) "
        Dim parameter As New SqlParameter
        parameter.ParameterName = "idregle"
        parameter.Value = idRegle

        Return SelectAndRun(where, New IDataParameter() {parameter})
    End Function

    ''' <summary>
    ''' Replaces the set of groups linked to a rule: first deletes every link row for idRegle, then
    ''' inserts one row per group in listeGroupeAssocie. An empty list leaves the rule with no
    ''' groups. No transaction is started here, so the delete and the inserts commit together only
    ''' when the caller has one open.
    ''' </summary>
    Public Sub MettreAdmGroupeListePour(ByVal idRegle As Long, ByVal listeGroupeAssocie As UniteAdmGroupeList) Implements IUniteAdmGroupeDAL.MettreAdmGroupeListePour
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "MettreAdmGroupeListePour")
        ' No Catch: an exception propagates after the Finally disposes the command that is current
        ' at that point.
        Try
        cmd.CommandText = m_deleteGroupesRegle
        Me.Session.BindToTransaction(cmd)

        Dim paramuniteadm As IDataParameter = cmd.CreateParameter()
        paramuniteadm.Value = idRegle
        paramuniteadm.ParameterName = "idregle"
        cmd.Parameters.Add(paramuniteadm)

        ' The delete runs before any insert so the rule's old links never mix with the new ones.
        MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "Unable to execute " & m_deleteGroupesRegle)

        For Each assoGroupe As UniteAdmGroupe In listeGroupeAssocie
            ' The previous command is disposed before a fresh one replaces it; the Finally only
            ' sees the last command, so skipping this would leave earlier ones undisposed.
            cmd.Dispose()
            cmd = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "MettreAdmGroupeListePour")
            cmd.CommandText = m_InsertGroupesRegle

            Me.Session.BindToTransaction(cmd)

            paramuniteadm = cmd.CreateParameter()
            paramuniteadm.ParameterName = "idgroupe"
            paramuniteadm.Value = assoGroupe.IdUniteAdmGroupe
            cmd.Parameters.Add(paramuniteadm)

            paramuniteadm = cmd.CreateParameter()
            paramuniteadm.ParameterName = "idregle"
            paramuniteadm.Value = idRegle
            cmd.Parameters.Add(paramuniteadm)

            MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "Unable to execute " & m_InsertGroupesRegle)
        Next

        Finally
        If cmd IsNot Nothing Then
            cmd.Dispose()
        End If
        End Try
    End Sub

#Region "Fusion"

    Private m_uniteAdmAUniteAdmGroupe As String = "SYGID_UniteAdmAUniteAdmGroupe "
    Private m_insertuniteAdmAUniteAdmGroupe As String = "INSERT INTO " & m_uniteAdmAUniteAdmGroupe & " (IDUNITEADMINISTRATIVE, IDGROUPEUNITEADM) values (@idadmunit,@idgroupe) "
    Private m_deleteuniteAdmAUniteAdmGroupe As String = " DELETE FROM " & m_uniteAdmAUniteAdmGroupe & " WHERE IDGROUPEUNITEADM = @idgroupe "


    ''' <summary>
    ''' Replaces the administrative units of one group with the same delete-then-insert pattern; for
    ''' example idGroupe 7 with units {3, 4} removes every row for group 7, then inserts (3, 7) and
    ''' (4, 7). It opens no transaction, so atomicity depends on the caller's.
    ''' </summary>
    Public Sub MettreAdmGroupeAAdmUnit(ByVal idGroupe As Long, ByVal idadmunits As System.Collections.Generic.List(Of Long)) Implements IUniteAdmGroupeDAL.MettreAdmGroupeAAdmUnit
        Dim cmd As IDbCommand = Nothing
        Dim uniteadmidparam As IDataParameter = Nothing

        Try
        cmd = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "SelectAndRun")
        cmd.CommandText = m_deleteuniteAdmAUniteAdmGroupe
        Me.Session.BindToTransaction(cmd)

        uniteadmidparam = cmd.CreateParameter()
        uniteadmidparam.ParameterName = "idgroupe"
        uniteadmidparam.Value = idGroupe
        cmd.Parameters.Add(uniteadmidparam)

        ' Old links for the group are cleared first, so an empty idadmunits leaves the group with
        ' no units.
        MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "Unable to execute " & Me.m_deleteuniteAdmAUniteAdmGroupe)

        For Each idadmunit As Long In idadmunits
            ' As in MettreAdmGroupeListePour, each insert gets its own command and the previous
            ' one is disposed first.
            cmd.Dispose()
            cmd = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "MettreAdmGroupeAAdmUnit")
            cmd.CommandText = m_insertuniteAdmAUniteAdmGroupe
            Me.Session.BindToTransaction(cmd)
            uniteadmidparam = cmd.CreateParameter()
            uniteadmidparam.ParameterName = "idadmunit"
            uniteadmidparam.Value = idadmunit
            cmd.Parameters.Add(uniteadmidparam)

            uniteadmidparam = cmd.CreateParameter()
            uniteadmidparam.ParameterName = "idgroupe"
            uniteadmidparam.Value = idGroupe
            cmd.Parameters.Add(uniteadmidparam)

            MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "Unable to execute " & Me.m_insertuniteAdmAUniteAdmGroupe)
        Next

        Finally
        If cmd IsNot Nothing Then
            cmd.Dispose()
        End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns the ids of the administrative units linked to one group, in server order, or an
    ''' empty list when there are none.
    ''' </summary>
    Public Function GetAdmUnitListByIdGroupe(ByVal idGroupe As Long) As List(Of Long) Implements IUniteAdmGroupeDAL.GetAdmUnitListByIdGroupe
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "GetAdmUnitListByIdGroupe")
        cmd.CommandText = "SELECT IdUniteAdministrative FROM SYGID_UNITEADMAUNITEADMGROUPE WHERE IDGROUPEUNITEADM = @idgroupe "

        Me.Session.BindToTransaction(cmd)

        Dim param As IDataParameter = cmd.CreateParameter()
        param.ParameterName = "idgroupe"
        param.Value = idGroupe
        cmd.Parameters.Add(param)

        Dim list As New List(Of Long)
        Dim reader As IDataReader = Nothing

        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                list.Add(reader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAdmUnitListByIdGroupe'", ex)
            ' Failures are logged with the exception and rethrown as the exception built by
            ' MyTableConfiguration.GetDALException.
            Throw MyTableConfiguration.GetDALException(" GetAdmUnitListByIdGroupe ", ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return list

    End Function

    ''' <summary>
    ''' Returns the units of a convention that are not yet linked to the given group; for example,
    ''' if convention 2 has units 10, 11 and 12 and group 7 already holds 11, the result is 10 and
    ''' 12.
    ''' </summary>
    Public Function GetAdmUnitAvailableByIdGroupe(ByVal idGroupe As Long, ByVal idConvention As Long) As List(Of Long) Implements IUniteAdmGroupeDAL.GetAdmUnitAvailableByIdGroupe
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "GetAdmUnitAvailableByIdGroupe")
        cmd.CommandText = "SELECT IDUniteAdministrative FROM SYGID_UniteAdministrative WHERE IdConvention = @IdConvention " &
                                "And IDUniteAdministrative NOT IN (" &
                                "SELECT IdUniteAdministrative FROM SYGID_UNITEADMAUNITEADMGROUPE WHERE IDGROUPEUNITEADM = @idgroupe )"

        Me.Session.BindToTransaction(cmd)

        Dim param As IDataParameter = cmd.CreateParameter()
        ' Bound to @IdConvention in the query; the other parameter fills the NOT IN subquery that
        ' excludes units already in the group.
        param.ParameterName = "idconvention"
        param.Value = idConvention
        cmd.Parameters.Add(param)

        param = cmd.CreateParameter()
        param.ParameterName = "idgroupe"
        param.Value = idGroupe
        cmd.Parameters.Add(param)

        Dim list As New List(Of Long)
        Dim reader As IDataReader = Nothing

        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                list.Add(reader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAdmUnitAvailableByIdGroupe'", ex)
            Throw MyTableConfiguration.GetDALException(" GetAdmUnitAvailableByIdGroupe ", ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return list

    End Function

#End Region


End Class
