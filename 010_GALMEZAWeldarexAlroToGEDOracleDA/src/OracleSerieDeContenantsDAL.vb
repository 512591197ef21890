' Reads and writes rows of the SYGID_SERIEDECONTENANTS table as SerieDeContenants objects through
' the connection and transaction held by the inherited Session. Each public method builds a
' command on that connection, binds it to the session's current transaction, fills named
' parameters and runs it, mostly through MyTableConfiguration.Handler. The three lookup methods
' hand their command to RunSelectCommand, which maps columns by position, so sqlClause's column
' order and RunSelectCommand's ordinals must change together. DeleteSerieDeContenants first asks
' CanDeleteSerieDeContenants whether containers still reference the series, and commits or rolls
' back only a transaction it opened itself.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.HighQuery
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class OracleSerieDeContenantsDAL
    Inherits BaseDAL
    Implements ISerieDeContenantsDAL

    ''' <summary>
    ''' Shared by all instances; receives error entries from the reading and deleting paths and an
    ''' info entry when a deletion is refused.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Columns are listed in the exact order RunSelectCommand reads them by ordinal (0 = id … 7 =
    ''' MODIFIEPAR); the two filtered lookups append their own WHERE, so nothing may follow the
    ''' table name here.
    ''' </summary>
    Private sqlClause As String = "SELECT IDSERIEDECONTENANT, CODE, DESCRIPTION, IDCONVENTION, " &
    "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDECONTENANTS"
    ''' <summary>
    ''' Wrapped in an anonymous PL/SQL block so RETURNING INTO can hand the generated key back
    ''' through the :IDRETURN output bind; every bind name here must match a parameter added in
    ''' CreerUneSerieDeContenants.
    ''' </summary>
    Private insertClause As String = " DECLARE " &
    "IDRETURN NUMBER(16); " &
    "BEGIN " &
    "INSERT INTO SYGID_SERIEDECONTENANTS " &
    "(CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (:code, :description, :idconvention, :Creele, :CreePar, :Modifiele, :ModifiePar) " &
    "returning IDSERIEDECONTENANT into :IDRETURN; " &
    "END; "

    ''' <summary>
    ''' Shared by SupprimerUneSerieDeContenants and DeleteSerieDeContenants.
    ''' </summary>
    Private deleteClause As String = "DELETE FROM SYGID_SERIEDECONTENANTS " &
    "WHERE IDSERIEDECONTENANT = :idseriedecontenant "

    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so an update keeps the creation audit values
    ''' written at insert time.
    ''' </summary>
    Private updateClause As String = "UPDATE SYGID_SERIEDECONTENANTS SET " &
    "CODE = :code, " &
    "DESCRIPTION = :description , " &
    "IDCONVENTION = :idconvention, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar " &
    "WHERE IDSERIEDECONTENANT = :idseriedecontenant"

    ''' <summary>
    ''' {0} takes the command name and the caught exception's message is appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
    "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Casts the session's connection so OracleCommon helpers can build an OracleCommand on it; a
    ''' non-Oracle connection would fail the DirectCast with an InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

    Public Sub CreerUneSerieDeContenants(ByVal objet As SerieDeContenants) Implements ISerieDeContenantsDAL.CreerUneSerieDeContenants
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "CreerUneSerieDeContenants")
        ' Binding to the session transaction makes the insert commit or roll back together with
        ' the caller's other work.
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = insertClause
        Dim paramLogin As IDataParameter = selectCommand.CreateParameter
        paramLogin.ParameterName = "code"
        paramLogin.Value = objet.Code
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "description"
        paramLogin.Value = objet.Description
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "idconvention"
        ' An IdConvention of 0 means no convention: 7 is sent as 7, while 0 is sent as Nothing
        ' instead of a key.
        paramLogin.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, Nothing)
        selectCommand.Parameters.Add(paramLogin)

        'Add a generic designation to the created and update user
        objet.ModifyDateCreeUserProperties()

        ' These audit values are read only after ModifyDateCreeUserProperties has run, so the four
        ' audit parameters carry what that call set on objet.
        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "Creele"
        paramLogin.Value = objet.CreerLe
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "CreePar"
        paramLogin.Value = objet.CreerPar
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "Modifiele"
        paramLogin.Value = objet.ModifieLe
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "ModifiePar"
        paramLogin.Value = objet.ModifiePar
        selectCommand.Parameters.Add(paramLogin)


        'Need this param to return the IdSerieDeContenants
        Dim IdReturnParam As New OracleParameter
        ' Built as an OracleParameter rather than through CreateParameter because the output needs
        ' OracleDbType; Int64 fits the NUMBER(16) key.
        IdReturnParam.OracleDbType = OracleDbType.Int64
        IdReturnParam.ParameterName = "IDRETURN"
        IdReturnParam.Direction = ParameterDirection.Output
        selectCommand.Parameters.Add(IdReturnParam)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf selectCommand.ExecuteNonQuery, "CreerUneSerieDeContenants")

            ' The output bind is filled only after execution; its value goes through ToString and
            ' Long.Parse and is written back so the caller's object carries the new key.
            objet.Id = Long.Parse(IdReturnParam.Value.ToString)
        Finally
            If selectCommand IsNot Nothing Then selectCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites code, description, convention and modification audit fields of the row whose key
    ''' is objet.Id.
    ''' </summary>
    Public Sub MettreAJourUneSerieDeContenants(ByVal objet As SerieDeContenants) Implements ISerieDeContenantsDAL.MettreAJourUneSerieDeContenants
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "MettreAJourUneSerieDeContenants")
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = updateClause
        Dim paramLogin As IDataParameter = selectCommand.CreateParameter
        paramLogin.ParameterName = "code"
        paramLogin.Value = objet.Code
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "description"
        paramLogin.Value = objet.Description
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "idconvention"
        ' Same rule as at creation: a convention id of 0 is sent as Nothing.
        paramLogin.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, Nothing)
        selectCommand.Parameters.Add(paramLogin)

        'Add a generic designation to the created and update user
        objet.ModifyDateModifUserProperties()

        ' Only modification audit fields are bound, after ModifyDateModifUserProperties has
        ' refreshed them on objet.
        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "Modifiele"
        paramLogin.Value = objet.ModifieLe
        selectCommand.Parameters.Add(paramLogin)

        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "ModifiePar"
        paramLogin.Value = objet.ModifiePar
        selectCommand.Parameters.Add(paramLogin)

        ' The key selects the row; the affected-row count from ExecuteNonQuery is not inspected
        ' here, so an unknown id does not change the flow of this method.
        paramLogin = selectCommand.CreateParameter
        paramLogin.ParameterName = "idseriedecontenant"
        paramLogin.Value = objet.Id
        selectCommand.Parameters.Add(paramLogin)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf selectCommand.ExecuteNonQuery, "MettreAJourUneSerieDeContenantst")
        Finally
            If selectCommand IsNot Nothing Then selectCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns every row with no ORDER BY, so the list follows whatever order Oracle returns.
    ''' </summary>
    Public Function ObtenirListeSerieDeContenants() As List(Of SerieDeContenants) Implements ISerieDeContenantsDAL.ObtenirListeSerieDeContenants
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "obtenirListeTypeDeContenant")
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = sqlClause

        ' RunSelectCommand executes and disposes the command.
        Return RunSelectCommand(selectCommand)

    End Function

    ''' <summary>
    ''' Returns the matching series or Nothing; e.g. id 42 with no row gives an empty list from
    ''' RunSelectCommand and therefore Nothing.
    ''' </summary>
    Public Function ObtenirSerieDeContenants(ByVal id As Int64) As SerieDeContenants Implements ISerieDeContenantsDAL.ObtenirSerieDeContenants
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirSerieDeContenants")
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = sqlClause & " WHERE IDSERIEDECONTENANT = :idseriedecontenant "

        Dim paramLogin As IDataParameter = selectCommand.CreateParameter
        paramLogin.ParameterName = "idseriedecontenant"
        paramLogin.Value = id
        selectCommand.Parameters.Add(paramLogin)

        Dim _colSerieDeContenants As List(Of SerieDeContenants) = RunSelectCommand(selectCommand)
        Dim _SerieDeContenants As SerieDeContenants = Nothing
        ' The key is matched with equality, so at most the first element is used and any further
        ' rows would be ignored.
        If _colSerieDeContenants.Count > 0 Then
            _SerieDeContenants = _colSerieDeContenants.Item(0)
        End If

        Return _SerieDeContenants
    End Function

    ''' <summary>
    ''' Returns every series of one convention, or an empty list; rows whose IDCONVENTION is NULL
    ''' never match, since SQL equality with NULL is not true.
    ''' </summary>
    Public Function ObtenirSerieDeContenantsPar(ByVal idconvention As Long) As System.Collections.Generic.List(Of SerieDeContenants) Implements ISerieDeContenantsDAL.ObtenirSerieDeContenantsPar
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirSerieDeContenantsPar")
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = sqlClause & " WHERE IDCONVENTION = :idconvention "

        Dim paramLogin As IDataParameter = selectCommand.CreateParameter
        paramLogin.ParameterName = "idconvention"
        paramLogin.Value = idconvention
        selectCommand.Parameters.Add(paramLogin)

        Return RunSelectCommand(selectCommand)
    End Function

    ''' <summary>
    ''' Executes the given command, builds one SerieDeContenants per row and returns them, an empty
    ''' list when there are no rows; it owns the command and disposes it, so callers must not reuse
    ''' it afterwards.
    ''' </summary>
    Protected Function RunSelectCommand(ByVal aCommand As IDbCommand) As List(Of SerieDeContenants)

        Dim _colreturn As New List(Of SerieDeContenants)

        Dim reader As IDataReader = Nothing

        Try
            reader = aCommand.ExecuteReader
            While (reader.Read)

                Dim objet As New SerieDeContenants

                With reader

                    'Note : La valeur de la base est non nulle
                    'Meme si le code vaut 0, c'est dans la base
                    objet.Id = .GetInt64(0)
                    ' Text columns go through BaseDAL.EncodeString before being stored; any NULL
                    ' column leaves the property at its default value.
                    If Not .IsDBNull(1) Then objet.Code = BaseDAL.EncodeString(.GetString(1))
                    If Not .IsDBNull(2) Then objet.Description = BaseDAL.EncodeString(.GetString(2))
                    If Not .IsDBNull(3) Then objet.IdConvention = .GetInt64(3)
                    ' Audit dates and users are read back too, so objects loaded here can be
                    ' passed straight to the update method.
                    If Not .IsDBNull(4) Then objet.CreerLe = .GetDateTime(4)
                    If Not .IsDBNull(5) Then objet.CreerPar = BaseDAL.EncodeString(.GetString(5))
                    If Not .IsDBNull(6) Then objet.ModifieLe = .GetDateTime(6)
                    If Not .IsDBNull(7) Then objet.ModifiePar = BaseDAL.EncodeString(.GetString(7))

                End With

                _colreturn.Add(objet)
            End While
        Catch ex As Exception
            ' Any failure while reading is logged and rethrown as the exception built by
            ' MyTableConfiguration.GetDALException, with the original as input.
            m_logger.Error("Erreur à l'exécution de la fonction 'RunSelectCommand'", ex)
            Throw MyTableConfiguration.GetDALException("RunSelectCommand", ex)
        Finally
            ' The reader is closed only if ExecuteReader got far enough to return one and it is
            ' still open.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If aCommand IsNot Nothing Then aCommand.Dispose()
        End Try

        Return _colreturn

    End Function

    ''' <summary>
    ''' Deletes by key with no usage check and no transaction of its own, unlike
    ''' DeleteSerieDeContenants; it runs inside whatever transaction the session already has.
    ''' </summary>
    Public Sub SupprimerUneSerieDeContenants(ByVal id As Int64) Implements ISerieDeContenantsDAL.SupprimerUneSerieDeContenants
        Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "SupprimerUneSerieDeContenants")
        Session.BindToTransaction(selectCommand)

        selectCommand.CommandText = deleteClause

        Dim paramIds As IDataParameter = selectCommand.CreateParameter
        paramIds.ParameterName = "idseriedecontenant"
        paramIds.Value = id
        selectCommand.Parameters.Add(paramIds)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf selectCommand.ExecuteNonQuery, "SupprimerUneSerieDeContenants")
        Finally
            If selectCommand IsNot Nothing Then selectCommand.Dispose()
        End Try

    End Sub

#Region " Override "

    ''' <summary>
    ''' Supprime une serie de contenants
    ''' </summary>
    ''' <param name="IDSerieDeContenants">identifiant de la serie de contenants à supprimer</param>
    ''' <remarks></remarks>
    Public Sub DeleteSerieDeContenants(ByVal IDSerieDeContenants As Long) Implements ISerieDeContenantsDAL.DeleteSerieDeContenants
        ' Receives the refusal reason from CanDeleteSerieDeContenants, which leaves it empty when
        ' deletion is allowed.
        Dim msg As String = String.Empty
        Try
            ' The check runs before any transaction is opened, so a refused deletion leaves the
            ' session untouched; the exception is logged at info level and rethrown with its stack
            ' intact.
            If Not CanDeleteSerieDeContenants(IDSerieDeContenants, msg) Then
                Throw New Commun.Command.CommandException(msg)
            End If
        Catch ex As Exception
            m_logger.Info("Destruction non valide du Code", ex)
            Throw
        End Try

        Dim OraCmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "DeleteSerieDeContenants")

        Dim transactionCreated As Boolean
        ' transactionCreated records ownership: only when no transaction exists does this method
        ' begin one and later commit or roll it back, otherwise the caller's transaction decides.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionCreated = True
            Session.BeginTransaction()
        End If

        Try
            OraCmd.CommandText = deleteClause
            ' Binding happens after BeginTransaction so the command joins a transaction opened
            ' just above.
            Session.BindToTransaction(OraCmd)

            Dim criteriaParameter As New OracleParameter
            criteriaParameter.OracleDbType = OracleDbType.Int64
            criteriaParameter.Value = IDSerieDeContenants
            criteriaParameter.ParameterName = "IDSerieDeContenant"
            OraCmd.Parameters.Add(criteriaParameter)

            ' Runs directly on the command rather than through MyTableConfiguration.Handler, so
            ' failures reach the catch below untouched.
            OraCmd.ExecuteNonQuery()

            If transactionCreated Then Session.CommitTransaction()

        Catch ex As Exception
            ' Rollback comes before the rethrow so a transaction opened here is never left
            ' pending; the error is rethrown as a DALException built from ERRORMESSAGE plus the
            ' original message.
            If transactionCreated Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSerieDeContenant'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSerieDeContenant") & ex.Message, ex)
        Finally
            If OraCmd IsNot Nothing Then OraCmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Indique si une série de contenants peut-être détruite. non si des contenants l'utilisent
    ''' </summary>
    ''' <param name="IDSerieDeContenant">identifiant de la série de contenants à tester</param>
    ''' <param name="msg">Raison du non détruit de la série de contenants</param>
    ''' <returns>Faux si la série de contenants est utilisée dans un contenant, Vrai sinon</returns>
    ''' <remarks></remarks>
    Public Function CanDeleteSerieDeContenants(ByVal IDSerieDeContenant As Long, ByRef msg As String) As Boolean Implements ISerieDeContenantsDAL.CanDeleteSerieDeContenants
        Dim bReturn As Boolean = True

        If bReturn Then
            ' Counts containers in SYGID_CONTENANT that still point at the series; the count runs
            ' inside the session transaction, so uncommitted container rows of that transaction
            ' are included.
            Dim sqlClause As String = "select count(*) as nbr from SYGID_CONTENANT where IDSERIEDECONTENANTS = :IDSerieDeContenants"
            Dim OraCmd As OracleCommand = Nothing
            Try
                OraCmd = OracleCommon.CreateOracleTextCommand(sqlClause, DataSourceConnection)
                Session.BindToTransaction(OraCmd)

                OracleCommon.AddParamToCommand(OraCmd, "IDSerieDeContenants", OracleDbType.Int64, IDSerieDeContenant)

                ' A count of 3 gives False and sets msg; a count of 0 returns True and leaves msg
                ' as the caller passed it.
                If CType(OraCmd.ExecuteScalar(), Integer) > 0 Then
                    bReturn = False
                    msg = "Vous ne pouvez détruire cette série de contenants car elle est associée à un contenant"
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteSerieDeContenants'", ex)
                ' Any database failure is logged and rethrown as a DALException instead of being
                ' treated as a refusal.
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteSerieDeContenants") & ex.Message, ex)
            Finally
                If OraCmd IsNot Nothing Then OraCmd.Dispose()
            End Try

        End If

        Return bReturn
    End Function


#End Region

End Class
