' Reads and writes container type records in the Oracle table SYGID_TYPEDECONTENANT for the
' ITypeDeContenantDAL contract. Each public method gets a command from the session connection
' through MyTableConfiguration.Handler, binds it to the session transaction, sets one of the SQL
' texts held in the fields and adds named parameters. Writes run through Handler with
' ExecuteNonQuery. The insert gets its generated key back through an output parameter and writes
' it onto the entity. All reads go through RunSelectCommand, which maps columns by position and
' disposes the command it is given.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun

''' -----------------------------------------------------------------------------
''' <summary>
''' implémente l'interface de persistance <see cref="ITypeDeContenantDAL" /> des <see cref="TypeDeContenant" /> pour ORACLE.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class OracleTypeDeContenantDAL
    Inherits BaseDAL
    Implements ITypeDeContenantDAL

    ''' <summary>
    ''' Shared by all instances; only the error path of RunSelectCommand writes to it.
    ''' </summary>
    Private Shared m_logger As Logger = Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' RunSelectCommand reads columns by ordinal 0 to 7 in exactly this order, so reordering or
    ''' inserting a column here breaks the mapping. The filtered reads append their own WHERE, so
    ''' this text must not contain one.
    ''' </summary>
    Private sqlClause As String = "SELECT IDTYPEDECONTENANT, CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_TYPEDECONTENANT"
    ''' <summary>
    ''' An anonymous PL/SQL block rather than a plain INSERT so the key, which is not in the column
    ''' list and is produced by the database, can come back through the :IDRETURN bind after
    ''' execution.
    ''' </summary>
    Private insertClause As String = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO SYGID_TYPEDECONTENANT (CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (:code,:description, :idconvention, :Creele, :CreePar, :Modifiele, :ModifiePar) returning IDTYPEDECONTENANT into :IDRETURN; END; "
    Private deleteClause As String = "DELETE FROM SYGID_TYPEDECONTENANT WHERE IDTYPEDECONTENANT = :idtypedecontenant "
    ''' <summary>
    ''' CREELE and CREEPAR are left out so an update keeps the original creation audit values.
    ''' </summary>
    Private updateClause As String = "UPDATE SYGID_TYPEDECONTENANT SET CODE = :code, DESCRIPTION = :description , IDCONVENTION = :idconvention, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar WHERE IDTYPEDECONTENANT = :idtypedecontenant"

    Public Sub CreerUnTypeDeContenant(ByVal aTypeDeContenant As TypeDeContenant) Implements ITypeDeContenantDAL.CreerUnTypeDeContenant

        ' The command is bound to the session transaction before any parameter is added, so the
        ' insert belongs to the same unit of work as the session's other commands.
        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "CreerUnTypeDeContenant")
        Session.BindToTransaction(oCmd)
        oCmd.CommandText = insertClause

        ' Parameters are added in the order their placeholders appear in insertClause. Keep that
        ' order, because an Oracle command that does not bind by name matches parameters by
        ' position.
        Dim code As IDataParameter = oCmd.CreateParameter()
        code.ParameterName = "code"
        code.Value = aTypeDeContenant.Code
        oCmd.Parameters.Add(code)

        Dim description As IDataParameter = oCmd.CreateParameter()
        description.ParameterName = "description"
        description.Value = aTypeDeContenant.Description
        oCmd.Parameters.Add(description)

        Dim Idconvention As IDataParameter = oCmd.CreateParameter()
        Idconvention.ParameterName = "idconvention"
        ' An IdConvention of 0 is treated as no convention, and the parameter gets Nothing instead
        ' of 0; for example 12 is sent as 12. IIf evaluates both branches and returns Object.
        Idconvention.Value = IIf(aTypeDeContenant.IdConvention <> 0, aTypeDeContenant.IdConvention, Nothing)
        oCmd.Parameters.Add(Idconvention)

        ' Called before the four audit parameters are built, so whatever it sets on the entity is
        ' the value that gets bound.
        aTypeDeContenant.ModifyDateCreeUserProperties()
        Dim Creele As IDataParameter = oCmd.CreateParameter()
        Creele.ParameterName = "Creele"
        Creele.Value = aTypeDeContenant.CreerLe
        oCmd.Parameters.Add(Creele)

        Dim CreePar As IDataParameter = oCmd.CreateParameter()
        CreePar.ParameterName = "CreePar"
        CreePar.Value = aTypeDeContenant.CreerPar
        oCmd.Parameters.Add(CreePar)

        Dim Modifiele As IDataParameter = oCmd.CreateParameter()
        Modifiele.ParameterName = "Modifiele"
        Modifiele.Value = aTypeDeContenant.ModifieLe
        oCmd.Parameters.Add(Modifiele)

        Dim ModifiePar As IDataParameter = oCmd.CreateParameter()
        ModifiePar.ParameterName = "ModifiePar"
        ModifiePar.Value = aTypeDeContenant.ModifiePar
        oCmd.Parameters.Add(ModifiePar)

        ' Built as an OracleParameter rather than through CreateParameter so its OracleDbType can
        ' be set to Int64. This ties the method to an Oracle command.
        Dim IdReturn As New OracleParameter()
        IdReturn.OracleDbType = OracleDbType.Int64
        IdReturn.ParameterName = "IDRETURN"
        IdReturn.Direction = ParameterDirection.Output

        oCmd.Parameters.Add(IdReturn)
        Try
            MyTableConfiguration.Handler(AddressOf oCmd.ExecuteNonQuery, "creerUnTypeDeContenant")
            ' The output value is read only after execution and parsed through its string form.
            ' The new key is written back onto the caller's entity.
            aTypeDeContenant.Id = Long.Parse(IdReturn.Value.ToString())
        Finally
            ' Disposing in Finally releases the command even when execution throws, and the
            ' exception still reaches the caller.
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Matches the row by Id and does not check how many rows changed, so an unknown Id updates
    ''' nothing without raising an error here.
    ''' </summary>
    Public Sub MettreAJourUnTypeDeContenant(ByVal aTypeDeContenant As TypeDeContenant) Implements ITypeDeContenantDAL.MettreAJourUnTypeDeContenant
        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "MettrAJourUnTypeDeContenant")
        Session.BindToTransaction(oCmd)

        oCmd.CommandText = updateClause

        Dim code As IDataParameter = oCmd.CreateParameter()
        code.ParameterName = "code"
        code.Value = aTypeDeContenant.Code
        oCmd.Parameters.Add(code)

        Dim description As IDataParameter = oCmd.CreateParameter()
        description.ParameterName = "description"
        description.Value = aTypeDeContenant.Description
        oCmd.Parameters.Add(description)

        Dim Idconvention As IDataParameter = oCmd.CreateParameter()
        Idconvention.ParameterName = "idconvention"
        Idconvention.Value = IIf(aTypeDeContenant.IdConvention <> 0, aTypeDeContenant.IdConvention, Nothing)
        oCmd.Parameters.Add(Idconvention)

        ' Only the modification audit fields are refreshed, matching the columns updateClause
        ' sets.
        aTypeDeContenant.ModifyDateModifUserProperties()
        Dim Modifiele As IDataParameter = oCmd.CreateParameter()
        Modifiele.ParameterName = "Modifiele"
        Modifiele.Value = aTypeDeContenant.ModifieLe
        oCmd.Parameters.Add(Modifiele)

        Dim ModifiePar As IDataParameter = oCmd.CreateParameter()
        ModifiePar.ParameterName = "ModifiePar"
        ModifiePar.Value = aTypeDeContenant.ModifiePar
        oCmd.Parameters.Add(ModifiePar)

        ' Added last because :idtypedecontenant is the last placeholder in updateClause.
        Dim id As IDataParameter = oCmd.CreateParameter()
        id.ParameterName = "idtypedecontenant"
        id.Value = aTypeDeContenant.Id
        oCmd.Parameters.Add(id)

        Try
            MyTableConfiguration.Handler(AddressOf oCmd.ExecuteNonQuery, "MettreAJourUnTypeDeContenant")
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' No filter and no ORDER BY, so every row is returned in whatever order Oracle yields them.
    ''' </summary>
    Public Function ObtenirListeTypeDeContenant() As System.Collections.Generic.List(Of TypeDeContenant) Implements ITypeDeContenantDAL.ObtenirListeTypeDeContenant
        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "obtenirListeTypeDeContenant")
        Session.BindToTransaction(oCmd)
        oCmd.CommandText = sqlClause
        Return Me.RunSelectCommand(oCmd)

    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches and the first row otherwise.
    ''' </summary>
    Public Function ObtenirTypeDeContenant(ByVal id As Long) As TypeDeContenant Implements ITypeDeContenantDAL.ObtenirTypeDeContenant

        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "obtenirUnTypeDeContenant")
        Session.BindToTransaction(oCmd)
        oCmd.CommandText = sqlClause + " WHERE IDTYPEDECONTENANT = :idtypedecontenant "

        Dim IdTypeDeContenant As IDataParameter = oCmd.CreateParameter()
        IdTypeDeContenant.ParameterName = "idtypedecontenant"
        IdTypeDeContenant.Value = id
        oCmd.Parameters.Add(IdTypeDeContenant)

        Dim lstTypeDeContenant As List(Of TypeDeContenant) = RunSelectCommand(oCmd)

        Dim oTypeDeContenant As TypeDeContenant = Nothing
        If lstTypeDeContenant.Count > 0 Then
            oTypeDeContenant = lstTypeDeContenant(0)
        End If
        Return oTypeDeContenant


    End Function

    ''' <summary>
    ''' Builds one TypeDeContenant per row, with text columns passed through EncodeString. The
    ''' command is disposed here in all cases, so callers must not reuse it after the call. Any
    ''' failure is logged and rethrown as the exception from MyTableConfiguration.GetDALException,
    ''' so a partly filled list is never returned.
    ''' </summary>
    Protected Function RunSelectCommand(ByVal aCommand As IDbCommand) As List(Of TypeDeContenant)

        Dim ListeTypeDeContenant As New List(Of TypeDeContenant)
        Dim oReader As IDataReader = Nothing
        Try
            oReader = aCommand.ExecuteReader
            Dim oTypeDeContenant As TypeDeContenant
            While oReader.Read()
                oTypeDeContenant = New TypeDeContenant()
                With oReader
                    ' The key column is read without a NULL check. Every other column is copied
                    ' only when not NULL, leaving that property at the value a new TypeDeContenant
                    ' starts with.
                    oTypeDeContenant.Id = .GetInt64(0)
                    If Not .IsDBNull(1) Then oTypeDeContenant.Code = EncodeString(.GetString(1))
                    If Not .IsDBNull(2) Then oTypeDeContenant.Description = EncodeString(.GetString(2))
                    If Not .IsDBNull(3) Then oTypeDeContenant.IdConvention = .GetInt64(3)
                    If Not .IsDBNull(4) Then oTypeDeContenant.CreerLe = .GetDateTime(4)
                    If Not .IsDBNull(5) Then oTypeDeContenant.CreerPar = EncodeString(.GetString(5))
                    If Not .IsDBNull(6) Then oTypeDeContenant.ModifieLe = .GetDateTime(6)
                    If Not .IsDBNull(7) Then oTypeDeContenant.ModifiePar = EncodeString(.GetString(7))


                End With
                ListeTypeDeContenant.Add(oTypeDeContenant)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RunSelectCommand'", ex)
            Throw MyTableConfiguration.GetDALException("RunSelectCommand", ex)
        Finally
            ' The reader is closed only if it opened and is still open. When ExecuteReader itself
            ' fails, oReader stays Nothing and this step is skipped.
            If oReader IsNot Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
        Return ListeTypeDeContenant
    End Function

    ''' <summary>
    ''' A missing id deletes zero rows and raises no error from this method.
    ''' </summary>
    Public Sub SupprimerUnTypeDeContenant(ByVal id As Long) Implements ITypeDeContenantDAL.SupprimerUnTypeDeContenant
        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "SupprimerUnTypeDeContenant")
        Session.BindToTransaction(oCmd)
        oCmd.CommandText = deleteClause

        Dim idtypedecontenant As IDataParameter = oCmd.CreateParameter()
        idtypedecontenant.ParameterName = "idtypedecontenant"
        idtypedecontenant.Value = id
        oCmd.Parameters.Add(idtypedecontenant)

        Try
            MyTableConfiguration.Handler(AddressOf oCmd.ExecuteNonQuery, "SupprimerUnTypeDeContenant")
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Filters with = on IDCONVENTION, which in SQL never matches NULL. Rows with a NULL convention
    ''' are therefore never returned, including when idConvention is 0.
    ''' </summary>
    Public Function ObtenirListeTypeDeContenantPar(idConvention As Long) As List(Of TypeDeContenant) Implements ITypeDeContenantDAL.ObtenirListeTypeDeContenantPar
        Dim oCmd As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "obtenirUnTypeDeContenant")
        Session.BindToTransaction(oCmd)
        ' This WHERE relies on sqlClause having none of its own.
        oCmd.CommandText = sqlClause + " WHERE IDCONVENTION = :idconvention "

        Dim idconventionParam As IDataParameter = oCmd.CreateParameter()
        idconventionParam.ParameterName = "idconvention"
        idconventionParam.Value = idConvention
        oCmd.Parameters.Add(idconventionParam)

        Return RunSelectCommand(oCmd)
    End Function

End Class
