' Reads and writes rows of SYGID_SERIEDECONTENANTS through the connection held by the inherited
' Session. Each public method builds a command, passes it to Session.BindToTransaction, adds named
' parameters and runs it. The three read methods share RunSelectCommand, which turns each row into
' a SerieDeContenants by column position, following the order of sqlClause.
' CreerUneSerieDeContenants reads the new identity back through an output parameter and stores it
' in the object. DeleteSerieDeContenants first asks CanDeleteSerieDeContenants whether any row of
' SYGID_CONTENANT still points at the series, deletes only when none does, and opens and closes
' its own transaction when the session has none.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Représente la couche d'Accession aux données de la table SYGID_SERIEDECONTENANTS
''' </summary>
''' <remarks></remarks>
Public Class MssqlSerieDeContenantsDAL
    Inherits BaseDAL
    Implements ISerieDeContenantsDAL

    ''' <summary>
    ''' Un logger pour cette couche de la soutation
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    ''' <summary>
    ''' Format template used by DeleteSerieDeContenants and CanDeleteSerieDeContenants: {0} receives
    ''' the command name, and the caught exception's message is appended after the trailing colon
    ''' and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' The column order fixes the ordinals read in RunSelectCommand (0 = IDSERIEDECONTENANT through
    ''' 7 = MODIFIEPAR). The lookup methods append their WHERE clauses to this text, so any
    ''' reordering must be matched there.
    ''' </summary>
    Private sqlClause As String = "SELECT IDSERIEDECONTENANT, CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDECONTENANTS"

    Private insertClause As String = "INSERT INTO SYGID_SERIEDECONTENANTS (CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " & _
                                     "VALUES (@code,@description, @idconvention, @Creele, @CreePar, @Modifiele, @ModifiePar) SET @Id = SCOPE_IDENTITY()"

    Private deleteClause As String = "DELETE FROM SYGID_SERIEDECONTENANTS WHERE IDSERIEDECONTENANT = @idseriedecontenant "

    ''' <summary>
    ''' CREELE and CREEPAR are absent from the SET list, so an update keeps the creation audit
    ''' values written at insert time.
    ''' </summary>
    Private updateClause As String = "UPDATE SYGID_SERIEDECONTENANTS SET CODE = @code, DESCRIPTION = @description , IDCONVENTION = @idconvention, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar WHERE IDSERIEDECONTENANT = @idseriedecontenant"

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' CanDeleteSerieDeContenants needs a SqlConnection for the Mssql helper. CType raises
            ' InvalidCastException when the session connection is of another type.
            Return CType(MyBase.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Méthode qui va persister une série de Contenants d'un document.
    ''' </summary>
    ''' <param name="objet"> L'objet à insérer </param>
    ''' <remarks></remarks>
    Public Sub CreerUneSerieDeContenants(ByVal objet As SerieDeContenants) Implements ISerieDeContenantsDAL.CreerUneSerieDeContenants
        ' As in every method here, the command is created through MyTableConfiguration.Handler,
        ' with the method name passed as the label.
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "CreerUneSerieDeContenants")
        Dim aParam As IDataParameter = aCommand.CreateParameter

        aCommand.CommandText = insertClause

        ' The command is bound to the session's transaction state before any parameter is added.
        ' Every method in the class does this before executing.
        MyBase.Session.BindToTransaction(aCommand)

        aParam = aCommand.CreateParameter
        ' Parameter names are given without the @ prefix. SqlClient matches "code" to @code in
        ' insertClause.
        aParam.ParameterName = "code"
        aParam.Value = objet.Code
        aCommand.Parameters.Add(aParam)


        aParam = aCommand.CreateParameter
        aParam.ParameterName = "description"
        aParam.Value = objet.Description
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idconvention"
        ' A zero IdConvention is written as NULL. For example, 0 stores NULL and 42 stores 42, and
        ' RunSelectCommand then leaves IdConvention unset for the NULL row. IIf evaluates both
        ' branches and returns Object, so the value is passed boxed.
        aParam.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, DBNull.Value)
        aCommand.Parameters.Add(aParam)

        ' This call must come before the four audit parameters below, because they read CreerLe,
        ' CreerPar, ModifieLe and ModifiePar from the object at this point.
        objet.ModifyDateCreeUserProperties()

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "Creele"
        aParam.Value = objet.CreerLe
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "CreePar"
        aParam.Value = objet.CreerPar
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "Modifiele"
        aParam.Value = objet.ModifieLe
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "ModifiePar"
        aParam.Value = objet.ModifiePar
        aCommand.Parameters.Add(aParam)

        ' The output parameter is built as a SqlParameter so that its SqlDbType can be set to
        ' BigInt and its Direction to Output. The name keeps the @ here and matches the SET @Id in
        ' insertClause.
        aParam = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt) With {
            .Direction = ParameterDirection.Output
        }
        aCommand.Parameters.Add(aParam)

        Try
            ' The row count returned by ExecuteNonQuery is discarded. Failures raised by the
            ' Handler propagate after the Finally disposes the command.
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "CreerUneSerieDeContenants")

            ' The output value exists only after execution. CType to Long raises if it comes back
            ' as DBNull.
            objet.Id = CType(aParam.Value, Long)
        Finally
            If aCommand IsNot Nothing Then aCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Persiste une série de contenants actuellement persistée dans la source de donnees
    ''' </summary>
    ''' <param name="objet">L'instance a persister </param>
    ''' <remarks></remarks>
    Public Sub MettreAJourUneSerieDeContenants(ByVal objet As SerieDeContenants) Implements ISerieDeContenantsDAL.MettreAJourUneSerieDeContenants
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "MettreAJourUneSerieDeContenants")
        Dim aParam As IDataParameter

        aCommand.CommandText = updateClause

        MyBase.Session.BindToTransaction(aCommand)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "code"
        aParam.Value = objet.Code
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "description"
        aParam.Value = objet.Description
        aCommand.Parameters.Add(aParam)



        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idconvention"
        aParam.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, DBNull.Value)
        aCommand.Parameters.Add(aParam)

        ' Only the modification audit properties are refreshed, matching the two audit columns
        ' that updateClause sets.
        objet.ModifyDateModifUserProperties()

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "Modifiele"
        aParam.Value = objet.ModifieLe
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "ModifiePar"
        aParam.Value = objet.ModifiePar
        aCommand.Parameters.Add(aParam)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idseriedecontenant"
        ' The WHERE clause selects the row by Id. When no row has this Id, zero rows are affected
        ' and no error is raised, because the row count is ignored.
        aParam.Value = objet.Id
        aCommand.Parameters.Add(aParam)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "MettreAJourUneSerieDeContenantst")
        Finally
            If aCommand IsNot Nothing Then aCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Charge la liste de documents de la table SYGID_SERIEDECONTENANTS.
    ''' </summary>
    ''' <returns>Une liste contenant des objets SerieDeContenants</returns>
    ''' <remarks></remarks>
    Public Function ObtenirListeSerieDeContenants() As List(Of SerieDeContenants) Implements ISerieDeContenantsDAL.ObtenirListeSerieDeContenants
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "obtenirListeTypeDeContenant")

        aCommand.CommandText = sqlClause
        MyBase.Session.BindToTransaction(aCommand)
        ' No Finally is needed here, because RunSelectCommand disposes the command it is given.
        Return RunSelectCommand(aCommand)
    End Function

    ''' <summary>
    ''' Charge un objet SerieDeContenants à partir de son ID
    ''' </summary>
    ''' <param name="id">l'id de la SerieDeContenants à charger</param>
    ''' <returns>une instance SerieDeContenants</returns>
    ''' <remarks></remarks>
    Public Function ObtenirSerieDeContenants(ByVal id As Long) As SerieDeContenants Implements ISerieDeContenantsDAL.ObtenirSerieDeContenants
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "ObtenirSerieDeContenants")
        Dim aParam As IDataParameter
        Dim results As List(Of SerieDeContenants)

        ' A new WHERE clause is appended to the shared SELECT, so at most one row is expected for
        ' a primary key.
        aCommand.CommandText = sqlClause & " WHERE IDSERIEDECONTENANT = @idseriedecontenant "
        MyBase.Session.BindToTransaction(aCommand)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idseriedecontenant"
        aParam.Value = id
        aCommand.Parameters.Add(aParam)

        results = RunSelectCommand(aCommand)

        Dim SerieDeContenants As SerieDeContenants = Nothing

        ' A missing id yields Nothing rather than an exception, so callers must check for Nothing.
        If results.Count > 0 Then
            SerieDeContenants = results(0)
        End If
        If aCommand IsNot Nothing Then aCommand.Dispose()
        Return SerieDeContenants
    End Function

    ''' <summary>
    ''' Charge la liste des séries de contenants associées à une convention
    ''' à partir de son ID
    ''' </summary>
    ''' <param name="idconvention">l'id de la convention à charger</param>
    ''' <returns>une liste d'objets SerieDeContenants</returns>
    ''' <remarks></remarks>
    Public Function ObtenirSerieDeContenantsPar(ByVal idconvention As Long) As List(Of SerieDeContenants) Implements ISerieDeContenantsDAL.ObtenirSerieDeContenantsPar
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "ObtenirSerieDeContenantsPar")
        Dim aParam As IDataParameter

        ' The equality test never matches NULL. Since CreerUneSerieDeContenants stores an
        ' IdConvention of 0 as NULL, calling this method with 0 does not find those series.
        aCommand.CommandText = sqlClause & " WHERE IDCONVENTION = @idconvention "
        MyBase.Session.BindToTransaction(aCommand)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idconvention"
        aParam.Value = idconvention
        aCommand.Parameters.Add(aParam)

        Return RunSelectCommand(aCommand)
    End Function

    ''' <summary>
    ''' Méthode qui va executer une commande de select et qui
    ''' va transformer chaque ligne du résultat en objet SerieDeContenants
    ''' </summary>
    ''' <param name="aCommand"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function RunSelectCommand(ByVal aCommand As System.Data.IDbCommand) As List(Of SerieDeContenants)

        ' An empty result gives an empty list, not Nothing.
        Dim listeSerieDeContenants As New List(Of SerieDeContenants)
        Dim aSerieDeContenants As SerieDeContenants
        'Initialiser l'objet DataReader
        Dim aReader As IDataReader = Nothing
        Try

            aReader = aCommand.ExecuteReader
            Do While aReader.Read
                aSerieDeContenants = New SerieDeContenants
                With aReader
                    'Caster les informations recueillies vers un objet SerieDeContenants
                    aSerieDeContenants.Id = .GetInt64(0)
                    ' Every string column passes through EncodeString before it is stored on the
                    ' object.
                    If Not .IsDBNull(1) Then aSerieDeContenants.Code = EncodeString(.GetString(1))
                    If Not .IsDBNull(2) Then aSerieDeContenants.Description = EncodeString(.GetString(2))
                    If Not .IsDBNull(3) Then aSerieDeContenants.IdConvention = .GetInt64(3)
                    If Not .IsDBNull(4) Then aSerieDeContenants.CreerLe = .GetDateTime(4)
                    If Not .IsDBNull(5) Then aSerieDeContenants.CreerPar = EncodeString(.GetString(5))
                    If Not .IsDBNull(6) Then aSerieDeContenants.ModifieLe = .GetDateTime(6)
                    If Not .IsDBNull(7) Then aSerieDeContenants.ModifiePar = EncodeString(.GetString(7))
                End With

                'Ajouter l'objet à la liste
                listeSerieDeContenants.Add(aSerieDeContenants)
            Loop
        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fcontion 'RunSelectCommand'", ex)
            ' The failure is logged, then replaced by the exception that
            ' MyTableConfiguration.GetDALException builds from the original.
            Throw MyTableConfiguration.GetDALException("RunSelectCommand", ex)
        Finally
            ' The command received from the caller is disposed here, so callers must not reuse it
            ' after this call. The reader is closed only if it is still open.
            If aCommand IsNot Nothing Then aCommand.Dispose()
            If Not aReader Is Nothing Then
                If Not aReader.IsClosed Then
                    aReader.Close()
                End If
            End If

        End Try

        Return listeSerieDeContenants

    End Function

    ''' <summary>
    ''' The id is deleted directly, with neither the dependency check nor the local transaction that
    ''' DeleteSerieDeContenants adds. An absent id affects zero rows silently.
    ''' </summary>
    Public Sub SupprimerUneSerieDeContenants(ByVal id As Long) Implements ISerieDeContenantsDAL.SupprimerUneSerieDeContenants
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "SupprimerUneSerieDeContenants")
        Dim aParam As IDataParameter

        aCommand.CommandText = deleteClause
        MyBase.Session.BindToTransaction(aCommand)

        aParam = aCommand.CreateParameter
        aParam.ParameterName = "idseriedecontenant"
        aParam.Value = id
        aCommand.Parameters.Add(aParam)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "SupprimerUneSerieDeContenants")
        Finally
            If aCommand IsNot Nothing Then aCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Detruit série de contennant
    ''' </summary>
    ''' <param name="IDSerieDeContenants"> la serie de contenants à detruire</param>
    ''' <remarks></remarks>
    Public Sub DeleteSerieDeContenants(ByVal IDSerieDeContenants As Long) Implements ISerieDeContenantsDAL.DeleteSerieDeContenants
        Dim _errorMsg As String = String.Empty
        Dim aCommand As IDbCommand
        Dim localTransaction As Boolean

        Try
            ' When a container still references the series, CanDeleteSerieDeContenants returns
            ' False and fills _errorMsg, and the refusal is raised as a CommandException before
            ' any command or transaction exists. That exception, and any DALException from the
            ' check, is logged at Info and rethrown unchanged.
            If Not (CanDeleteSerieDeContenants(IDSerieDeContenants, _errorMsg)) Then
                Throw New Commun.Command.CommandException(_errorMsg)
            End If
        Catch ex As Exception
            m_logger.Info("Destruction non valide du Code", ex)
            Throw
        End Try
        aCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(Function() MyBase.Session.Connection.CreateCommand, "DeleteSerieDeContenants")
        ' localTransaction records whether this method owns the transaction, so it commits or
        ' rolls back only a transaction it began itself. A transaction opened by the caller is
        ' left for the caller to finish.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            'initiate a transaction if there is none
            localTransaction = True
            MyBase.Session.BeginTransaction()
        End If
        Try

            aCommand.CommandText = deleteClause
            MyBase.Session.BindToTransaction(aCommand)
            ' The id parameter is built as a SqlParameter so that it can be typed as BigInt.
            Dim par As New SqlClient.SqlParameter
            par.SqlDbType = SqlDbType.BigInt
            par.Value = IDSerieDeContenants
            par.ParameterName = "IDSerieDeContenant"
            aCommand.Parameters.Add(par)
            ' The delete runs directly, not through MyTableConfiguration.Handler, so its failures
            ' are handled by the Catch below.
            aCommand.ExecuteNonQuery()

            If localTransaction Then
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If localTransaction Then
                MyBase.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSerieDeContenant'", ex)
            ' For example, the wrapped message reads "...execute the 'DeleteSerieDeContenant'
            ' command on the Mssql data source: " followed by the original message, which is also
            ' kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSerieDeContenant") & ex.Message, ex)

        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The method returns True when no container references the series. For example, a count of 3
    ''' returns False and sets msg, while a count of 0 returns True and leaves msg untouched.
    ''' </summary>
    Public Function CanDeleteSerieDeContenants(ByVal IDSerieDeContenant As Long, ByRef msg As String) As Boolean Implements ISerieDeContenantsDAL.CanDeleteSerieDeContenants
        Dim oCommand As SqlClient.SqlCommand = Nothing
        Dim _existOtherContenant As Boolean = True
        'Vérification s'il y a des documents associés
        If _existOtherContenant Then
            Try
                ' The command is attached to the session connection through DataSourceConnection
                ' and then bound to the session transaction. This lets the check see rows written
                ' earlier in that transaction.
                oCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from SYGID_CONTENANT where IDSERIEDECONTENANTS = @IDSerieDeContenants", DataSourceConnection)
                MyBase.Session.BindToTransaction(oCommand)
                Commun.Mssql.MssqlCommun.AddParamToCommand(oCommand, "IDSerieDeContenants", SqlDbType.BigInt, IDSerieDeContenant)
                ' ExecuteScalar returns the single count(*) value of the first row, converted here
                ' to Integer.
                Dim count As Integer = CType(oCommand.ExecuteScalar, Integer)

                If count > 0 Then
                    _existOtherContenant = False
                    msg = "Vous ne pouvez détruire cette série de contenants car elle est associée à un contenant"
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteSerieDeContenants'", ex)
                ' Any failure of the count is logged and wrapped in a DALException that carries
                ' the original as its inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteSerieDeContenants") & ex.Message, ex)
            Finally
                If oCommand IsNot Nothing Then oCommand.Dispose()
            End Try
        End If
        Return _existOtherContenant ' aucun contenants associé
    End Function

End Class
