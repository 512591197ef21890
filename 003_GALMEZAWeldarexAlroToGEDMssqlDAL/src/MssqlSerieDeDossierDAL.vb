' Reads and writes rows of SYGID_SERIEDEDOSSIERS using SqlCommand objects built on the session's
' SqlConnection and bound to its transaction state. Every read method sends its rows through
' CreateSerieDeDossierObjectFromDataReader, which reads by position in the shared column order.
' The insert reads the new identity back through an output parameter. The update first loads the
' stored row through SerieDeDossiersContexte to keep the pair (convention, code) unique. The
' lookup by id raises RecordInexistantException when nothing matches, while the lookup by
' convention and code returns Nothing and lets its exceptions propagate without wrapping.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Contexte
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlSerieDeDossierDAL
    Inherits MssqlObjetDAL
    Implements ISerieDeDossiersDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The inline SELECTs below repeat this column order, and
    ''' CreateSerieDeDossierObjectFromDataReader reads it by ordinal: 0 = IDSERIEDEDOSSIERS, 1 =
    ''' IDCONVENTION, through 7 = MODIFIEPAR.
    ''' </summary>
    Private Const SQLFETCHSERIEDEDOSSIER As String = "SELECT IDSERIEDEDOSSIERS, IDCONVENTION, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDEDOSSIERS"
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#Region "Properties"

    Private ReadOnly Property ConnextionMssql() As SqlClient.SqlConnection
        Get
            ' CType raises InvalidCastException when the session connection is not a
            ' SqlConnection.
            Return CType(MyBase.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region
    Public Sub InsererUneSerieDeDossiers(ByVal NewSerieDeDossiers As SerieDeDossiers) Implements ISerieDeDossiersDAL.InsererUneSerieDeDossiers
        Dim lCommand As SqlClient.SqlCommand = Nothing
        Dim aParam As SqlClient.SqlParameter = Nothing


        Dim transactionCreated As Boolean
        Try
            lCommand = New SqlClient.SqlCommand
            lCommand.CommandType = CommandType.Text
            lCommand.Connection = ConnextionMssql
            ' Binding happens on the command object itself, so it can come before the text and the
            ' parameters are set.
            MyBase.Session.BindToTransaction(lCommand)
            'insertion d'une ligne dans la table SYGID_SERIEDEDOSSIERS
            lCommand.CommandText = "INSERT INTO SYGID_SERIEDEDOSSIERS (IDCONVENTION, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " & _
                                                    "VALUES (@convention, @code, @description, @Creele, @CreePar, @Modifiele, @ModifiePar) SET @Id = SCOPE_IDENTITY()"
            ' IdConvention is sent as is, as a BigInt. Unlike the insert of container series,
            ' there is no conversion of 0 to NULL.
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "convention", SqlDbType.BigInt, NewSerieDeDossiers.IdConvention)
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "code", SqlDbType.VarChar, NewSerieDeDossiers.Code)
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "description", SqlDbType.VarChar, NewSerieDeDossiers.Description)

            ' This call must come before the four audit parameters, which read the values it has
            ' just set on the object.
            NewSerieDeDossiers.ModifyDateCreeUserProperties()
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "Creele", SqlDbType.DateTime, NewSerieDeDossiers.CreerLe)
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "CreePar", SqlDbType.VarChar, NewSerieDeDossiers.CreerPar)
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "Modifiele", SqlDbType.DateTime, NewSerieDeDossiers.ModifieLe)
            Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "ModifiePar", SqlDbType.VarChar, NewSerieDeDossiers.ModifiePar)

            aParam = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
            aParam.Direction = ParameterDirection.Output

            lCommand.Parameters.Add(aParam)
            lCommand.ExecuteNonQuery()

            ' The output parameter holds the SCOPE_IDENTITY value from the same batch. It is only
            ' available after ExecuteNonQuery returns.
            NewSerieDeDossiers.IdSerieDeDossiers = CLng(aParam.Value)
        Catch ex As Exception
            If transactionCreated Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneSerieDeDossiers'", ex)
            ' The original message is appended to ERRORMESSAGE, and the original exception is kept
            ' as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneSerieDeDossiers") & ex.Message, ex)
        Finally
            If lCommand IsNot Nothing Then lCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a change of code or convention when another series in the target convention
    ''' already uses the code. In that case the method returns without writing anything and without raising.
    ''' </summary>
    Public Sub MettreAJourUneSerieDeDossiers(ByVal oSerieDeDossiers As SerieDeDossiers) Implements ISerieDeDossiersDAL.MettreAJourUneSerieDeDossiers
        Dim lCommand As SqlClient.SqlCommand = Nothing
        ' Both lookups go through a new SerieDeDossiersContexte rather than through this class's
        ' own read methods.
        Dim oSerieDeDossiersContexte As New SerieDeDossiersContexte
        Dim oSerieDeDossiersTemp As SerieDeDossiers
        Dim Result As Boolean = True

        ' The stored row is loaded first, and the duplicate lookup runs only when the code or
        ' the convention differs, so saving an unchanged series never conflicts with itself.
        oSerieDeDossiersTemp = oSerieDeDossiersContexte.ObtenirUneSerieDeDossiers(oSerieDeDossiers.IdSerieDeDossiers)
        ' For example, a stored row (convention 5, code "A") saved as (5, "B") triggers a lookup
        ' of (5, "B"). If that lookup finds a row, Result becomes False and nothing is written.
        ' Saving (5, "A") again skips the lookup.
        If oSerieDeDossiers.Code <> oSerieDeDossiersTemp.Code OrElse
           oSerieDeDossiers.IdConvention <> oSerieDeDossiersTemp.IdConvention Then
            oSerieDeDossiersTemp = oSerieDeDossiersContexte.ObtenirUneSerieDeDossiersCode(oSerieDeDossiers.IdConvention, oSerieDeDossiers.Code)
            If oSerieDeDossiersTemp IsNot Nothing Then
                Result = False
            End If
        End If
        If Result = True Then
            Try
                lCommand = New SqlClient.SqlCommand
                lCommand.CommandType = CommandType.Text
                lCommand.Connection = ConnextionMssql
                MyBase.Session.BindToTransaction(lCommand)
                'modifications dans la table SYGID_SERIEDEDOSSIERS
                lCommand.CommandText = "UPDATE SYGID_SERIEDEDOSSIERS SET IDCONVENTION = @convention, CODE = @code, DESCRIPTION = @description, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar" &
                                        " WHERE IDSERIEDEDOSSIERS = @idSerieDeDos"
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "convention", SqlDbType.BigInt, oSerieDeDossiers.IdConvention)
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "code", SqlDbType.VarChar, oSerieDeDossiers.Code)
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "description", SqlDbType.VarChar, oSerieDeDossiers.Description)

                ' Only the modification date and user are refreshed, just before they are sent as
                ' parameters.
                oSerieDeDossiers.ModifyDateModifUserProperties()
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "Modifiele", SqlDbType.DateTime, oSerieDeDossiers.ModifieLe)
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "ModifiePar", SqlDbType.VarChar, oSerieDeDossiers.ModifiePar)
                Commun.Mssql.MssqlCommun.AddParamToCommand(lCommand, "idSerieDeDos", SqlDbType.BigInt, oSerieDeDossiers.IdSerieDeDossiers)
                lCommand.ExecuteNonQuery()
            Catch ex As Exception
                m_logger.Error("Erreur à l'éxécution de la fonction MettreAJourUneSerieDeDossier", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneSerieDeDossier") & ex.Message, ex)
            Finally
                If lCommand IsNot Nothing Then lCommand.Dispose()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The method returns the row with this id, or raises RecordInexistantException when there is
    ''' none. It never returns Nothing.
    ''' </summary>
    Public Function ObtenirUneSerieDeDossiers(ByVal idSerieDeDos As Long) As SerieDeDossiers Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiers
        Dim oSerieDeDossier As SerieDeDossiers = Nothing
        'Instancier une connexion à la source de données
        Dim tmpObjetCommand As New SqlClient.SqlCommand
        Dim tmpObjetReader As SqlClient.SqlDataReader = Nothing

        tmpObjetCommand.CommandType = CommandType.Text
        tmpObjetCommand.Connection = ConnextionMssql
        MyBase.Session.BindToTransaction(tmpObjetCommand)
        tmpObjetCommand.CommandText = "SELECT IDSERIEDEDOSSIERS, IDCONVENTION, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDEDOSSIERS" &
        " WHERE IDSERIEDEDOSSIERS = @idSerieDeDos"
        Commun.Mssql.MssqlCommun.AddParamToCommand(tmpObjetCommand, "idSerieDeDos", SqlDbType.BigInt, idSerieDeDos)
        Try
            'Récupérer les info du serie de dossiers
            tmpObjetReader = tmpObjetCommand.ExecuteReader(CommandBehavior.SingleRow)
            'Caster les info récupérées vers l'objet serieDeDossier
            If tmpObjetReader.Read Then
                oSerieDeDossier = CreateSerieDeDossierObjectFromDataReader(tmpObjetReader)
            Else
                ' For example, id 17 with no matching row raises "There is no record ... with ID
                ' #17 in the table SerieDeDossier."
                Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & idSerieDeDos & " in the table SerieDeDossier.")
            End If
        Catch ex As RecordInexistantException
            ' The exception is rethrown as it is, so callers can tell a missing row apart from a
            ' data source failure, which is wrapped in DALException below.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du SerieDeDossiers ID #" & idSerieDeDos)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSerieDeDossiers") & ex.Message, ex)
        Finally
            'liberer les ressources
            If tmpObjetCommand IsNot Nothing Then tmpObjetCommand.Dispose()
            If tmpObjetReader IsNot Nothing Then
                If Not tmpObjetReader.IsClosed Then tmpObjetReader.Close()
            End If
        End Try

        Return oSerieDeDossier
    End Function
    ''' <summary>
    ''' The method returns the first row matching both the convention and the code, or Nothing when
    ''' there is none. With no Catch, failures reach the caller unwrapped.
    ''' </summary>
    Public Function ObtenirUneSerieDeDossiersCode(ByVal idConvention As Long, ByVal CodeDos As String) As SerieDeDossiers Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiersCode

        Dim oSerieDeDossier As SerieDeDossiers = Nothing
        'Instancier une connexion à la source de données
        Dim tmpObjetCommand As New SqlClient.SqlCommand
        Dim tmpObjetReader As SqlClient.SqlDataReader = Nothing


        tmpObjetCommand.CommandType = CommandType.Text
        tmpObjetCommand.Connection = ConnextionMssql
        MyBase.Session.BindToTransaction(tmpObjetCommand)
        tmpObjetCommand.CommandText = "SELECT IDSERIEDEDOSSIERS, IDCONVENTION, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDEDOSSIERS" &
                                        " WHERE IDCONVENTION = @idConvention AND CODE = @Code"
        Commun.Mssql.MssqlCommun.AddParamToCommand(tmpObjetCommand, "idConvention", SqlDbType.BigInt, idConvention)
        Commun.Mssql.MssqlCommun.AddParamToCommand(tmpObjetCommand, "Code", SqlDbType.VarChar, CodeDos)
        Try
            'Récupérer les info du serie de dossiers
            tmpObjetReader = tmpObjetCommand.ExecuteReader(CommandBehavior.SingleRow)
            'Caster les info récupérées vers l'objet serieDeDossier
            If tmpObjetReader.Read Then oSerieDeDossier = CreateSerieDeDossierObjectFromDataReader(tmpObjetReader)
        Finally
            'liberer les ressources
            If tmpObjetCommand IsNot Nothing Then tmpObjetCommand.Dispose()
            If tmpObjetReader IsNot Nothing Then
                If Not tmpObjetReader.IsClosed Then tmpObjetReader.Close()
            End If
        End Try

        Return oSerieDeDossier
    End Function

    ''' <summary>
    ''' Every series of the convention is collected. When none exists, the list comes back empty
    ''' rather than Nothing.
    ''' </summary>
    Public Function ObtenirUneSerieDeDossiersList(ByVal idConvention As Long) As SerieDeDossiersList Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiersList
        Dim oSerieDeDossiersList As New SerieDeDossiersList
        'Instancier une connexion à la source de données
        Dim tmpObjetCommand As New SqlClient.SqlCommand
        Dim tmpObjetReader As SqlClient.SqlDataReader = Nothing

        tmpObjetCommand.CommandType = CommandType.Text
        tmpObjetCommand.Connection = ConnextionMssql
        MyBase.Session.BindToTransaction(tmpObjetCommand)
        tmpObjetCommand.CommandText = "SELECT IDSERIEDEDOSSIERS, IDCONVENTION, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SERIEDEDOSSIERS" & _
        " WHERE IDCONVENTION = @idConvention"
        Commun.Mssql.MssqlCommun.AddParamToCommand(tmpObjetCommand, "idConvention", SqlDbType.BigInt, idConvention)
        Try
            'Récupérer les info du serie de dossiers
            tmpObjetReader = tmpObjetCommand.ExecuteReader()
            'Caster les info récupérées vers l'objet serieDeDossier
            While tmpObjetReader.Read
                oSerieDeDossiersList.Add(CreateSerieDeDossierObjectFromDataReader(tmpObjetReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture de premier Serie de dossier Id")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSerieDeDossiersList") & ex.Message, ex)
        Finally
            'liberer les ressources
            If tmpObjetCommand IsNot Nothing Then tmpObjetCommand.Dispose()

            If tmpObjetReader IsNot Nothing Then
                If Not tmpObjetReader.IsClosed Then tmpObjetReader.Close()
            End If
        End Try

        Return oSerieDeDossiersList
    End Function

    ''' <summary>
    ''' The delete runs without a dependency check. An absent id affects zero rows and raises
    ''' nothing.
    ''' </summary>
    Public Sub SupprimerUneSerieDeDossiers(ByVal idSerieDeDossiers As Long) Implements ISerieDeDossiersDAL.SupprimerUneSerieDeDossiers
        Dim tmpObjetCommand As New SqlClient.SqlCommand
        Try

            tmpObjetCommand.CommandType = CommandType.Text
            tmpObjetCommand.Connection = ConnextionMssql
            MyBase.Session.BindToTransaction(tmpObjetCommand)
            ' DELETE without FROM is valid T-SQL and is equivalent to DELETE FROM.
            tmpObjetCommand.CommandText = "DELETE SYGID_SERIEDEDOSSIERS WHERE IDSERIEDEDOSSIERS = @idSerieDeDos"

            Commun.Mssql.MssqlCommun.AddParamToCommand(tmpObjetCommand, "idSerieDeDos", SqlDbType.BigInt, idSerieDeDossiers)
            tmpObjetCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction 'SupprimerUneSerieDeDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "'SupprimerUneSerieDeDossier'") & ex.Message, ex)
        Finally
            If tmpObjetCommand IsNot Nothing Then tmpObjetCommand.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' The reader must already be positioned on a row by a successful Read.
    ''' </summary>
    Private Function CreateSerieDeDossierObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As SerieDeDossiers

        Dim oSerieDeDossiers As New SerieDeDossiers
        With objReader
            ' The two identifier columns are read without a DBNull check, so a NULL in either
            ' makes GetInt64 raise.
            oSerieDeDossiers.IdSerieDeDossiers = .GetInt64(0)
            oSerieDeDossiers.IdConvention = .GetInt64(1)
            ' Every string column passes through EncodeString, and a NULL column leaves its
            ' property at the value the new object holds.
            If Not .IsDBNull(2) Then oSerieDeDossiers.Code = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then oSerieDeDossiers.Description = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then oSerieDeDossiers.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then oSerieDeDossiers.CreerPar = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then oSerieDeDossiers.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then oSerieDeDossiers.ModifiePar = EncodeString(.GetString(7))

        End With
        Return oSerieDeDossiers
    End Function

End Class
