' Stores and reads retention-period records in the Oracle table DELAISCONSERVATION for the
' IDelaisConservationDAL contract, using the connection and transaction held by the inherited
' Session. Every command is bound to the session's transaction. The write methods open and end
' their own transaction only when the session has none, so they can join a caller's unit of work.
' The read methods append a WHERE clause to the shared SQLFETCHDELAIS select and turn each row
' into a DelaisConservation through CreateDelaisFromDataReader, which reads columns by position.
' Database failures are logged and rethrown as DALException, except a missing record, which
' surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client

''' ----------------------------------------------------------------------------
''' Class	 : GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL.OracleDelaisConservationDAL
''' 
''' ----------------------------------------------------------------------------
''' <summary>
''' Classe permetttant l'accès aux delaisConservations avec une DAL Oracle.
''' </summary>
''' <remarks>
''' </remarks>
''' --- End of Comments
Public Class OracleDelaisConservationDAL
    Inherits BaseDAL
    Implements IDelaisConservationDAL

    'Requêtes SQL
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Shared by all instances; every failure path logs here before throwing the wrapped
    ''' DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    'Toute les colonnes dans le SELECT sont obligatoires
    Const SQLFETCHDELAIS As String = _
        "SELECT " & _
              "ID, " & _
              "IDCONVENTION, " & _
              "CODE, " & _
              "DESCRIPTION, " & _
              "ISACTIF, " & _
              "ISINACTIF, " & _
              "ISSEMIACTIF, " & _
              "TYPEDELAIS, " & _
              "DELAISJOURS, " & _
              "CREELE, " & _
              "CREEPAR, " & _
              "MODIFIELE, " & _
              "MODIFIEPAR " & _
        "FROM DELAISCONSERVATION"

    '/// <summary>
    '/// Efface un délai de conservation
    '/// </summary>
    '/// <param name="IdDelaisConservation">Identifiant du délai</param>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Sub DeleteDelais(ByVal IdDelaisConservation As Long) Implements IDelaisConservationDAL.DeleteDelais

        ' True only when this call opened the transaction itself. It decides whether this method
        ' commits or rolls back, so a transaction begun by the caller is never ended here.
        Dim bTransLocal As Boolean

        'Si la session n'est pas en transaction, ouvrir une transaction
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransLocal = True
            Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing
        Try
            cmd = New OracleCommand()

            'Spécifier le type de CommandText
            cmd.CommandType = CommandType.Text
            'Associer la commande et la connexion
            cmd.Connection = DataSourceConnection
            'Associer la commande et la transaction
            Session.BindToTransaction(cmd)
            'Spécifier le texte de la commande SQL
            cmd.CommandText = "DELETE DELAISCONSERVATION WHERE id = :ID"

            ' The only bind variable, typed Int64 to match the Long key.
            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, IdDelaisConservation)

            'Effacer l'enregistrement
            cmd.ExecuteNonQuery()

            ' Commit only the transaction opened above; inside a caller's transaction the delete
            ' stays pending until the caller commits. The affected-row count isn't checked, so an
            ' ID that matches no row raises nothing.
            If bTransLocal Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Roll back only a local transaction and leave the caller's own transaction for it to
            ' handle. The error always reaches the caller as DALException, with the original
            ' exception as its inner exception.
            If bTransLocal Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDelaisConservation'", ex)
            ' The message is the template with {0} replaced by 'DeleteDelaisConservation',
            ' followed by the provider's error text.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDelaisConservation") + ex.Message, ex)

        Finally
            ' Runs on both success and failure; cmd is still Nothing if the constructor itself
            ' threw.
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Sub

    '/// <summary>
    '/// Retourne un délai de conservation
    '/// </summary>
    '/// <param name="IdDelaisConservation">Identifiant du délai</param>
    '/// <returns>Une instance de délai</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException">Lorsque le délai est introuvable dans la BD</exception>
    '/// <remarks></remarks>
    Public Function FetchDelais(ByVal IdDelaisConservation As Long) As DelaisConservation Implements IDelaisConservationDAL.FetchDelais

        Dim cmd As OracleCommand = Nothing
        Dim result As DelaisConservation
        Dim reader As OracleDataReader = Nothing

        ' The command is built and bound before the Try, so a failure while creating or binding it
        ' is neither logged nor wrapped by the handlers below.
        cmd = New OracleCommand()

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)

        ' Appending to the shared select keeps the column order that CreateDelaisFromDataReader
        ' reads by index.
        cmd.CommandText = SQLFETCHDELAIS + " WHERE ID = :ID"

        OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, IdDelaisConservation)

        Try
            ' SingleRow lets the provider stop after one row, so only the first matching row is
            ' ever read.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                result = CreateDelaisFromDataReader(reader)
            Else
                ' An ID with no row is reported by this exception, never by a Nothing result.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au delai de conservation ID #" & IdDelaisConservation)
            End If

        Catch ex As RecordInexistantException
            ' Rethrown as is, so the not-found case keeps its own type and is not logged as an
            ' error or wrapped by the general handler below.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur dans à la lecture du delai ID: " & IdDelaisConservation, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelais") + ex.Message, ex)
        Finally
            ' Close only a reader that is still open; reader is Nothing when ExecuteReader itself
            ' threw.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' result is always assigned when control reaches this line, because the no-row branch
        ' throws.
        Return result
    End Function

    '/// <summary>
    '/// Retourne un délai de conservation
    '/// </summary>
    '/// <param name="codeDelais">Code du délais de conservation</param>
    '/// <returns>Une instance de délai</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException">Lorsque le délai est introuvable dans la BD</exception>
    '/// <remarks></remarks>
    Public Function FetchDelaisByCode(ByVal codeDelais As String, ByVal idConvention As Long) As DelaisConservation Implements IDelaisConservationDAL.FetchDelaisByCode

        Dim cmd As OracleCommand = Nothing
        Dim result As DelaisConservation
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand()

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)

        ' The code and the convention together select the row; the same code under another
        ' convention doesn't match.
        cmd.CommandText = SQLFETCHDELAIS & " WHERE CODE = :Code AND IDCONVENTION = :IDConvention"

        ' Parameters are added in placeholder order, Code and then IDConvention. This command
        ' doesn't set BindByName, and ODP.NET binds by position by default, so swapping these two
        ' lines would swap the values.
        OracleCommon.AddParamToCommand(cmd, "Code", OracleDbType.Varchar2, codeDelais)
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, idConvention)

        Try
            ' If several rows share the code within the convention, only the first is read. No
            ' ORDER BY is given, so which row that is isn't fixed.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                result = CreateDelaisFromDataReader(reader)
            Else
                ' The message names only the code, not the convention that was searched.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au délais de conservation CODE #" & codeDelais)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du délais CODE: " & codeDelais, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelaisByCode") + ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return result
    End Function

    '/// <summary>
    '/// Retourne la liste des délais actifs
    '/// </summary>
    '/// <returns>Une collection de délais actifs</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Function FetchDelaisActifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisActifList

        ' Flags are stored as the strings '1' and '0' (see InsertDelais), so the filter compares
        ' against the text '1'. The clause must start with a space and use the name :IDConvention,
        ' because the helper appends it to the select and binds exactly that one parameter.
        Dim req As String = " WHERE IDCONVENTION = :IDConvention AND ISACTIF = '1'"
        Return FetchDelaisConservationList(req, IdConvention)
    End Function

    '/// <summary>
    '/// Retourne la liste des délais inactifs
    '/// </summary>
    '/// <returns>Une collection de délais inactifs</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Function FetchDelaisInactifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisInactifList

        ' Same shape as the active filter, but on ISINACTIF. A record with several flags set
        ' appears in each matching list, because nothing in this class keeps the flags exclusive.
        Dim req As String = " WHERE IDCONVENTION = :IDConvention AND ISINACTIF = '1'"
        Return FetchDelaisConservationList(req, IdConvention)
    End Function

    '/// <summary>
    '/// Retourne la liste des délais
    '/// </summary>
    '/// <returns>Une collection de délais</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Function FetchDelaisList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisList

        ' No flag test, so this returns every record of the convention whatever its state.
        Dim req As String = " WHERE IDCONVENTION = :IDConvention"
        Return FetchDelaisConservationList(req, IdConvention)
    End Function

    '/// <summary>
    '/// Retourne la liste des délais semi-actifs
    '/// </summary>
    '/// <returns>Une collection de délais semi-actifs</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Function FetchDelaisSemiActifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisSemiActifList

        ' Same shape again, filtering on the ISSEMIACTIF flag.
        Dim req As String = " WHERE IDCONVENTION = :IDConvention AND ISSEMIACTIF = '1'"
        Return FetchDelaisConservationList(req, IdConvention)
    End Function

    '/// <summary>
    '/// Permet de créer un délai de conservation
    '/// </summary>
    '/// <param name="NewDelaisConservation">Objet délai à créer</param>
    '/// <returns>Une instance de délai</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Function InsertDelais(ByVal NewDelaisConservation As DelaisConservation) As DelaisConservation Implements IDelaisConservationDAL.InsertDelais

        ' True only when this call opened the transaction, and then this method alone commits or
        ' rolls it back.
        Dim bTransLocal As Boolean
        'Si la session n'est pas en transaction, ouvrir une transaction
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransLocal = True
            Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing
        Try
            ' The insert runs inside an anonymous PL/SQL block so that RETURNING can hand the new
            ' ID back through the output bind :IDRETURN. ID isn't in the column list, so its value
            ' comes from the database side.
            Const sqlInsert As String = _
                " DECLARE " & _
                "IDRETURN NUMBER(16); " & _
                "BEGIN " & _
                    "INSERT INTO DELAISCONSERVATION ("
            'Liste des colonnes à l'insertion
            Const sqlInsertColumnList As String = _
                    "IDCONVENTION, " & _
                    "CODE, " & _
                    "DESCRIPTION, " & _
                    "ISACTIF, " & _
                    "ISINACTIF, " & _
                    "ISSEMIACTIF, " & _
                    "TYPEDELAIS, " & _
                    "DELAISJOURS, " & _
                    "CREELE, " & _
                    "CREEPAR, " & _
                    "MODIFIELE, " & _
                    "MODIFIEPAR" & _
                    ") " & _
                    "VALUES (" & _
                        ":IdConvention, " & _
                        ":Code, " & _
                        ":Description, " & _
                        ":IsActif, " & _
                        ":IsInactif, " & _
                        ":IsSemiActif, " & _
                        ":TypeDelais, " & _
                        ":DelaisJours, " & _
                        ":Creele, " & _
                        ":CreerPar, " & _
                        ":Modifiele, " & _
                        ":ModifierPar" & _
                    ") returning ID into :IDRETURN; " & _
                    "END; "

            Dim result As DelaisConservation = NewDelaisConservation

            'Créer une nouvelle commande
            cmd = New OracleCommand

            'Spécifier le type de CommandText
            cmd.CommandType = CommandType.Text
            'Associer la commande et la connexion
            cmd.Connection = DataSourceConnection
            'Associer la commande et la transaction
            Session.BindToTransaction(cmd)

            'Spécifier le texte de la commande SQL
            cmd.CommandText = sqlInsert & sqlInsertColumnList

            'Ajouter les paramètres
            OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, result.ConventionId)
            ' Parameters are added in the same order as the placeholders, IdConvention first and
            ' IDRETURN last. BindByName isn't set on this command, and ODP.NET binds by position
            ' by default, so keep this order whenever a column is added or moved.
            OracleCommon.AddParamToCommand(cmd, "Code", OracleDbType.Varchar2, result.Code)
            OracleCommon.AddParamToCommand(cmd, "Description", OracleDbType.Varchar2, result.Description)
            ' Booleans are written as the strings '1' and '0'. CreateDelaisFromDataReader reads
            ' any value other than '0' back as True.
            If result.IsActif Then
                OracleCommon.AddParamToCommand(cmd, "IsActif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsActif", OracleDbType.Varchar2, "0")
            End If
            If result.IsInactif Then
                OracleCommon.AddParamToCommand(cmd, "IsInactif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsInactif", OracleDbType.Varchar2, "0")
            End If
            If result.IsSemiActif Then
                OracleCommon.AddParamToCommand(cmd, "IsSemiActif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsSemiActif", OracleDbType.Varchar2, "0")
            End If
            ' The enum is stored as its integer value; reading casts that integer back to
            ' DelaisType.
            OracleCommon.AddParamToCommand(cmd, "TypeDelais", OracleDbType.Int32, CInt(result.TypeDelais))
            OracleCommon.AddParamToCommand(cmd, "DelaisJours", OracleDbType.Int64, result.DelaisJours)

            ' Called before the four audit parameters are read, so they carry whatever values this
            ' call sets on the object.
            result.ModifyDateCreeUserProperties()
            OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.TimeStamp, result.CreerLe)
            OracleCommon.AddParamToCommand(cmd, "CreerPar", OracleDbType.Varchar2, result.CreerPar)
            OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, result.ModifieLe)
            OracleCommon.AddParamToCommand(cmd, "ModifierPar", OracleDbType.Varchar2, result.ModifiePar)

            ' Output bind for the ID produced by RETURNING. It is built by hand because it needs a
            ' direction. After execution its Value is turned into text and parsed, so a returned
            ' 42 becomes "42" and then 42L in Id.
            Dim paramRetour As New OracleParameter
            paramRetour.OracleDbType = OracleDbType.Int64
            paramRetour.ParameterName = "IDRETURN"
            paramRetour.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramRetour)

            'Effectuer l'insert
            cmd.ExecuteNonQuery()
            'Caster le return
            result.Id = Long.Parse(paramRetour.Value.ToString)

            ' Only this local is cleared; the method's return value is NewDelaisConservation.
            result = Nothing

            ' Inside a caller's transaction the row becomes permanent only when the caller
            ' commits, even though Id has already been set.
            If bTransLocal Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' On failure Id has not been assigned from the output bind, and only a transaction
            ' opened here is rolled back.
            If bTransLocal Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDelaisConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDelaisConservation") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' Reached only when no exception was thrown, so the returned object has passed through the
        ' successful insert.
        Return NewDelaisConservation
    End Function

    '/// <summary>
    '/// Permet de mettre à jour un délai
    '/// </summary>
    '/// <param name="ObjDelaisConservation">Délai à mettre à jour</param>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Public Sub UpdateDelais(ByVal ObjDelaisConservation As DelaisConservation) Implements IDelaisConservationDAL.UpdateDelais
        Dim cmd As OracleCommand = Nothing

        ' Same local-transaction rule as the other write methods: commit or roll back only when
        ' this call began the transaction.
        Dim bTransLocal As Boolean
        'Si la session n'est pas en transaction, ouvrir une transaction
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransLocal = True
            Session.BeginTransaction()
        End If

        Try
            ' CREELE and CREEPAR are not in the SET list, so an update never changes the creation
            ' audit values. The row is chosen by ID, and an ID that matches nothing updates
            ' nothing without raising an error.
            Const SQLUpdateDelaisConservation As String = _
                "UPDATE DELAISCONSERVATION SET " & _
                    "IDCONVENTION=:IdConvention, " & _
                    "CODE=:Code, " & _
                    "DESCRIPTION=:Description, " & _
                    "ISACTIF=:IsActif, " & _
                    "ISINACTIF=:IsInactif, " & _
                    "ISSEMIACTIF=:IsSemiActif, " & _
                    "TYPEDELAIS=:TypeDelais, " & _
                    "DELAISJOURS=:DelaisJours, " & _
                    "MODIFIELE=:Modifiele, " & _
                    "MODIFIEPAR=:ModifierPar " & _
                "WHERE ID = :Id"

            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            ' Named binding is required here, because Id is added before TypeDelais even though
            ' :Id is the last placeholder. Positional binding would put the values in the wrong
            ' columns.
            cmd.BindByName = True
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)

            cmd.CommandText = SQLUpdateDelaisConservation

            OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, ObjDelaisConservation.ConventionId)
            OracleCommon.AddParamToCommand(cmd, "Code", OracleDbType.Varchar2, ObjDelaisConservation.Code)
            OracleCommon.AddParamToCommand(cmd, "Description", OracleDbType.Varchar2, ObjDelaisConservation.Description)
            If ObjDelaisConservation.IsActif Then
                OracleCommon.AddParamToCommand(cmd, "IsActif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsActif", OracleDbType.Varchar2, "0")
            End If
            If ObjDelaisConservation.IsInactif Then
                OracleCommon.AddParamToCommand(cmd, "IsInactif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsInactif", OracleDbType.Varchar2, "0")
            End If
            If ObjDelaisConservation.IsSemiActif Then
                OracleCommon.AddParamToCommand(cmd, "IsSemiActif", OracleDbType.Varchar2, "1")
            Else
                OracleCommon.AddParamToCommand(cmd, "IsSemiActif", OracleDbType.Varchar2, "0")
            End If
            ' Added out of SQL order; this works only because BindByName is set above.
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, ObjDelaisConservation.Id)
            OracleCommon.AddParamToCommand(cmd, "TypeDelais", OracleDbType.Int32, CInt(ObjDelaisConservation.TypeDelais))
            OracleCommon.AddParamToCommand(cmd, "DelaisJours", OracleDbType.Int64, ObjDelaisConservation.DelaisJours)

            ' Called before the two modification parameters are read, so they carry whatever
            ' values this call sets on the object.
            ObjDelaisConservation.ModifyDateModifUserProperties()
            OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, ObjDelaisConservation.ModifieLe)
            OracleCommon.AddParamToCommand(cmd, "ModifierPar", OracleDbType.Varchar2, ObjDelaisConservation.ModifiePar)

            cmd.ExecuteNonQuery()

            If bTransLocal Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If bTransLocal Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDelaisConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDelaisConservation") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Sub

    '/// <summary>
    '/// Effectue la lecture des délais de conservation depuis la BD.
    '/// </summary>
    '/// <param name="whereCommand">Clause WHERE à exécuter</param>
    '/// <returns>Une collection d'objet délai</returns>
    '/// <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lorsqu'une erreur de base de données survient</exception>
    '/// <remarks></remarks>
    Private Function FetchDelaisConservationList(ByVal whereCommand As String, ByVal idConvention As Long) As DelaisConservationList

        ' Starts empty, so when no row matches an empty list is returned, never Nothing.
        Dim result As New DelaisConservationList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)

        ' The clause is appended verbatim. For example, ' WHERE IDCONVENTION = :IDConvention AND
        ' ISACTIF = '1'' yields the shared select with that filter.
        cmd.CommandText = SQLFETCHDELAIS & whereCommand

        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, idConvention)

        Try
            reader = cmd.ExecuteReader()

            ' Each row becomes one list entry in reader order. No ORDER BY is applied, so the
            ' order of the list isn't fixed.
            While reader.Read
                result.Add(CreateDelaisFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchDelaisConservationList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelaisConservationList") + ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return result

    End Function

    '/// <summary>
    '/// Crée un objet délai à partir d'un DataReader
    '/// </summary>
    '/// <param name="objReader">DataReader sur lequel on se sert pour construire l'objet</param>
    '/// <returns>Instance de délai</returns>
    '/// <remarks>
    '/// Cette fonction n'effectue pas de contrôle sur l'état (position) du reader,
    '/// donc on suppose qu'on est placés sur le bon enregistrement
    '/// </remarks>
    Private Function CreateDelaisFromDataReader(ByRef objReader As OracleDataReader) As DelaisConservation

        ' Columns are read by position, 0 to 12, in the order of SQLFETCHDELAIS. Reordering that
        ' select would shift every field.
        Dim result As New DelaisConservation

        ' Holds each flag's text in turn and is reset to "0" before each flag, so a NULL flag
        ' reads as False.
        Dim local As String

        With objReader
            ' ID and IDCONVENTION are read without a null check, so the query must return both as
            ' non-null.
            result.Id = .GetInt64(0)
            result.ConventionId = .GetInt64(1)
            If Not .IsDBNull(2) Then
                result.Code = EncodeString(.GetString(2))
            End If
            result.Description = EncodeString(.GetString(3))

            ' For example, '1' gives True, '0' or NULL gives False, and any other text, such as
            ' 'Y', also gives True.
            local = "0"
            If Not .IsDBNull(4) Then
                local = EncodeString(.GetString(4))
            End If
            If local = "0" Then
                result.IsActif = False
            Else
                result.IsActif = True
            End If

            local = "0"
            If Not .IsDBNull(5) Then
                local = EncodeString(.GetString(5))
            End If
            If local = "0" Then
                result.IsInactif = False
            Else
                result.IsInactif = True
            End If

            local = "0"
            If Not .IsDBNull(6) Then
                local = EncodeString(.GetString(6))
            End If
            If local = "0" Then
                result.IsSemiActif = False
            Else
                result.IsSemiActif = True
            End If
            ' A NULL column leaves the property at whatever value a new DelaisConservation starts
            ' with.
            If Not .IsDBNull(7) Then
                result.TypeDelais = CType(.GetInt32(7), DelaisType)
            End If
            If Not .IsDBNull(8) Then
                result.DelaisJours = .GetInt32(8)
            End If

            ' Creation and modification audit values are optional; each one is copied only when
            ' its column isn't NULL.
            If Not .IsDBNull(9) Then
                result.CreerLe = .GetDateTime(9)
            End If
            If Not .IsDBNull(10) Then
                result.CreerPar = EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                result.ModifieLe = .GetDateTime(11)
            End If
            If Not .IsDBNull(12) Then
                result.ModifiePar = EncodeString(.GetString(12))
            End If
        End With

        Return result

    End Function

    ''' <summary>
    ''' All commands run on the session's connection. The cast requires that connection to be an
    ''' OracleConnection and throws InvalidCastException otherwise.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns an open reader rather than objects; the caller must close it, and the command is not
    ''' disposed here. Errors are not logged or wrapped. The columns come in the same order as
    ''' SQLFETCHDELAIS.
    ''' </summary>
    Public Function FetchDelaisConservationReader(ByVal idConvention As Long) As IDataReader Implements IDelaisConservationDAL.FetchDelaisConservationReader
        Const sql As String = "SELECT ID, IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF, TYPEDELAIS, DELAISJOURS, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM DELAISCONSERVATION WHERE IDCONVENTION = :idconvention "
        Dim cmd As OracleCommand = New OracleCommand(sql, Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        OracleCommon.AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)

        Return cmd.ExecuteReader
    End Function

    ''' <summary>
    ''' Returns every record of every convention. With SELECT *, the column order comes from the
    ''' table rather than from this query.
    ''' </summary>
    Public Function FetchDelaisConservationReader() As IDataReader Implements IDelaisConservationDAL.FetchDelaisConservationReader
        Const sql As String = "SELECT * FROM DELAISCONSERVATION"
        Dim cmd As OracleCommand = New OracleCommand(sql, Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        Return cmd.ExecuteReader
    End Function
End Class
