' Reads and writes simplified search profiles, the search options linked to them, and their
' assignments to users or groups, using SQL Server text commands on the connection held by the
' inherited Session. Every method builds its own SqlCommand, passes it through
' Session.BindToTransaction, adds parameters with AddParamToCommand and disposes the command in a
' Finally block. Readers turn rows into objects through the two private CreateXxxFromDataReader
' helpers, which depend on a fixed column order. Every write method except
' CreateProfileRechercheSIS opens a transaction only when the session has none, and then commits
' or rolls back that transaction itself. Failures are logged through the shared logger and
' rethrown as DALException, except the not-found case, which is rethrown as
' RecordInexistantException.
Imports System.Security
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports System.Data.SqlTypes

Public Class MssqlProfileRechercheSimplifieeDAL
    Inherits BaseDAL
    Implements IProfileRechercheSimplifieeDAL

    ''' <summary>
    ''' Message prefix for wrapped failures: {0} receives the method name and the inner exception
    ''' message is appended, so a failed GetAllOptionRecherche reads "...execute the
    ''' 'GetAllOptionRecherche' command on the Mssql data source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column list shared with the inline SELECTs of GetProfileRechercheSIS and the user and group
    ''' lookups. Its order, ID to MODIFIEPAR in positions 0 to 6, is what
    ''' CreateProfileRechercheSISFromDataReader reads by index, so a column added or moved here must
    ''' be matched there.
    ''' </summary>
    Private Const SQLFETCHPROFILERECHERCHESIMPLIFIEE As String = "SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE"



    ''' <summary>
    ''' Shared, so every instance of this DAL writes to the same logger, obtained once when the
    ''' class is first used.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Typed view of the session connection. CType throws InvalidCastException if the session holds
    ''' a connection that is not a SqlConnection, so this class works only with SQL Server sessions.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#Region " RechercheOptions Implementation "

    ''' <summary>
    ''' Looks up one search option by exact name and returns it, or throws RecordInexistantException
    ''' when no row matches. Only the first row is mapped, so a name stored twice gives whichever
    ''' row the server returns first.
    ''' </summary>
    Public Function GetOptionRecherche(OptionRechercheName As String) As OptionRechercheData Implements IProfileRechercheSimplifieeDAL.GetOptionRecherche

        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        ' The command is built and bound before the Try, so an exception at this stage reaches the
        ' caller as it is, without logging or wrapping.
        command = CreateMssqlTextCommand("SELECT ID, OPTNAME FROM SIS_OPTRECHERCHE WHERE OPTNAME = @pOptionRechercheName", DataSourceConnection)

        Session.BindToTransaction(command)
        AddParamToCommand(command, "pOptionRechercheName", SqlDbType.NVarChar, OptionRechercheName)

        Try
            ' SingleRow tells the provider that only the first row is needed, which matches the
            ' single Read below.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                Return CreateOptionRechercheFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au OptionRechercheName :" & OptionRechercheName)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOptionRechercheName'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetOptionRechercheName") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            ' The reader is closed only if ExecuteReader got far enough to create it and it is
            ' still open.
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns every option name in the table, each passed through EncodeString, in the order the
    ''' server returns them, since the query has no ORDER BY.
    ''' </summary>
    Public Function GetAllOptionRecherche() As String() Implements IProfileRechercheSimplifieeDAL.GetAllOptionRecherche

        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim OptionsRecherche As New List(Of String)

        command = CreateMssqlTextCommand("SELECT OPTNAME FROM SIS_OPTRECHERCHE", DataSourceConnection)

        Session.BindToTransaction(command)

        Try
            reader = command.ExecuteReader()

            While reader.Read()
                OptionsRecherche.Add(Commun.DAL.BaseDAL.EncodeString(reader.GetString(0)))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllOptionRecherche'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllOptionRecherche") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

        ' An empty table yields a zero-length array, so callers never receive Nothing from this
        ' method.
        If OptionsRecherche.Count > 0 Then
            Return OptionsRecherche.ToArray

        Else
            Return New String() {}
        End If

    End Function

#End Region

    ''' <summary>
    ''' Lists the names of the options linked to one profile, going from SIS_PROFILRECHERCHE through
    ''' the link table SIS_OPTIONPROFILRECHERCHE to SIS_OPTRECHERCHE.
    ''' </summary>
    Public Function GetOptionsForProfileRecherche(IdProfileRecherche As Long) As String() Implements IProfileRechercheSimplifieeDAL.GetOptionsForProfileRecherche
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim OptionsRecherche As New List(Of String)

        command = New SqlCommand
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection

        Session.BindToTransaction(command)

        command.CommandText = "SELECT SIS_OPTRECHERCHE.OPTNAME " & _
                                "FROM SIS_OPTRECHERCHE INNER JOIN SIS_OPTIONPROFILRECHERCHE ON SIS_OPTRECHERCHE.ID = SIS_OPTIONPROFILRECHERCHE.IDOPTION " & _
                       "INNER JOIN SIS_PROFILRECHERCHE ON SIS_OPTIONPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID " & _
                       "WHERE (SIS_PROFILRECHERCHE.ID = @pIdProfileRecherche)"

        ' An unknown profile ID and a profile with no linked options both return a zero-length
        ' array; the two cases cannot be told apart from the result.
        AddParamToCommand(command, "pIdProfileRecherche", SqlDbType.BigInt, IdProfileRecherche)

        Try
            reader = command.ExecuteReader

            While reader.Read
                OptionsRecherche.Add(Commun.DAL.BaseDAL.EncodeString(reader.GetString(0)))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOptionsForProfileRecherche'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetOptionsForProfileRecherche") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try
        If OptionsRecherche.Count > 0 Then
            Return OptionsRecherche.ToArray

        Else
            Return New String() {}
        End If
    End Function

    ''' <summary>
    ''' Removes the link between one option and one profile. If no link row matches both IDs, the
    ''' DELETE affects zero rows and no error is raised.
    ''' </summary>
    Public Sub RemoveOptionsFromProfileRecherche(optionID As Long, profileRechercheID As Long) Implements IProfileRechercheSimplifieeDAL.RemoveOptionsFromProfileRecherche

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        ' Transaction ownership: a transaction is begun only when the caller has none, and only
        ' then does this method commit or roll back. Inside a caller's transaction the commit or
        ' rollback is left to the caller.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True

            Me.Session.BeginTransaction()

        End If
        Try
            command = New SqlCommand
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection

            Session.BindToTransaction(command)

            ' Both conditions must match, so only the one option-to-profile pair is removed; other
            ' options of the same profile stay linked.
            command.CommandText = "DELETE SIS_OPTIONPROFILRECHERCHE WHERE (SIS_OPTIONPROFILRECHERCHE.IDPROFILRECHERCHE = @pIdOptionProfileRecherche AND SIS_OPTIONPROFILRECHERCHE.IDOPTION = @pIdOption)"
            AddParamToCommand(command, "pIdOptionProfileRecherche", SqlDbType.BigInt, profileRechercheID)
            AddParamToCommand(command, "pIdOption", SqlDbType.BigInt, optionID)
            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The rollback runs only for a transaction begun here, so a failure inside a caller's
            ' transaction leaves that transaction open for the caller to handle after the
            ' DALException reaches it.
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveOptionsFromProfileRecherche'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "RemoveOptionsFromProfileRecherche") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Links an option to a profile by inserting one row into SIS_OPTIONPROFILRECHERCHE, using the
    ''' same conditional-transaction pattern as RemoveOptionsFromProfileRecherche.
    ''' </summary>
    Public Sub AddOptionsToProfileRecherche(optionID As Long, profileRechercheID As Long) Implements IProfileRechercheSimplifieeDAL.AddOptionsToProfileRecherche

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True

            Me.Session.BeginTransaction()

        End If
        Try
            command = New SqlCommand
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection

            Session.BindToTransaction(command)

            command.CommandText = "INSERT INTO SIS_OPTIONPROFILRECHERCHE (IDOPTION, IDPROFILRECHERCHE) VALUES (@pIdOption, @pIdProfileRecherche)"
            AddParamToCommand(command, "pIdOption", SqlDbType.BigInt, optionID)
            AddParamToCommand(command, "pIdProfileRecherche", SqlDbType.BigInt, profileRechercheID)
            ' Nothing here checks for an existing link first, so calling twice with the same pair
            ' attempts a second insert. Whether that fails depends on the table's constraints, and
            ' any failure is rolled back if the transaction was begun here, then wrapped.
            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddOptionsToProfileRecherche'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "AddOptionsToProfileRecherche") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    Public Sub CreateOptionRecherche(optionRechercheName As String) Implements IProfileRechercheSimplifieeDAL.CreateOptionRecherche

    End Sub

    Public Function DeleteOptionRecherche(optionRechercheName As String) As Boolean Implements IProfileRechercheSimplifieeDAL.DeleteOptionRecherche

    End Function




#Region "IProfileRechercheSimplifiee Membres"

    ''' <summary>
    ''' Inserts a new profile and returns the same object with ID set to the identity value the
    ''' server generated. No transaction is begun here; the insert runs under whatever transaction
    ''' the session already holds.
    ''' </summary>
    Public Function CreateProfileRechercheSIS(ByVal profile As ProfileRechercheSIS) As ProfileRechercheSIS Implements IProfileRechercheSimplifieeDAL.CreateProfileRechercheSIS

        Dim command As SqlCommand = Nothing

        ' SCOPE_IDENTITY() is read in the same batch as the INSERT, so @id receives the identity
        ' created by this statement and not one created by a trigger or another session.
        Const sqlString As String = "insert into SIS_PROFILRECHERCHE (titre, description, creele, creepar, modifiele, modifiepar) values (@pTitre, @pDescription, @Creele, @CreePar, @Modifiele, @ModifiePar) set @id = SCOPE_IDENTITY()"

        Try

            command = CreateMssqlTextCommand(sqlString, DataSourceConnection)
            Session.BindToTransaction(command)

            With profile

                AddParamToCommand(command, "pTitre", SqlDbType.NVarChar, .Titre)
                AddParamToCommand(command, "pDescription", SqlDbType.NVarChar, .Description)
                ' Called after the title and description parameters are added but before the audit
                ' fields are read, so the four parameters below take whatever creation and
                ' modification values this call leaves on the profile.
                .ModifyDateCreeUserProperties()

                AddParamToCommand(command, "Creele", SqlDbType.DateTime, .CreerLe)
                AddParamToCommand(command, "CreePar", SqlDbType.VarChar, .CreerPar)

                AddParamToCommand(command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
            End With

            ' The output parameter is added directly and kept in a local so that its Value can be
            ' read once ExecuteNonQuery has run.
            Dim sqlParam As New SqlParameter("@Id", SqlDbType.BigInt)
            sqlParam.Direction = ParameterDirection.Output
            command.Parameters.Add(sqlParam)

            command.ExecuteNonQuery()

            ' The output value is converted to Int64 and written back onto the caller's object,
            ' which is then returned. The caller's instance and the returned one are therefore the
            ' same object.
            profile.ID = CType(sqlParam.Value, Int64)

        Catch ex As Exception
            m_logger.Error("impossible de creer le profile de recherche simplifiée ", ex)
            ' Unlike the other methods, the wrapped exception carries only the inner message,
            ' without the ERRORMESSAGE prefix.
            Throw New Commun.DAL.DALException(ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

        Return profile

    End Function

    ''' <summary>
    ''' Deletes one profile row by ID and returns True whenever no exception occurs, including when
    ''' no row had that ID. Failures surface as DALException, never as False.
    ''' </summary>
    Public Function DeleteProfileRechercheSIS(ByVal profileID As Long) As Boolean Implements IProfileRechercheSimplifieeDAL.DeleteProfileRechercheSIS

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True
            Me.Session.BeginTransaction()

        End If

        Try

            ' Only SIS_PROFILRECHERCHE is touched here. CanDeleteProfileRechercheSIS can be used
            ' to check first whether any assignment row still references the profile.
            command = CreateMssqlTextCommand("DELETE SIS_PROFILRECHERCHE WHERE Id = @pId", DataSourceConnection)
            Session.BindToTransaction(command)
            AddParamToCommand(command, "pID", SqlDbType.BigInt, profileID)

            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Updates the title, description and modification audit fields of an existing profile, matched
    ''' by profile.ID. The creation fields are left as stored, and an ID with no row updates nothing
    ''' without raising an error.
    ''' </summary>
    Public Sub UpdateProfileRechercheSIS(ByVal profile As ProfileRechercheSIS) Implements IProfileRechercheSimplifieeDAL.UpdateProfileRechercheSIS

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True

            Me.Session.BeginTransaction()

        End If
        Try
            command = New SqlCommand
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection

            Session.BindToTransaction(command)

            command.CommandText = "UPDATE SIS_PROFILRECHERCHE SET titre=@pTitre, description=@pDescription, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar WHERE id = @pID"

            With profile
                AddParamToCommand(command, "pTitre", SqlDbType.NVarChar, .Titre)


                AddParamToCommand(command, "pDescription", SqlDbType.NVarChar, .Description)


                ' Runs before ModifieLe and ModifiePar are read, so the values it leaves on the
                ' profile are the ones written to MODIFIELE and MODIFIEPAR.
                .ModifyDateModifUserProperties()
                AddParamToCommand(command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                AddParamToCommand(command, "pID", SqlDbType.BigInt, .ID)
            End With

            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns False as soon as at least one row in SIS_USAGERPROFILRECHERCHE references the
    ''' profile. A count of 3 gives False, and a count of 0, including for an unknown ID, gives
    ''' True.
    ''' </summary>
    Public Function CanDeleteProfileRechercheSIS(ByVal profileID As Long) As Boolean Implements IProfileRechercheSimplifieeDAL.CanDeleteProfileRechercheSIS

        Dim result As Boolean
        Dim command As SqlCommand = Nothing

        result = True

        Try

            command = CreateMssqlTextCommand("select count(*) as nbr from SIS_USAGERPROFILRECHERCHE where IDPROFILRECHERCHE = @profileID", DataSourceConnection)
            Session.BindToTransaction(command)
            AddParamToCommand(command, "profileID", SqlDbType.BigInt, profileID)

            ' count(*) comes back from ExecuteScalar as a boxed Integer, which CType unboxes.
            Dim i As Integer = CType(command.ExecuteScalar, Integer)

            If i > 0 Then
                result = False
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CanDeleteProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Loads every profile into a ProfileRechercheSISList, one entity per row and in server order.
    ''' An empty table returns an empty list, never Nothing.
    ''' </summary>
    Public Function GetAllProfileRechercheSIS() As ProfileRechercheSISList Implements IProfileRechercheSimplifieeDAL.GetAllProfileRechercheSIS

        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        Dim list As New ProfileRechercheSISList

        command = CreateMssqlTextCommand(SQLFETCHPROFILERECHERCHESIMPLIFIEE, DataSourceConnection)
        Session.BindToTransaction(command)
        Try
            reader = command.ExecuteReader

            While reader.Read
                list.Add(CreateProfileRechercheSISFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

        Return list

    End Function


    ''' <summary>
    ''' Loads one profile by its ID, or throws RecordInexistantException when no row has that ID.
    ''' Database failures are wrapped as DALException.
    ''' </summary>
    Public Function GetProfileRechercheSIS(ByVal profileID As Long) As ProfileRechercheSIS Implements IProfileRechercheSimplifieeDAL.GetProfileRechercheSIS

        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        command = CreateMssqlTextCommand("SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE WHERE id = @pId", DataSourceConnection)
        Session.BindToTransaction(command)
        ' Gestion du paramétre
        AddParamToCommand(command, "pId", SqlDbType.BigInt, profileID)

        Try
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                Return CreateProfileRechercheSISFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de recherche ID #" & profileID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Overload that looks a profile up by exact title. If several profiles share a title, only the
    ''' first row returned is mapped, because of SingleRow and the single Read.
    ''' </summary>
    Public Function GetProfileRechercheSIS(ByVal titre As String) As ProfileRechercheSIS Implements IProfileRechercheSimplifieeDAL.GetProfileRechercheSIS

        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        command = CreateMssqlTextCommand("SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE WHERE Titre = @Titre", DataSourceConnection)
        Session.BindToTransaction(command)
        ' Gestion du paramétre
        AddParamToCommand(command, "Titre", SqlDbType.VarChar, titre)

        Try
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                Return CreateProfileRechercheSISFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de recherche Titre : " & titre)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheSIS'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheSIS") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try


    End Function


    ''' <summary>
    ''' Finds the profile assigned to a user through SIS_USAGERPROFILRECHERCHE joined on
    ''' PGDOC_USAGER.USERNAME. When the user has no assignment, the freshly constructed, unfilled
    ''' ProfileRechercheSIS is returned instead of an exception, so callers must check the result
    ''' rather than catch RecordInexistantException.
    ''' </summary>
    Public Function GetProfileRechercheForUser(ByVal userName As String) As ProfileRechercheSIS Implements IProfileRechercheSimplifieeDAL.GetProfileRechercheForUser

        Dim profileSIS As New ProfileRechercheSIS
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        command = New SqlCommand
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection

        Session.BindToTransaction(command)

        command.CommandText = "SELECT SIS_PROFILRECHERCHE.ID, " & _
                                    "SIS_PROFILRECHERCHE.TITRE, " & _
                                    "SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                                    "SIS_PROFILRECHERCHE.CREELE, " & _
                                    "SIS_PROFILRECHERCHE.CREEPAR, " & _
                                    "SIS_PROFILRECHERCHE.MODIFIELE, " & _
                                    "SIS_PROFILRECHERCHE.MODIFIEPAR " & _
                                    "from SIS_PROFILRECHERCHE INNER JOIN SIS_USAGERPROFILRECHERCHE " & _
                                    "ON SIS_USAGERPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID " & _
                                    "INNER JOIN PGDOC_USAGER " & _
                                    "ON PGDOC_USAGER.ID = SIS_USAGERPROFILRECHERCHE.IDUSAGER WHERE (PGDOC_USAGER.USERNAME = @pUserName)"

        AddParamToCommand(command, "pUserName", SqlDbType.NVarChar, userName)

        Try
            reader = command.ExecuteReader

            ' Only the first row is used, so a user linked to several profiles gets whichever one
            ' the server returns first.
            If reader.Read Then
                profileSIS = CreateProfileRechercheSISFromDataReader(reader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheForUser'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheForUser") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

        Return profileSIS

    End Function

    ''' <summary>
    ''' Group counterpart of GetProfileRechercheForUser: the link row is matched on IDGROUP and the
    ''' group on PGDOC_GROUPE.NOM. A group with no assignment also gets the empty default object.
    ''' </summary>
    Public Function GetProfileRechercheForGroup(ByVal groupName As String) As ProfileRechercheSIS Implements IProfileRechercheSimplifieeDAL.GetProfileRechercheForGroup

        Dim profileSIS As New ProfileRechercheSIS
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        command = New SqlCommand
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection

        Session.BindToTransaction(command)

        command.CommandText = "SELECT SIS_PROFILRECHERCHE.ID, " & _
                                    "SIS_PROFILRECHERCHE.TITRE, " & _
                                    "SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                                    "SIS_PROFILRECHERCHE.CREELE, " & _
                                    "SIS_PROFILRECHERCHE.CREEPAR, " & _
                                    "SIS_PROFILRECHERCHE.MODIFIELE, " & _
                                    "SIS_PROFILRECHERCHE.MODIFIEPAR " & _
                                    "from SIS_PROFILRECHERCHE INNER JOIN SIS_USAGERPROFILRECHERCHE " & _
                                    "ON SIS_USAGERPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID " & _
                                    "INNER JOIN PGDOC_GROUPE " & _
                                    "ON PGDOC_GROUPE.ID = SIS_USAGERPROFILRECHERCHE.IDGROUP WHERE (PGDOC_GROUPE.NOM = @pGroupName)"

        AddParamToCommand(command, "pGroupName", SqlDbType.NVarChar, groupName)

        Try
            reader = command.ExecuteReader

            If reader.Read Then
                profileSIS = CreateProfileRechercheSISFromDataReader(reader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheForGroup'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheForGroup") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

        Return profileSIS

    End Function

    ''' <summary>
    ''' Removes every assignment row of the user, whatever the profile. Being Private, it can only
    ''' be reached through the IProfileRechercheSimplifieeDAL interface.
    ''' </summary>
    Private Sub DeleteProfileRechercheFromUser(ByVal usagerID As Long) Implements IProfileRechercheSimplifieeDAL.DeleteProfileRechercheFromUser

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True
            Me.Session.BeginTransaction()

        End If

        Try
            ' Rows created by AddProfileRechercheToGroup have a null IDUSAGER, so this condition
            ' never removes group assignments.
            command = CreateMssqlTextCommand("DELETE SIS_USAGERPROFILRECHERCHE WHERE  SIS_USAGERPROFILRECHERCHE.IDUSAGER = @pIdUsager", DataSourceConnection)

            Session.BindToTransaction(command)

            AddParamToCommand(command, "pIdUsager", SqlDbType.BigInt, usagerID)

            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileRechercheFromUser'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteProfileRechercheFromUser") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Removes every assignment row of the group, leaving user assignments untouched for the same
    ''' null-column reason as in DeleteProfileRechercheFromUser.
    ''' </summary>
    Private Sub DeleteProfileRechercheFromGroup(ByVal groupID As Long) Implements IProfileRechercheSimplifieeDAL.DeleteProfileRechercheFromGroup

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True
            Me.Session.BeginTransaction()

        End If

        Try
            command = CreateMssqlTextCommand("DELETE SIS_USAGERPROFILRECHERCHE WHERE  SIS_USAGERPROFILRECHERCHE.IDGROUP = @pIdGroup", DataSourceConnection)

            Session.BindToTransaction(command)

            AddParamToCommand(command, "pIdGroup", SqlDbType.BigInt, groupID)

            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileRechercheFromGroup'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteProfileRechercheFromGroup") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
        End Try


    End Sub


    ''' <summary>
    ''' Assigns a profile to a user by passing 0 as the group ID, which AddProfileRechercheTo stores
    ''' as NULL. For example, (42, 7) inserts IdUsager=42, IdProfilRecherche=7, idgroup=NULL.
    ''' </summary>
    Private Sub AddProfileRechercheToUser(ByVal usagerID As Long, ByVal IdProfileRecherche As Long) Implements IProfileRechercheSimplifieeDAL.AddProfileRechercheToUser
        AddProfileRechercheTo(usagerID, IdProfileRecherche, 0)
    End Sub

    ''' <summary>
    ''' Assigns a profile to a group by passing 0 as the user ID. For example, (5, 7) inserts
    ''' IdUsager=NULL, IdProfilRecherche=7, idgroup=5.
    ''' </summary>
    Private Sub AddProfileRechercheToGroup(ByVal groupID As Long, ByVal IdProfileRecherche As Long) Implements IProfileRechercheSimplifieeDAL.AddProfileRechercheToGroup
        AddProfileRechercheTo(0, IdProfileRecherche, groupID)
    End Sub

    ''' <summary>
    ''' Inserts one assignment row, treating 0 in usagerID or idGroup as "not set" and writing NULL
    ''' for it. With both set to 0, the row has both columns NULL. The profile ID is always written
    ''' as given.
    ''' </summary>
    Private Sub AddProfileRechercheTo(ByVal usagerID As Long, ByVal IdProfilRecherche As Long, ByVal idGroup As Long) Implements IProfileRechercheSimplifieeDAL.AddProfileRechercheTo

        Dim command As SqlCommand = Nothing
        Dim transactionIsStartedHere As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            transactionIsStartedHere = True

            Me.Session.BeginTransaction()

        End If
        Try
            command = New SqlCommand
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection

            Session.BindToTransaction(command)

            command.CommandText = "INSERT INTO SIS_USAGERPROFILRECHERCHE (IdUsager, IdProfilRecherche, idgroup) VALUES (@pIdUsager, @pIdProfilRecherche, @idgroup)"

            ' The 0 check is what lets the two wrappers share this method. A real user or group
            ' with ID 0 could not be stored through it.
            If usagerID = 0 Then
                AddParamToCommand(command, "pIdUsager", SqlDbType.BigInt, DBNull.Value)
            Else
                AddParamToCommand(command, "pIdUsager", SqlDbType.BigInt, usagerID)
            End If
            AddParamToCommand(command, "pIdProfilRecherche", SqlDbType.BigInt, IdProfilRecherche)
            If idGroup = 0 Then
                AddParamToCommand(command, "idgroup", SqlDbType.BigInt, DBNull.Value)
            Else
                AddParamToCommand(command, "idgroup", SqlDbType.BigInt, idGroup)
            End If

            command.ExecuteNonQuery()

            If transactionIsStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionIsStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddProfileRechercheTo'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "AddProfileRechercheTo") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try


    End Sub


#End Region

    ''' <summary>
    ''' Maps the current reader row to a new ProfileRechercheSIS by column position, 0 ID to 6
    ''' MODIFIEPAR, so every query that feeds it must select columns in that order.
    ''' </summary>
    Private Function CreateProfileRechercheSISFromDataReader(ByRef objReader As SqlDataReader) As ProfileRechercheSIS

        Dim entite As New ProfileRechercheSIS
        With objReader
            '
            ' Récupération des propriétés de l'objet depuis nos champs
            '
            entite.ID = .GetInt64(0)
            ' Each optional column is copied only when not NULL, so a NULL leaves the property at
            ' whatever value a new ProfileRechercheSIS starts with. The text columns pass through
            ' EncodeString before being stored.
            If Not .IsDBNull(1) Then
                entite.Titre = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                entite.Description = Commun.DAL.BaseDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                entite.CreerLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                entite.CreerPar = Commun.DAL.BaseDAL.EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                entite.ModifieLe = .GetDateTime(5)
            End If
            If Not .IsDBNull(6) Then
                entite.ModifiePar = Commun.DAL.BaseDAL.EncodeString(.GetString(6))
            End If

        End With

        Return entite

    End Function

    ''' <summary>
    ''' Maps a row of ID and OPTNAME, as selected by GetOptionRecherche, to an OptionRechercheData.
    ''' The ID must be a non-null bigint, and a NULL name leaves the name property at its default.
    ''' </summary>
    Private Function CreateOptionRechercheFromDataReader(ByRef objReader As SqlDataReader) As OptionRechercheData

        Dim entite As New OptionRechercheData()
        With objReader
            '
            ' Récupération des propriétés de l'objet depuis nos champs
            '
            entite.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then
                entite.OptionRchercheDataName = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
            End If
        End With

        Return entite

    End Function

End Class
